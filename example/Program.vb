''' <summary>
''' Does the store web application's part for one print, as a console program: makes an ASP.NET
''' application domain over the site folder (the folder above this program's bin, with web.config
''' and the Terms files), creates the format there as an IBillPrint for a request, sets the bill's
''' keys, calls CreatePrint and shows the receipt file.
''' Usage: PrintBill &lt;store code&gt; &lt;date&gt; &lt;series&gt; &lt;number&gt; &lt;type&gt; &lt;output folder&gt;
''' </summary>
Public Module Program

    Sub Main(ByVal Args() As String)
        Dim FilePath As String = Path.GetFullPath(Args(5))
        CreateHost(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..")).Print(CInt(Args(0)), Date.Parse(Args(1)), Args(2), CInt(Args(3)), Args(4), FilePath)
        Console.Write(File.ReadAllText(Path.Combine(FilePath, Args(2) & Args(3) & ".txt")))
    End Sub

    Public Function CreateHost(ByVal SiteFolder As String) As BillPrintHost
        Return CType(ApplicationHost.CreateApplicationHost(GetType(BillPrintHost), "/", Path.GetFullPath(SiteFolder)), BillPrintHost)
    End Function

End Module

''' <summary>Runs in the application domain: one request, one print.</summary>
Public Class BillPrintHost
    Inherits MarshalByRefObject

    Public Function Print(ByVal StoreCode As Integer, ByVal TransactionDate As Date, ByVal TransactionSeries As String,
                          ByVal TransactionNumber As Integer, ByVal Type As String, ByVal FilePath As String) As Object
        HttpContext.Current = New HttpContext(New SimpleWorkerRequest("", "", New StringWriter))
        Dim BillPrint As IBillPrint = New Weltetra
        BillPrint.StoreCode = StoreCode
        BillPrint.TransactionDate = TransactionDate
        BillPrint.TransactionSeries = TransactionSeries
        BillPrint.TransactionNumber = TransactionNumber
        BillPrint.Type = Type
        BillPrint.FilePath = FilePath
        Return BillPrint.CreatePrint()
    End Function

End Class
