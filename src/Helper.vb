Namespace Global.Fennoren.Web.Help
    ''' <summary>
    ''' Database access for the bill-print formats. The connection string is the application's
    ''' "ConnectionString" entry (web.config in the site); the shop database is PostgreSQL, reached
    ''' with Npgsql, whose procedures return one XML value as SQL Server's would.
    ''' </summary>
    Public Class Helper

        Public Shared Function GetConnection() As DbConnection
            Return New NpgsqlConnection(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString)
        End Function

        ''' <summary>
        ''' The store's value of the option ParamKey, or Nothing where the store has none.
        ''' </summary>
        Public Shared Function GetOptionValue4ParamKey(ByVal ParamKey As String, ByVal StoreCode As Integer, ByVal Con As DbConnection, ByVal Tran As DbTransaction) As Object
            Dim Params As New Hashtable
            Params.Add("ParamKey", ParamKey)
            Params.Add("StoreCode", StoreCode)
            Dim Result As New DataSet
            GetResult(Con, Params, "SELECT ParamValue FROM StoreOptions WHERE StoreCode = @StoreCode AND ParamKey = @ParamKey", False, Tran, Result, 0, 1)
            Return FirstValue(Result)
        End Function

        ''' <summary>
        ''' Runs a one-argument procedure on a connection of its own and returns its XML text, or
        ''' "No Record Found" where it returns none.
        ''' </summary>
        Public Shared Function GetResult4StoredProcedure(ByVal Procedure As String, ByVal Value As String) As String
            Using Con As DbConnection = GetConnection()
                Con.Open()
                ' An entry with an empty name is passed by position.
                Dim Params As New Hashtable
                Params.Add("", Value)
                Dim Result As New DataSet
                GetResult(Con, Params, Procedure, True, Nothing, Result, 0, 0)
                Return XmlText(Result)
            End Using
        End Function

        ''' <summary>
        ''' Runs CommandText (a procedure's name when IsStoredProcedure) on Con with Params' entries
        ''' as its named parameters and fills Result's first table with the rows from StartRecord
        ''' on, MaxRecords at most (0: all). Returns the number of rows filled.
        ''' </summary>
        Public Shared Function GetResult(ByVal Con As DbConnection, ByVal Params As Hashtable, ByVal CommandText As String, ByVal IsStoredProcedure As Boolean,
                                         ByVal Tran As DbTransaction, ByVal Result As DataSet, ByVal StartRecord As Integer, ByVal MaxRecords As Integer) As Integer
            Dim Cmd As New NpgsqlCommand(CommandText, Con, Tran)
            Cmd.CommandType = If(IsStoredProcedure, CommandType.StoredProcedure, CommandType.Text)
            For Each Param As DictionaryEntry In Params
                Cmd.Parameters.AddWithValue(CStr(Param.Key), Param.Value)
            Next
            Return New NpgsqlDataAdapter(Cmd).Fill(Result, StartRecord, MaxRecords, "Table")
        End Function

        ''' <summary>The first value of Result's first row, or Nothing where it has no row.</summary>
        Friend Shared Function FirstValue(ByVal Result As DataSet) As Object
            If Result.Tables(0).Rows.Count = 0 Then Return Nothing
            Return Result.Tables(0).Rows(0)(0)
        End Function

        ''' <summary>The XML text that a procedure returned, or "No Record Found".</summary>
        Friend Shared Function XmlText(ByVal Result As DataSet) As String
            Return If(CStr(FirstValue(Result)), "No Record Found")
        End Function

    End Class
End Namespace
