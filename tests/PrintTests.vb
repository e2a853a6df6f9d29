''' <summary>
''' Prints bills through the example's host, as the web application does, from the sample data
''' and testdata.sql (bash run.sh test loads both).
''' </summary>
Public Class PrintTests

    ''' <summary>
    ''' Resolves the example site four folders above the test binaries. The host, its web.config and
    ''' the Terms files used below all come from there.
    ''' </summary>
    Private Shared ReadOnly Site As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../example"))
    Private Shared ReadOnly Terms As String = Path.Combine(Site, "shopaid/billpages/bills/Terms")
    ''' <summary>
    ''' Shared field initializers run in declaration order, so Site must stay above this line. One
    ''' application domain is created once and serves every test.
    ''' </summary>
    Private Shared ReadOnly Host As BillPrintHost = CreateHost(Site)
    Private Shared ReadOnly Output As String = Path.Combine(Path.GetTempPath(), "billprint-tests")

    Private Shared Function Print(ByVal StoreCode As Integer, ByVal Series As String, ByVal Number As Integer, ByVal Type As String) As String()
        ' The tests expect CreatePrint to return "1" for a printed bill. The receipt is named from
        ' series and number; for example, "A" and 1001 give A1001.txt.
        Assert.Equal("1", Host.Print(StoreCode, #12/1/2026#, Series, Number, Type, Output))
        Return File.ReadAllLines(Path.Combine(Output, Series & Number & ".txt"))
    End Function

    Private Shared Function Centred(ByVal Text As String) As String
        ' Centres text in a 96-column line. For "TAX INVOICE" (11 characters), 48 + 5.5 = 53.5,
        ' and CInt rounds that to even, giving 54, which means 43 leading spaces.
        Return Text.PadLeft(CInt(48 + Text.Length / 2))
    End Function

    <Fact>
    Public Sub PrintsBill()
        Dim Lines = Print(101, "A", 1001, "Bill")
        Assert.Contains(Centred("TAX INVOICE"), Lines)
        Assert.Contains(Centred("SAMPLE FASHIONS"), Lines)
        Assert.Contains("  1 SH-0042  Cotton Shirt                 799.00   2    1598.00  100.00 5.00     71.33   1498.00", Lines)
        ' Totals are right-aligned to the same 96 columns.
        Assert.Contains("Total Amt :   3196.00".PadLeft(96), Lines)
        ' Only the start and end are matched, so the CCN date between them is not checked.
        Assert.Contains(Lines, Function(Line) Line.StartsWith("Payment Details : Cash = 1000.00 , CreditCard=1000.00=(CreditCard Number=XXXX-1234,CreditCard type=VISA) , Cheque=500.00(Bank:State Bank,Cheque no:123456) , CCN=396.00(No:CN-0042,Date:") AndAlso Line.EndsWith(") , Coupon=300.00(Coupon number=CPN-77,coupon type=Gift)"))
        Assert.Contains(Centred("Thank you for shopping with us!"), Lines)
    End Sub

    <Fact>
    Public Sub PrintsBillCopy()
        Assert.Contains(Centred("TAX INVOICE Copy"), Print(101, "A", 1001, "BillCopy"))
    End Sub

    <Fact>
    Public Sub TestPrintFindsStoreAndTermsByTerminal()
        ' The terminal number follows the bar in the type. The expected terms line names terminal
        ' 7, and the usual closing line must not appear.
        Dim Lines = Print(101, "A", 1001, "TestPrint|7")
        Assert.Contains(Centred("TestPrint"), Lines)
        Assert.Contains(Centred("SAMPLE FASHIONS"), Lines)
        Assert.Contains(Centred("Terminal 7: test print. Goods once sold will be exchanged within 7 days."), Lines)
        Assert.DoesNotContain(Centred("Thank you for shopping with us!"), Lines)
    End Sub

    <Theory>
    <InlineData(101, "A", 9999, "Invalid Header - ssp_BillCopyHeader4Print ErrChk : 5")>
    <InlineData(999, "A", 1001, "Store Details not Found Exception - ssp_GetStoreDetails4PrintOut ErrChk : 5")>
    <InlineData(102, "B", 2, "Customer Detail Not Found Exception - ssp_GetCustomerDetails4PrintOut ErrChk : 8")>
    Public Sub MissingRecordStopsPrint(ByVal StoreCode As Integer, ByVal Series As String, ByVal Number As Integer, ByVal Message As String)
        ' A missing record raises ApplicationException, whose message names the procedure and an
        ' ErrChk code.
        Dim Failure = Assert.Throws(Of ApplicationException)(Sub() Host.Print(StoreCode, #12/1/2026#, Series, Number, "Bill", Output))
        Assert.Equal(Message, Failure.Message)
    End Sub

    <Fact>
    Public Sub StoreWithoutBrandNamePrintsClientName()
        Assert.Contains(Centred("Sample Retail Pvt Ltd"), Print(102, "B", 1, "Bill"))
    End Sub

    <Fact>
    Public Sub SaleTotalWithoutDiscountIs96Wide()
        ' Single fails if there is no Sale Total line or more than one.
        Dim SaleTotal = Print(102, "B", 1, "Bill").Single(Function(Line) Line.StartsWith("Sale Total"))
        Assert.Equal(96, SaleTotal.Length)
        Assert.EndsWith(" 250.00", SaleTotal)
    End Sub

    <Fact>
    Public Sub LongTermsLinePrintsWrappedAndCentred()
        Dim LongLine = "Exchange is allowed within seven days of purchase on producing this bill with the price tags intact, except on discounted goods."
        ' Terms is shared by every test, so this file for store 102 is deleted in Finally.
        File.WriteAllText(Path.Combine(Terms, "102.txt"), LongLine & vbCrLf)
        Try
            ' Joining the trimmed pieces with spaces must rebuild the sentence, so wrapping breaks
            ' only at spaces and each piece is centred.
            Dim Wrapped = Print(102, "B", 1, "Bill").Where(Function(Line) Line.Trim() <> "" AndAlso LongLine.Contains(Line.Trim())).ToArray()
            Assert.Equal(LongLine, String.Join(" ", Wrapped.Select(Function(Line) Line.Trim())))
            Assert.All(Wrapped, Sub(Line) Assert.Equal(Centred(Line.Trim()), Line))
        Finally
            File.Delete(Path.Combine(Terms, "102.txt"))
        End Try
    End Sub

End Class
