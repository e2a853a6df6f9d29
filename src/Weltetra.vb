' Writes a fixed-width, 96-column text printout of one bill to a .txt file for the store, series,
' number and date set through the properties. CreatePrint opens a database connection, then loads
' the store details, bill header, product lines, optional customer details and payment rows. It
' writes, in this order: the store block, a centred title, the bill number and date, the item
' table, totals, salesman, payments, terms text and trailing blank lines. The connection and the
' query parameter table are fields filled inside CreatePrint, so the properties must be set before
' it is called. WrapText breaks long terms lines for it.
Imports System.Xml
Imports System.IO
Imports Fennoren.Web.Help
Imports Fennoren.Shopaid.Data4Sql
Imports Fennoren.Shopaid.Interfaces
Imports Fennoren.Web.Util4BillPrint
Public Class Weltetra
    Implements IBillPrint

    Private Print_StoreCode As Integer
    Private Print_TerminalNumber As Integer
    Private Print_TransactionDate As DateTime
    Private Print_TransactionNumber As Integer
    Private Print_TransactionSeries As String
    ''' <summary>
    ''' Holds "Bill", "BillCopy" or a "TestPrint|&lt;terminal number&gt;" pair. CreatePrint uses it
    ''' to choose the printed title and where store details and terms come from. Any other value
    ''' prints like "Bill".
    ''' </summary>
    Private Print_Type As String
    ''' <summary>
    ''' Set to a directory before CreatePrint runs. CreatePrint appends the file name to this field,
    ''' so afterwards it holds the full path of the written file.
    ''' </summary>
    Private Print_FilePath As String
    Private Print_Mode As String

    ''' <summary>
    ''' Opened at the start of CreatePrint and closed in its Finally block. The same connection is
    ''' passed to every query made during one print.
    ''' </summary>
    Private Con As System.Data.Common.DbConnection = Nothing
    ''' <summary>
    ''' Rebuilt on each CreatePrint with the keys BDate, BSeries, BNumber and SCode. The same table
    ''' feeds the header, detail and payment queries, so all three read the same bill.
    ''' </summary>
    Private ParamTable As Hashtable

    Public Property FilePath() As String Implements Shopaid.Interfaces.IBillPrint.FilePath
        Get
            Return (Print_FilePath)
        End Get
        Set(ByVal Value As String)
            Print_FilePath = Value
        End Set
    End Property

    Public Property Mode() As String
        Get
            Return (Print_Mode)
        End Get
        Set(ByVal Value As String)
            Print_Mode = Value
        End Set
    End Property

    Public Property StoreCode() As Integer Implements Shopaid.Interfaces.IBillPrint.StoreCode
        Get
            Return (Print_StoreCode)
        End Get
        Set(ByVal Value As Integer)
            Print_StoreCode = Value
        End Set
    End Property

    Public Property TerminalNumber() As Integer Implements Shopaid.Interfaces.IBillPrint.TerminalNumber
        Get
            Return (Print_TerminalNumber)
        End Get
        Set(ByVal Value As Integer)
            Print_TerminalNumber = Value
        End Set
    End Property

    Public Property TransactionDate() As Date Implements Shopaid.Interfaces.IBillPrint.TransactionDate
        Get
            Return (Print_TransactionDate)
        End Get
        Set(ByVal Value As Date)
            Print_TransactionDate = Value
        End Set
    End Property

    Public Property TransactionNumber() As Integer Implements Shopaid.Interfaces.IBillPrint.TransactionNumber
        Get
            Return (Print_TransactionNumber)
        End Get
        Set(ByVal Value As Integer)
            Print_TransactionNumber = Value
        End Set
    End Property

    Public Property TransactionSeries() As String Implements Shopaid.Interfaces.IBillPrint.TransactionSeries
        Get
            Return (Print_TransactionSeries)
        End Get
        Set(ByVal Value As String)
            Print_TransactionSeries = Value
        End Set
    End Property

    Public Property Type() As String Implements Shopaid.Interfaces.IBillPrint.Type
        Get
            Return (Print_Type)
        End Get
        Set(ByVal Value As String)
            Print_Type = Value
        End Set
    End Property



    ''' <summary>
    ''' Breaks text into lines no longer than LineWidth, joined by vbCrLf, cutting at the last blank
    ''' inside each chunk. Example with width 10 and "the quick brown fox": the first chunk "the
    ''' quick " is cut before its blank to "the quick", leaving " brown fox". That remainder is
    ''' exactly 10 characters, so the loop ends, and its leading blank is dropped, giving "the
    ''' quick" CrLf "brown fox".
    ''' </summary>
    Private Function WrapText(ByVal Terms As String, ByVal LineWidth As Int32) As String
        Dim RetStr As String = ""
        Dim StrFromTerms As String = ""

        ' Runs a single pass over the text, so a run of three blanks becomes two, not one.
        Terms = Terms.Replace("  ", " ")
        While (Terms.Length > LineWidth)
            StrFromTerms = Terms.Substring(0, LineWidth)
            ' Scans backward for a blank. The scan stops before index 0, so a chunk with no blank
            ' past its first character is cut hard at LineWidth characters, splitting a word.
            Dim BreakPoint As Int32 = StrFromTerms.Length - 1
            While BreakPoint > 0
                If StrFromTerms.Substring(BreakPoint, 1) = " " Then
                    'Excludes the last Blank 
                    StrFromTerms = Left(StrFromTerms, BreakPoint)
                    Exit While
                End If
                BreakPoint = BreakPoint - 1
            End While
            ' The rest starts right after the kept text, so the blank used as the break point
            ' stays at the front of the next chunk. The leading-blank check below then removes it.
            Terms = Terms.Substring(StrFromTerms.Length, Terms.Length - StrFromTerms.Length)


            'Deletes leading Blank at the begining of a line.
            If StrFromTerms.Substring(0, 1) = " " Then StrFromTerms = StrFromTerms.Substring(1, StrFromTerms.Length - 1)

            ' Lines are joined with vbCrLf because CreatePrint splits the result on that exact
            ' separator.
            RetStr = RetStr & StrFromTerms & vbCrLf
        End While

        'Deletes leading Blank at the begining of a line.
        If Terms.Substring(0, 1) = " " Then Terms = Terms.Substring(1, Terms.Length - 1)

        RetStr = RetStr & Terms
        Return (RetStr)
    End Function

    ''' <summary>
    ''' Returns "1" once the whole file is written. Any failure is rethrown as an
    ''' ApplicationException whose message ends with the last Stage value reached, and the Finally
    ''' block closes the connection and the writer either way.
    ''' </summary>
    Public Function CreatePrint() Implements Shopaid.Interfaces.IBillPrint.CreatePrint
        Dim BillHeader_Node As XmlNode
        Dim XmlResult As String = ""
        Dim BillDetailNodeList As XmlNodeList
        Dim Customer_Node As XmlNode
        Dim Customer_Document As XmlDocument
        Dim CustomerCode As Object
        Dim Str As String
        Dim StoreInfo_Node As XmlNode

        ' Stage is raised as the work goes on and reported in the error text, so a failure message
        ' shows how far the printout got.
        Dim Stage As Integer = 0
        Dim FS As System.IO.FileStream = Nothing
        Dim SW As System.IO.StreamWriter = Nothing

        Dim LineWidth As Integer = 96
        Dim TotalAmt As Double = 0
        Dim Total_Disc As Double = 0
        Dim TotalQty As Double = 0

        Dim HeaderMsg As String = ""
        Dim Header As String = ""

        Dim TerminalNo As Integer
        Dim ForwardFeed As Int32
        Dim ForwardFeed4A4 As Int32

        Dim sb_paydetails As New System.Text.StringBuilder
        Dim PayList As String
        Dim line As String
        Dim lp As Int16
        Dim ex As Exception
        Dim SeparatorLine As String
        Dim TermMessageFile As String = ""
        Dim TermLines() As String
        Dim TestPrint As String = ""
        Dim A4Feed As Int16

        Try

            Stage = 1
            Con = Helper.GetConnection()
            If Con.State <> ConnectionState.Open Then Con.Open()

            Stage = 2

            ParamTable = New Hashtable
            ParamTable.Add("BDate", Print_TransactionDate)
            ParamTable.Add("BSeries", Print_TransactionSeries)
            ParamTable.Add("BNumber", Print_TransactionNumber)
            ParamTable.Add("SCode", Print_StoreCode)

            SeparatorLine = ""
            ' Builds a rule of 96 dashes, one per column, drawn between the sections of the
            ' printout.
            For lp = 1 To LineWidth
                SeparatorLine = SeparatorLine & "-"
            Next

            Stage = 3


            HeaderMsg = CStr(Helper.GetOptionValue4ParamKey("BillHeaderMessage1", Print_StoreCode, Con, Nothing))

            ' Example: "TestPrint|12" gives TestPrint = "TestPrint", TerminalNo = 12 and the title
            ' "TestPrint". Any type starting with "Tes" enters this branch, but the later
            ' test-print branches run only when the part before "|" is exactly "TestPrint".
            If Print_Type.Substring(0, 3) = "Tes" Then
                TestPrint = Print_Type.Split("|"c)(0)
                TerminalNo = CInt(Print_Type.Split("|"c)(1))
                Header = "TestPrint"
            ElseIf Print_Type = "BillCopy" Then
                Header = HeaderMsg & " Copy"
            ElseIf Print_Type = "Bill" Then
                Header = HeaderMsg
            Else
                Header = HeaderMsg
            End If

            Stage = 4


            ' A test print looks up store details by the terminal number taken from Print_Type.
            ' Any other print looks them up by the store code. With store code 0 and no test
            ' print, no query runs and XmlResult stays empty.
            If TestPrint = "TestPrint" Then
                XmlResult = Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", CStr(TerminalNo))
            ElseIf Print_StoreCode <> 0 Then
                XmlResult = Helper.GetResult4StoredProcedure("ssp_GetStoreDetails4PrintOut", CStr(Print_StoreCode))
            End If

            Stage = 5
            ' An empty result, including the store-code-0 case above, or the "No Record Found"
            ' text stops the print here with an exception.
            If XmlResult Is Nothing Or XmlResult = "No Record Found" Or XmlResult = "" Then
                Throw New ApplicationException("Store Details not Found Exception - ssp_GetStoreDetails4PrintOut")
            ElseIf XmlResult.Contains("<StoreDetails>") Then
                Dim StoreInfo_XmlDoc As New XmlDocument
                StoreInfo_XmlDoc.LoadXml(XmlResult)
                StoreInfo_Node = StoreInfo_XmlDoc.SelectSingleNode("//StoreDetails/Store")
            End If

            XmlResult = ""
            Stage = 6
            '--B4 header and BD 
            Stage = 4
            ' The header row supplies CustomerCode, BillTime, the totals, ROD and SalesmanName,
            ' all read further down.
            XmlResult = CStr(BillPrintHelper.GetBillCopyHeader4Print(Con, ParamTable, 2))

            Stage = 5
            If XmlResult Is Nothing Or XmlResult = "No Record Found" Or XmlResult = "" Then
                Throw New ApplicationException("Invalid Header - ssp_BillCopyHeader4Print")
            ElseIf XmlResult.Contains("<BillInfo>") Then
                Dim BillHeader_XmlDoc As New XmlDocument
                BillHeader_XmlDoc.LoadXml(XmlResult)
                BillHeader_Node = BillHeader_XmlDoc.SelectSingleNode("//BillInfo/BillHeader")
            End If

            XmlResult = ""
            Stage = 6

            XmlResult = CStr(BillPrintHelper.GetBillCopyDetail4Print(Con, ParamTable, 2))

            Stage = 7
            If XmlResult Is Nothing Or XmlResult = "No Record Found" Or XmlResult = "" Then
                Throw New ApplicationException("Invalid Detail - ssp_BillCopyDetail4Print")
            ElseIf XmlResult.Contains("<BillInfo>") Then
                Dim BillDetail_XmlDoc As New XmlDocument
                BillDetail_XmlDoc.LoadXml(XmlResult)
                ' Collects every Product element, one per printed item line, in document order.
                BillDetailNodeList = BillDetail_XmlDoc.DocumentElement.SelectNodes("//BillInfo/Product")
            End If

            Stage = 8
            'Customer Permanent details
            CustomerCode = BillHeader_Node.Attributes("CustomerCode").Value
            ' Customer details are fetched only for a code other than empty or "0". If that code
            ' is set and the result has no CustomerDetails element, the whole print fails.
            If Not CustomerCode Is Nothing And CustomerCode <> "" And CustomerCode <> "0" Then
                XmlResult = Helper.GetResult4StoredProcedure("ssp_GetCustomerDetails4PrintOut", CStr(CustomerCode))
                If XmlResult.Contains("<CustomerDetails>") Then
                    Customer_Document = New XmlDocument
                    Customer_Document.LoadXml(XmlResult)
                    Customer_Node = Customer_Document.DocumentElement.SelectSingleNode("//CustomerDetails/Customer")
                Else
                    Throw New ApplicationException("Customer Detail Not Found Exception - ssp_GetCustomerDetails4PrintOut")
                End If
            End If
            Stage = 9


            ForwardFeed = CInt(Helper.GetOptionValue4ParamKey("ForwardFeed", StoreCode, Con, Nothing))

            Dim FileNo As String = String.Concat(Print_TransactionSeries, Print_TransactionNumber.ToString)
            Stage = 10
            ' Creates the target directory if it is missing, so the FileStream below can open a
            ' new file there.
            If Not (Directory.Exists(Print_FilePath)) Then
                Directory.CreateDirectory(Print_FilePath)
            End If

            ' Example: series "A" and number 12 produce "<directory>\A12.txt". FileMode.Create
            ' replaces any earlier file for the same bill.
            Print_FilePath &= "\" + Print_TransactionSeries + Print_TransactionNumber.ToString + ".txt"

            Const ESC As Char = Chr(27)

            FS = New System.IO.FileStream(Print_FilePath, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Write)

            SW = New System.IO.StreamWriter(FS)
            ' The first line of the file is a printer control sequence made of ESC followed by
            ' "M", sent ahead of all text.
            SW.WriteLine(ESC + "M")
            Str = ""
            Dim TempStr1 As String = ""
            Dim TempStr2 As String = ""
            Stage = 11
            Dim CompanyName As String = ""

            If Not StoreInfo_Node.Attributes("StoreBrandName1") Is Nothing AndAlso Trim(StoreInfo_Node.Attributes("StoreBrandName1").Value) <> "" Then
                CompanyName = Trim(StoreInfo_Node.Attributes("StoreBrandName1").Value)
            End If
            TempStr1 = CompanyName

            If Trim(TempStr1) <> "" Then
                ' Centres the text by padding it to half the width plus half its own length. For a
                ' 20-character name that is 48 + 10 = 58, so 38 blanks go in front. For 21
                ' characters, 58.5 converts to 58 under the language's round-half-to-even rule.
                ' Text is first cut to 96 characters.
                Str = Left(TempStr1, LineWidth).PadLeft(((LineWidth / 2) + (Left(TempStr1, LineWidth).Length / 2))) + ControlChars.CrLf
            End If
            'or by default you can get the store or project name 

            If Not StoreInfo_Node.Attributes("StoreBrandName") Is Nothing AndAlso Trim(StoreInfo_Node.Attributes("StoreBrandName").Value) <> "" Then
                CompanyName = Trim(StoreInfo_Node.Attributes("StoreBrandName").Value)
            Else
                CompanyName = Setup.GetClientName(Con)
            End If
            TempStr1 = CompanyName

            If Trim(TempStr1) <> "" Then
                Str = Str + Left(TempStr1, LineWidth).PadLeft(((LineWidth / 2) + (Left(TempStr1, LineWidth).Length / 2))) + ControlChars.CrLf
            End If

            Stage = 12
            TempStr1 = ""
            ' Address1 and Address2 are joined, each followed by a comma, into one centred line.
            ' Example: "Main Road" and "Block B" give "Main Road,Block B,".
            If Not StoreInfo_Node.Attributes("Address1") Is Nothing AndAlso Trim(StoreInfo_Node.Attributes("Address1").Value) <> "" Then
                TempStr1 = StoreInfo_Node.Attributes("Address1").Value
            End If
            If Trim(TempStr1) <> "" Then
                TempStr2 = TempStr1 + ","
            End If

            Stage = 13
            TempStr1 = ""
            If Not StoreInfo_Node.Attributes("Address2") Is Nothing AndAlso Trim(StoreInfo_Node.Attributes("Address2").Value) <> "" Then
                TempStr1 = StoreInfo_Node.Attributes("Address2").Value
            End If
            If Trim(TempStr1) <> "" Then
                TempStr2 = TempStr2 + TempStr1 + ","
            End If

            If Trim(TempStr2) <> "" Then
                Str = Str + Left(TempStr2, LineWidth).PadLeft(((LineWidth / 2) + (Left(TempStr2, LineWidth).Length / 2)))
            End If
            ' The name lines end in CrLf and the address line does not, because WriteLine adds the
            ' final line end itself.
            SW.WriteLine(Str)
            Str = ""

            TempStr1 = ""
            TempStr2 = ""

            Stage = 14
            TempStr1 = ""
            If Not StoreInfo_Node.Attributes("Address3") Is Nothing AndAlso Trim(StoreInfo_Node.Attributes("Address3").Value) <> "" Then
                TempStr1 = StoreInfo_Node.Attributes("Address3").Value
            End If
            If Trim(TempStr1) <> "" Then
                TempStr2 = TempStr1 + ","
            End If

            TempStr1 = ""
            If Not StoreInfo_Node.Attributes("CityName") Is Nothing AndAlso Trim(StoreInfo_Node.Attributes("CityName").Value) <> "" Then
                TempStr1 = StoreInfo_Node.Attributes("CityName").Value
            End If
            If Trim(TempStr1) <> "" Then
                TempStr2 = TempStr2 + TempStr1
            End If

            If Trim(TempStr2) <> "" Then
                Str = Str + Left(TempStr2, LineWidth).PadLeft(((LineWidth / 2) + (Left(TempStr2, LineWidth).Length / 2))) + ControlChars.CrLf
            End If

            TempStr1 = ""
            TempStr2 = ""

            '16-feb-07
            Stage = 16
            ' TempStr2 was cleared just before this, so pincode and phone form a new line, such as
            ' "Pincode - 600001,PH No : 2345678".
            If Not StoreInfo_Node.Attributes("Pincode") Is Nothing AndAlso Trim(StoreInfo_Node.Attributes("Pincode").Value) <> "" Then
                TempStr1 = StoreInfo_Node.Attributes("Pincode").Value
            End If
            If Trim(TempStr1) <> "" Then
                TempStr2 = TempStr2 + "Pincode - " + TempStr1 + ","
            End If

            Stage = 17
            TempStr1 = ""
            If Not StoreInfo_Node.Attributes("LandLine") Is Nothing AndAlso Trim(StoreInfo_Node.Attributes("LandLine").Value) <> "" Then
                TempStr1 = StoreInfo_Node.Attributes("LandLine").Value
            End If
            If Trim(TempStr1) <> "" Then
                TempStr2 = TempStr2 + "PH No : " + TempStr1
            End If

            If Trim(TempStr2) <> "" Then
                Str = Str + Left(TempStr2, LineWidth).PadLeft(((LineWidth / 2) + (Left(TempStr2, LineWidth).Length / 2))) + ControlChars.CrLf
            End If

            Stage = 18
            TempStr1 = ""
            TempStr2 = ""
            If Not StoreInfo_Node.Attributes("Email") Is Nothing AndAlso Trim(StoreInfo_Node.Attributes("Email").Value) <> "" Then
                TempStr1 = StoreInfo_Node.Attributes("Email").Value
            End If
            If Trim(TempStr1) <> "" Then
                TempStr2 = TempStr2 + "Email : " + TempStr1
            End If

            If Trim(TempStr2) <> "" Then
                Str = Str + Left(TempStr2, LineWidth).PadLeft(((LineWidth / 2) + (Left(TempStr2, LineWidth).Length / 2))) + ControlChars.CrLf
            End If

            '15-feb07
            Stage = 19
            TempStr1 = ""
            TempStr2 = ""

            ' TIN and CST numbers share one centred line, joined by " & CST No. : ".
            If Not StoreInfo_Node.Attributes("TINNumber") Is Nothing AndAlso Trim(StoreInfo_Node.Attributes("TINNumber").Value) <> "" Then
                TempStr1 = StoreInfo_Node.Attributes("TINNumber").Value
            End If
            If Trim(TempStr1) <> "" Then
                TempStr2 = "TIN NO. : " + TempStr1
            End If

            TempStr1 = ""
            If Not StoreInfo_Node.Attributes("CSTNumber") Is Nothing AndAlso Trim(StoreInfo_Node.Attributes("CSTNumber").Value) <> "" Then
                TempStr1 = StoreInfo_Node.Attributes("CSTNumber").Value
            End If

            If Trim(TempStr1) <> "" Then
                TempStr2 = TempStr2 + " & CST No. : " + TempStr1
            End If

            Stage = 20
            If Trim(TempStr2) <> "" Then
                Str = Str + Left(TempStr2, LineWidth).PadLeft(((LineWidth / 2) + (Left(TempStr2, LineWidth).Length / 2)))
            End If

            Stage = 21

            SW.WriteLine(Str)
            Str = ""
            TempStr1 = ""
            TempStr2 = ""

            Str = SeparatorLine
            SW.WriteLine(Str)

            Str = ""
            TempStr1 = Header
            If TempStr1 <> "" Then
                Str = Str + Left(TempStr1, LineWidth).PadLeft(((LineWidth / 2) + (Left(TempStr1, LineWidth).Length / 2)))
            End If
            SW.WriteLine(Str)
            Str = ""

            Str = SeparatorLine
            SW.WriteLine(Str)

            Stage = 22

            Str = ""
            TempStr1 = ""
            TempStr2 = ""
            TempStr1 = FileNo
            If Trim(TempStr1) <> "" Then
                ' The bill number is series plus number, such as "A12". The label is padded to 20
                ' characters so the date part starts at the same column on every bill.
                TempStr2 = ("Bill NO : " + TempStr1).PadRight(20)
            End If

            Stage = 23

            '21-feb-07
            TempStr1 = ""
            ' The date is printed as day-month-two-digit-year, followed by the bill time after a
            ' comma when the header has one.
            TempStr1 = Format(Print_TransactionDate, "dd-MM-yy")

            If Not BillHeader_Node.Attributes("BillTime") Is Nothing AndAlso Trim(BillHeader_Node.Attributes("BillTime").Value) <> "" Then
                TempStr1 = TempStr1 + "," + BillHeader_Node.Attributes("BillTime").Value
            End If

            If Trim(TempStr1) <> "" Then
                ' The date text is cut to 30 characters and right-aligned in 76, so it ends at
                ' column 96 after the 20-character bill-number part.
                TempStr2 = TempStr2 + Left("Bill Date : " + TempStr1, 30).PadLeft(76)
            End If

            If TempStr2 <> "" Then
                ' The line is already 96 characters when a bill number exists. The centring pad
                ' asks for only about 56, so it leaves the line unchanged.
                Str = Str + Left(TempStr2, LineWidth).PadLeft(((LineWidth / 2) + (Left(TempStr1, LineWidth).Length / 2)))
            End If
            SW.WriteLine(Str)
            TempStr1 = ""
            TempStr2 = ""
            Str = ""

            Stage = 24
            Str = SeparatorLine + ControlChars.CrLf
            ' Column widths including separating blanks are 4, 9, 26, 10, 4, 11, 8, 6, 9 and 9,
            ' which total 96. "BAS.AMOUNT" has 10 characters, so its PadLeft(9) leaves it at 10.
            Str = Str + "SNO "
            Str = Str & "STOCK NO".PadRight(8) + " "
            Str = Str & "PRODUCT DESCRIPTION".PadRight(25) + " "
            Str = Str & "MRP".PadLeft(9) + " "
            Str = Str & "QTY".PadLeft(3) + " "
            Str = Str & "BAS.AMOUNT".PadLeft(9) + " "
            Str = Str & "DIS.AMT".PadLeft(7) + " "
            Str = Str & "VAT %".PadRight(5) + " "
            Str = Str & "VAT AMT".PadLeft(8) + " "
            Str = Str & "AMOUNT".PadLeft(9) + ControlChars.CrLf

            Str = Str + SeparatorLine + ControlChars.CrLf

            Stage = 25

            ' Each product row uses the same widths as the heading. Values are cut with Left, so a
            ' product name longer than 25 characters loses its end. TotalAmt adds up every row's
            ' Amount for the sale total below.
            For Each BillDetailNode As XmlNode In BillDetailNodeList
                TotalAmt += CDbl(BillDetailNode.Attributes("Amount").Value)
                TotalQty += Convert.ToDouble(BillDetailNode.Attributes("Quantity").Value)
                Total_Disc += Convert.ToDouble(BillDetailNode.Attributes("OverAllProductDiscountAmt").Value)

                Str = Str + Left(BillDetailNode.Attributes("SNo").Value, 3).PadLeft(3) + " "
                Str = Str + Left(BillDetailNode.Attributes("AlternateProductCodes").Value, 8).PadRight(8) + " "
                Str = Str + Left(BillDetailNode.Attributes("ProductName").Value, 25).PadRight(25) + " "
                Str = Str + Left(BillDetailNode.Attributes("MRP").Value, 9).PadLeft(9) + " "
                Str = Str + Left(BillDetailNode.Attributes("Quantity").Value, 3).PadLeft(3) + " "
                Str = Str + Left(BillDetailNode.Attributes("GrossAmount").Value, 10).PadLeft(10) + " "
                ' Shows the sum of the line discount and the product discount amount in Fixed
                ' format. For example, 5 and 2.5 print as "7.50".
                Str = Str + Left(Format((CDbl(BillDetailNode.Attributes("Discount").Value) + CDbl(BillDetailNode.Attributes("PDiscountAmt").Value)), "FIXED"), 7).PadLeft(7) + " "
                Str = Str + Left(BillDetailNode.Attributes("Tax").Value, 5).PadRight(5) + " "
                Str = Str + Left(BillDetailNode.Attributes("TaxAmount").Value, 8).PadLeft(8) + " "
                Str = Str + Left(BillDetailNode.Attributes("Amount").Value, 9).PadLeft(9) + ControlChars.CrLf

            Next
            Stage = 26
            Str = Str & SeparatorLine

            SW.WriteLine(Str)

            Str = ""
            TempStr1 = ""
            TempStr2 = ""
            Stage = 27

            ' With or without the discount, the widths add up to 12 + 40 + 19 + 25 = 96.
            Str = "Sale Total  "

            If Not BillHeader_Node.Attributes("TotalQuantity") Is Nothing AndAlso Trim(BillHeader_Node.Attributes("TotalQuantity").Value) <> "" Then
                Str = Str + BillHeader_Node.Attributes("TotalQuantity").Value.PadLeft(40)
            End If
            If Not BillHeader_Node.Attributes("DiscountAmount") Is Nothing AndAlso Trim(BillHeader_Node.Attributes("DiscountAmount").Value) <> "" AndAlso CDbl(BillHeader_Node.Attributes("DiscountAmount").Value) <> 0 Then
                Str = Str + "Tot Disc :".PadLeft(11) + BillHeader_Node.Attributes("DiscountAmount").Value.PadLeft(8)
            Else
                Str = Str & "".PadRight(19)
            End If

            If Not BillHeader_Node.Attributes("BillAmount") Is Nothing AndAlso Trim(BillHeader_Node.Attributes("BillAmount").Value) <> "" Then
                ' The figure printed is the sum of the product Amount values, not the header
                ' BillAmount. The header attribute only decides whether the figure appears.
                Str = Str + (Format(TotalAmt.ToString, "FIXED").PadLeft(25))
            End If

            Stage = 28
            SW.WriteLine(Str)
            ' The label is padded to 87 and the value to 9, giving 96 columns. The value is a
            ' string, so the F2 specifier leaves its text as stored.
            SW.WriteLine(("ROD : ").PadLeft(87) + (String.Format("{0:F2}", BillHeader_Node.Attributes("ROD").Value)).PadLeft(9))

            Str = SeparatorLine
            SW.WriteLine(Str)
            Str = ""

            '22-feb-07
            SW.WriteLine(("Total Amt : ").PadLeft(87) + (String.Format("{0:F2}", BillHeader_Node.Attributes("BillAmount").Value)).PadLeft(9))

            Str = SeparatorLine
            SW.WriteLine(Str)


            TempStr1 = ""
            TempStr2 = ""
            Str = ""

            ' The salesman line and its rule are written only when the header names a salesman.
            If Not BillHeader_Node.Attributes("SalesmanName") Is Nothing AndAlso Trim(BillHeader_Node.Attributes("SalesmanName").Value) <> "" Then
                Str = "Salesman Name  :"
                Str = Str + BillHeader_Node.Attributes("SalesmanName").Value

                SW.WriteLine(Str)
                Str = SeparatorLine
                SW.WriteLine(Str)
                Str = ""
            End If


            'PayMode DS 
            Dim dsPayDetails As New DataSet
            ' Reads the payment rows for the same bill through ParamTable. Only the first table of
            ' the DataSet is used.
            Helper.GetResult(Con, ParamTable, "ssp_BillCopyPaymentDetails", True, Nothing, dsPayDetails, Nothing, Nothing)
            Str = ""
            Dim drPay As DataRow
            If dsPayDetails.Tables(0).Rows.Count > 0 Then
                If sb_paydetails.Length > 0 Then sb_paydetails.Remove(0, sb_paydetails.Length)
                For Each drPay In dsPayDetails.Tables(0).Rows
                    ' Entries after the first are joined with " , ". Coupon, CCN, Cheque and
                    ' CreditCard entries add their reference fields in brackets, and every other
                    ' mode prints as "Mode = Amount". A coupon with amount 0 gets an extra "="
                    ' before the bracket.
                    If drPay("PaymentMode") = "Coupon" Then
                        If drPay("Amount") <> 0 Then
                            If sb_paydetails.Length > 0 Then
                                sb_paydetails.Append(" , " & drPay("PaymentMode") & "=" & drPay("Amount") & "(Coupon number=" & drPay("ModeReference") & "," & "coupon type=" & drPay("ModeType") & ")")
                            Else
                                sb_paydetails.Append(drPay("PaymentMode") & "=" & drPay("Amount") & "(Coupon number=" & drPay("ModeReference") & "," & "Coupon type=" & drPay("ModeType") & ")")
                            End If
                        Else
                            If sb_paydetails.Length > 0 Then
                                sb_paydetails.Append(" , " & drPay("PaymentMode") & "=" & drPay("Amount") & "=" & "(Coupon number=" & drPay("ModeReference") & "," & "coupon type=" & drPay("ModeType") & ")")
                            Else
                                sb_paydetails.Append(drPay("PaymentMode") & "=" & drPay("Amount") & "=" & "(Coupon number=" & drPay("ModeReference") & "," & "Coupon type=" & drPay("ModeType") & ")")
                            End If
                        End If

                    ElseIf drPay("PaymentMode") = "CCN" Then
                        If sb_paydetails.Length > 0 Then
                            sb_paydetails.Append(" , " & drPay("PaymentMode") & "=" & drPay("Amount") & "(No:" & drPay("CCNNumber") & "," & "Date:" & drPay("CCNDate") & ")")
                        Else
                            sb_paydetails.Append(drPay("PaymentMode") & "=" & drPay("Amount") & "(No:" & drPay("CCNNumber") & "," & "Date:" & drPay("CCNDate") & ")")
                        End If
                        '--03aug'06-------------------------------------------------------------------------------
                    ElseIf drPay("PaymentMode") = "Cheque" Then
                        If sb_paydetails.Length > 0 Then
                            sb_paydetails.Append(" , " & drPay("PaymentMode") & "=" & drPay("Amount") & "(Bank:" & drPay("BankName") & "," & "Cheque no:" & drPay("ChequeNumber") & ")")
                        Else
                            sb_paydetails.Append(drPay("PaymentMode") & "=" & drPay("Amount") & "(Bank:" & drPay("BankName") & "," & "Cheque no:" & drPay("ChequeNumber") & ")")
                        End If
                    ElseIf drPay("PaymentMode") = "CreditCard" Then
                        If sb_paydetails.Length > 0 Then
                            sb_paydetails.Append(" , " & drPay("PaymentMode") & "=" & drPay("Amount") & "=" & "(CreditCard Number=" & drPay("ModeReference") & "," & "CreditCard type=" & drPay("ModeType") & ")")
                        Else
                            sb_paydetails.Append(drPay("PaymentMode") & "=" & drPay("Amount") & "=" & "(CreditCard number=" & drPay("ModeReference") & "," & "CreditCard type=" & drPay("ModeType") & ")")
                        End If
                    Else
                        If sb_paydetails.Length > 0 Then
                            sb_paydetails.Append(" , " & drPay("PaymentMode") & " = " & drPay("Amount"))
                        Else
                            sb_paydetails.Append(drPay("PaymentMode") & " = " & drPay("Amount"))
                        End If
                    End If
                Next

                ' Example: a cash row of 100 and a cheque row of 50 give " Payment Details : Cash
                ' = 100 , Cheque=50(Bank:...,Cheque no:...)". The line is not wrapped to 96
                ' columns.
                sb_paydetails.Insert(0, " Payment Details : ")
                PayList = sb_paydetails.ToString

                ' Drops the leading blank from the inserted label, so the written line starts with
                ' "Payment Details".
                SW.WriteLine(IIf(PayList.Substring(0, 1) = " ", PayList.Substring(1, PayList.Length - 1), PayList))
                SW.WriteLine()
                Str = ""
            End If

            If TestPrint = "TestPrint" Then

                ' A test print first looks for a terms file named after the terminal number, and
                ' other prints look for one named after the store code. Both fall back to a shared
                ' Terms.txt, and with neither file no terms are printed. MapPath goes through
                ' HttpContext.Current, so this needs a running web request.
                If System.IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath("/shopaid/billpages/bills/Terms/" + CType(TerminalNo, String) + ".txt")) = True Then
                    TermMessageFile = System.Web.HttpContext.Current.Server.MapPath("/shopaid/billpages/bills/Terms/" + CType(TerminalNo, String) + ".txt")
                ElseIf System.IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath("/shopaid/billpages/bills/Terms/Terms.txt")) = True Then
                    TermMessageFile = System.Web.HttpContext.Current.Server.MapPath("/shopaid/billpages/bills/Terms/Terms.txt")
                End If
            Else
                If System.IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath("/shopaid/billpages/bills/Terms/" + CType(Print_StoreCode, String) + ".txt")) = True Then
                    TermMessageFile = System.Web.HttpContext.Current.Server.MapPath("/shopaid/billpages/bills/Terms/" + CType(Print_StoreCode, String) + ".txt")
                ElseIf System.IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath("/shopaid/billpages/bills/Terms/Terms.txt")) = True Then
                    TermMessageFile = System.Web.HttpContext.Current.Server.MapPath("/shopaid/billpages/bills/Terms/Terms.txt")
                End If
            End If

            If TermMessageFile <> "" Then
                Str = ""

                Using sr As New IO.StreamReader(TermMessageFile)
                    ' LF becomes a blank and the text is split on CR. Example: "a" CrLf CrLf "b"
                    ' gives "a", " " and " b", so every line after the first starts with a blank.
                    TermLines = sr.ReadToEnd.Replace(vbLf, " ").Split(ControlChars.Cr)
                End Using

                For Each line In TermLines
                    ' Lines longer than 96 columns are wrapped, and each wrapped part is centred
                    ' on its own.
                    If line.Length > LineWidth Then
                        ' Each wrapped line is centred on its own.
                        For Each Str In WrapText(line, LineWidth).Split(New String() {vbCrLf}, StringSplitOptions.None)
                            If Trim(Str) <> "" Then
                                Str = Left(Str, LineWidth).PadLeft(((LineWidth / 2) + (Left(Str, LineWidth).Length / 2)))
                            End If
                            SW.WriteLine(Str)
                        Next
                    Else
                        If line.Length > 0 Then
                            ' Removes the blank left by a CrLf line end before centring. A blank
                            ' line from the file becomes an empty string and is still written, so
                            ' spacing in the terms text is kept.
                            Str = IIf(line.Substring(0, 1) = " ", line.Substring(1, line.Length - 1), line)
                            If Trim(Str) <> "" Then
                                Str = Left(Str, LineWidth).PadLeft(((LineWidth / 2) + (Left(Str, LineWidth).Length / 2)))
                            End If
                            SW.WriteLine(Str)
                        End If

                    End If

                Next

            End If

            Str = ""
            TempStr1 = ""
            TempStr2 = ""

            Str = Str + SeparatorLine
            SW.WriteLine(Str)

            ' Writes as many empty lines as the store's ForwardFeed option. Zero or a negative
            ' value adds none.
            ForwardFeed4A4 = CInt(Helper.GetOptionValue4ParamKey("ForwardFeed", Print_StoreCode, Con, Nothing))
            If ForwardFeed4A4 > 0 Then
                For A4Feed = 1 To ForwardFeed4A4
                    SW.WriteLine()
                Next
            End If

            Return "1"

        Catch ex
            ' The original message is kept and the stage number appended, so callers see one
            ' exception type whatever failed.
            Throw New ApplicationException(ex.Message + " ErrChk : " + CType(Stage, String))
        Finally
            ' Runs on success and failure alike, releasing the connection and the file so the
            ' printout can be opened once this returns.
            If Not Con Is Nothing Then Con.Close()
            If Not SW Is Nothing Then SW.Close()
            If Not FS Is Nothing Then FS.Close()
        End Try
    End Function

End Class
