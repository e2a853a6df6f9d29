Namespace Global.Fennoren.Shopaid.Data4Sql
    ''' <summary>The shop's own settings.</summary>
    Public Class Setup

        ''' <summary>The client's (company's) name.</summary>
        Public Shared Function GetClientName(ByVal Con As DbConnection) As String
            Dim Result As New DataSet
            ' Reads at most one row (MaxRecords 1) with no parameters; where Client has no row,
            ' FirstValue returns Nothing and so does this function.
            Helper.GetResult(Con, New Hashtable, "SELECT ClientName FROM Client", False, Nothing, Result, 0, 1)
            Return CStr(Helper.FirstValue(Result))
        End Function

    End Class
End Namespace
