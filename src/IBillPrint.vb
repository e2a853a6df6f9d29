Namespace Global.Fennoren.Shopaid.Interfaces
    ''' <summary>
    ''' A bill-print format as the store's web application loads it: the caller sets the bill's
    ''' keys and the output folder, then calls CreatePrint.
    ''' </summary>
    Public Interface IBillPrint
        Property FilePath() As String
        Property StoreCode() As Integer
        Property TerminalNumber() As Integer
        Property TransactionDate() As Date
        Property TransactionNumber() As Integer
        Property TransactionSeries() As String
        Property Type() As String
        Function CreatePrint() As Object
    End Interface
End Namespace
