Namespace Global.Fennoren.Web.Util4BillPrint
    ''' <summary>
    ''' The bill's header and lines as XML for the bill-print formats, keyed by ParamTable's
    ''' BDate, BSeries, BNumber and SCode.
    ''' </summary>
    Public Class BillPrintHelper

        ''' <summary>
        ''' &lt;BillInfo&gt;&lt;BillHeader …/&gt;&lt;/BillInfo&gt;, or "No Record Found". ResultType 2 is
        ''' the XML text, the one form that the formats ask for.
        ''' </summary>
        Public Shared Function GetBillCopyHeader4Print(ByVal Con As DbConnection, ByVal ParamTable As Hashtable, ByVal ResultType As Integer) As Object
            Return GetXml(Con, ParamTable, "ssp_BillCopyHeader4Print")
        End Function

        ''' <summary>&lt;BillInfo&gt;&lt;Product …/&gt;…&lt;/BillInfo&gt;, or "No Record Found".</summary>
        Public Shared Function GetBillCopyDetail4Print(ByVal Con As DbConnection, ByVal ParamTable As Hashtable, ByVal ResultType As Integer) As Object
            Return GetXml(Con, ParamTable, "ssp_BillCopyDetail4Print")
        End Function

        Private Shared Function GetXml(ByVal Con As DbConnection, ByVal ParamTable As Hashtable, ByVal Procedure As String) As String
            Dim Result As New DataSet
            Helper.GetResult(Con, ParamTable, Procedure, True, Nothing, Result, 0, 0)
            Return Helper.XmlText(Result)
        End Function

    End Class
End Namespace
