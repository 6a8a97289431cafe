''' <summary>
''' Each test puts its few rows into the started database (stores 901 to 903, series TS) and
''' prints them through the served page, as a user does.
''' </summary>
Public Class PrintTests
    ''' <summary>
    ''' Every test sends its requests to this one served page, with the fields that Print below
    ''' builds.
    ''' </summary>
    Private Const Page As String = "http://127.0.0.1:8080/shopaid/Ixtelin.aspx"
    Private Const ConnectionString As String = "Host=127.0.0.1;Database=shopaid;Username=shopaid;Password=shopaid"
    Private Shared ReadOnly GRNDate As New Date(2017, 4, 11)

    ''' <summary>
    ''' Runs once, before any test. It deletes the rows that earlier runs left in stores 901 to 903,
    ''' supplier T1 and taxes 901 and 902, then inserts them again, so each run starts from the same
    ''' rows. Detail tables are emptied before their headers.
    ''' </summary>
    Shared Sub New()
        For Each Table As String In {"GRNDetail", "PendingGRNDetail", "GRNHeader", "PendingGRNHeader", "Options", "Store"}
            Exec("DELETE FROM " & Table & " WHERE StoreCode BETWEEN 901 AND 903")
        Next
        Exec("DELETE FROM Supplier WHERE SupplierCode = 'T1'")
        Exec("DELETE FROM Tax WHERE TaxCode IN (901, 902)")
        ' Setup is filled only when it is empty, so a client name already there stays, and the
        ' declaration test builds its folder from that name.
        Exec("INSERT INTO Setup SELECT 'Test Client' WHERE NOT EXISTS (SELECT 1 FROM Setup)")
        ' Store 902 alone has NULL in the column where 901 and 903 hold 902;
        ' StoreWithoutWarehouseAndGrnWithoutSupplierStillPrint prints that store.
        Exec("INSERT INTO Store VALUES (901, 'Test Store', '1 Main Road', 'Block A', '', 'Chennai', '600001', '044-1234', 'store@test.in', 'TIN901', 'CST901', 902, 2)," &
             " (902, 'Test Warehouse', 'Dock 4', '', '', 'Chennai', '', '', '', '', '', NULL, 2)," &
             " (903, 'Option Store', '2 Side Road', '', '', 'Madurai', '', '', '', '', '', 902, 2)")
        ' Only store 903 has options. The title rows for 903 expect "Goods Inward" from the header
        ' message and "DEBIT MEMO" from the lower-case 'debit memo'.
        Exec("INSERT INTO Options VALUES (903, 'InvoicePrintHeaderMessage1', 'Goods Inward'), (903, 'PurchaseReturnPrintHeader', 'debit memo'), (903, 'Precision', '2')")
        Exec("INSERT INTO Supplier VALUES ('T1', 'Acme & Sons', '5 Mill St', '', '', 'Salem', '636001', '98400', 'SUPTIN')")
        Exec("INSERT INTO Tax VALUES (901, 'TVAT 5%'), (902, 'TVAT 14.5%')")
    End Sub

    Private Shared Sub Exec(ByVal Sql As String, ByVal ParamArray Values() As Object)
        Using Con As New Npgsql.NpgsqlConnection(ConnectionString)
            Con.Open()
            Using Cmd As New Npgsql.NpgsqlCommand(Sql, Con)
                For I As Integer = 0 To Values.Length - 1
                    Cmd.Parameters.AddWithValue("p" & I, Values(I))
                Next
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A purchase of three lines, two of tax 901 and one of tax 902.</summary>
    Private Shared Sub AddPurchase(ByVal Store As Integer, ByVal Number As Integer, ByVal TransID As Integer, Optional ByVal Temp As Boolean = False,
                                   Optional ByVal Validity As Integer = 0, Optional ByVal CSTAmount As Decimal = 0)
        Dim Prefix As String = If(Temp, "Pending", "")
        ' The header totals fit together: 451 gross plus 29 tax plus 0.45 round-off gives 480.45
        ' net. Other credits 10 plus debits 5 give the 15.00 that the purchase-return test
        ' expects.
        Exec("INSERT INTO " & Prefix & "GRNHeader (GRNDate, StoreCode, GRNSeries, GRNNumber, TransID, SupplierCode, TransactionValidity, UserName, Remarks," &
             " LRNumber, LRDate, PONumber, PODate, TotalQuantity, GrossAmount, NetAmount, NetTax, CSTAmount, OtherCredits, OtherDebits, ROD)" &
             " VALUES (@p0, @p1, 'TS', @p2, @p3, 'T1', @p4, 'tester', @p5, 'LR9', '2017-04-10', 'PO7', '2017-04-01', 4, 451, 480.45, 29, @p6, 10, 5, 0.45)",
             GRNDate, Store, Number, TransID, Validity, "Remark " & Number, CSTAmount)
        ' The lines are 2 × 125.50 = 251.00, 1 × 100 and 1 × 100, which add up to the 451 gross
        ' and the 4 quantity. Tax 901 covers 251 + 100 = 351 with 12.55 + 4.95 = 17.50 tax; tax
        ' 902 covers 100 with 14.50.
        Exec("INSERT INTO " & Prefix & "GRNDetail VALUES (@p0, @p1, 'TS', @p2, 1, 'ART-1', 'M', 2, 199, 125.50, 901, 12.55)," &
             " (@p0, @p1, 'TS', @p2, 2, 'ART-2', 'L', 1, 150, 100, 902, 14.50), (@p0, @p1, 'TS', @p2, 3, 'ART-3', 'S', 1, 120, 100, 901, 4.95)",
             GRNDate, Store, Number)
    End Sub

    ''' <summary>POSTs the transaction's key, and any further fields, to the page.</summary>
    Private Shared Function Print(ByVal Store As Integer, ByVal Number As Integer, ByVal ParamArray Fields() As String) As String
        Dim Form As New Specialized.NameValueCollection From {{"PrintFormat", "Ixtelin"}, {"TransactionDate", "2017-04-11"},
            {"TransactionNumber", CStr(Number)}, {"StoreCode", CStr(Store)}, {"TransactionSeries", "TS"}, {"Type", "Purchase"}}
        ' Fields are name and value pairs, and a pair overrides the default field of the same
        ' name. An odd count makes Fields(I + 1) go out of range.
        For I As Integer = 0 To Fields.Length - 1 Step 2
            Form(Fields(I)) = Fields(I + 1)
        Next
        Using Client As New Net.WebClient
            Return Text.Encoding.UTF8.GetString(Client.UploadValues(Page, Form))
        End Using
    End Function

    <Fact>
    Public Sub PostedGrnShowsItsOwnReport()
        ' Two GRNs differ only by number, so the asserts show that the page picks the posted one.
        AddPurchase(901, 1, 3)
        AddPurchase(901, 2, 3)
        Dim Html As String = Print(901, 1)
        ' 480.45 splits into 480 rupees and 45 paise. 480 is Four Hundred plus Eighty, and 45 is
        ' Forty Five. "&amp;" and "<br/>" come from the viewer's HTML encoding of & and line
        ' breaks.
        For Each Part As String In {"<div>GRN</div>", "<div>Goods Receipt</div>", "<div>Test Store</div>", "1 Main Road,Block A,<br/>Chennai - 600001,Phone : 044-1234,Email :store@test.in,",
                "<div>TIN901</div>", "<div>CST901</div>", "<td>Acme &amp; Sons,<br/>5 Mill St,Salem - 636001.</td>", "<td>98400</td><td>SUPTIN</td>", "<td>Remark 1</td>",
                "<td>TS1</td><td>11/04/2017</td>", "<td>LR9</td><td>10/04/2017</td>", "<td>PO7</td><td>01/04/2017</td>",
                "<tr><td>1</td><td>ART-1</td><td>M</td><td>2</td><td>199.00</td><td>125.50</td><td>251.00</td></tr>", "<td>3</td><td>ART-3</td>",
                "<div>4.000</div>", "<div>451.00</div>", "<td>VAT(+)</td><td>29.00</td>", "<td>0.45</td>", "<td>480.45</td>",
                "<div>Rupees Four Hundred Eighty and Forty Five Paise Only</div>", "<div>tester</div>", "<div>For Test Store</div>"}
            Assert.Contains(Part, Html)
        Next
        Html = Print(901, 2)
        Assert.Contains("<td>TS2</td>", Html)
        Assert.Contains("<td>Remark 2</td>", Html)
    End Sub

    <Fact>
    Public Sub QueryStringServesWhenNoNumberIsPosted()
        AddPurchase(901, 3, 3)
        Using Client As New Net.WebClient
            ' A GET with no posted fields. "Purchase%20Copy" decodes to "Purchase Copy", which the
            ' page must read from the query string.
            Dim Html As String = Client.DownloadString(Page & "?PrintFormat=Ixtelin&TransactionDate=2017-04-11&TransactionNumber=3&StoreCode=901&TransactionSeries=TS&Type=Purchase%20Copy")
            Assert.Contains("<td>TS3</td>", Html)
            Assert.Contains("<div>GRN Copy</div>", Html)
        End Using
    End Sub

    <Fact>
    Public Sub StoreWithoutWarehouseAndGrnWithoutSupplierStillPrint()
        AddPurchase(902, 30, 3)
        Assert.Contains("<div>Test Warehouse</div>", Print(902, 30))
        AddPurchase(901, 31, 3)
        ' AddPurchase always sets supplier T1, so the supplier is cleared afterwards to print a
        ' GRN without one.
        Exec("UPDATE GRNHeader SET SupplierCode = NULL WHERE StoreCode = 901 AND GRNSeries = 'TS' AND GRNNumber = 31")
        Dim Html As String = Print(901, 31)
        Assert.Contains("<td>TS31</td>", Html)
        Assert.DoesNotContain("Acme", Html)
    End Sub

    <Theory>
    <InlineData("PrintFormat", "Nope", "Print format not found : Nope OErrChk : 3")>
    <InlineData("TransactionNumber", "99", " OErrChk : 7")>
    <InlineData("isTempGRN", "maybe", " OErrChk : 6")>
    Public Sub FailureHidesTheViewerAndNamesTheStep(ByVal Field As String, ByVal Value As String, ByVal Message As String)
        Dim Html As String = Print(901, 6, Field, Value)
        ' The message must come before the page's doctype. If the doctype is missing, IndexOf
        ' gives -1 and Substring throws, which also fails the test.
        Assert.Contains(Message, Html.Substring(0, Html.IndexOf("<!DOCTYPE")))
        Assert.DoesNotContain("class=""report""", Html)
    End Sub

    <Fact>
    Public Sub TempGrnPrintsFromThePendingTables()
        ' TransID 37 with the pending tables is what the test expects to print as a temporary GRN.
        AddPurchase(901, 4, 37, Temp:=True)
        Dim Html As String = Print(901, 4, "isTempGRN", "True")
        Assert.Contains("<div>TEMP. GRN</div>", Html)
        Assert.Contains("<td>ART-2</td>", Html)
    End Sub

    <Fact>
    Public Sub PurchaseReturnIsADebitNoteWithCreditsAndDebitsAsRoundOff()
        AddPurchase(901, 5, 4)
        Dim Html As String = Print(901, 5)
        For Each Part As String In {"<div>PURCHASE RETURN</div>", "<div>Debit Note</div>", "<div>CR/DR NOTE</div>", "<td>15.00</td>"}
            Assert.Contains(Part, Html)
        Next
    End Sub

    <Theory>
    <InlineData(901, 10, 19, "Purchase", 0, "SUPPLIER DC")>
    <InlineData(901, 11, 67, "Purchase", 0, "SUPPLIER DC RETURN")>
    <InlineData(901, 12, 3, "Purchase Copy", 0, "GRN Copy")>
    <InlineData(901, 13, 4, "Copy", 0, "PURCHASE RETURN COPY")>
    <InlineData(903, 14, 3, "Purchase", 0, "Goods Inward")>
    <InlineData(903, 15, 3, "Purchase Copy", 1, "Goods Inward - Cancelled")>
    <InlineData(903, 16, 4, "Purchase", 0, "DEBIT MEMO")>
    Public Sub TitleFollowsKindCopyCancelAndOptions(ByVal Store As Integer, ByVal Number As Integer, ByVal TransID As Integer, ByVal Type As String, ByVal Validity As Integer, ByVal Title As String)
        ' The expected titles depend on TransID (3, 4, 19 or 67), on the Type field and on
        ' Validity, where 1 adds " - Cancelled".
        AddPurchase(Store, Number, TransID, Validity:=Validity)
        Assert.Contains("<div>" & Title & "</div>", Print(Store, Number, "Type", Type))
    End Sub

    <Fact>
    Public Sub TaxBreakupHasOneRowPerTaxCode()
        AddPurchase(903, 20, 3)
        Dim Html As String = Print(903, 20)
        ' The two rows carry the sums traced in AddPurchase: 351.00 with 17.50 for tax 901, and
        ' 100.00 with 14.50 for tax 902.
        Assert.Contains("<tr><td>TVAT 5%</td><td>351.00</td><td>17.50</td></tr><tr><td>TVAT 14.5%</td><td>100.00</td><td>14.50</td></tr></table>", Html)
    End Sub

    <Fact>
    Public Sub PositiveCstAmountLabelsTheTaxLineCst()
        ' A CSTAmount above zero is expected to rename the tax line from VAT(+) to CST(+), keeping
        ' 29.00.
        AddPurchase(901, 22, 3, CSTAmount:=29)
        Assert.Contains("<td>CST(+)</td><td>29.00</td>", Print(901, 22))
    End Sub

    <Fact>
    Public Sub ClientDeclarationAndTermsLoadIntoTheReport()
        AddPurchase(901, 21, 3)
        ' The folder sits two levels up from the test binaries, under the client name with its
        ' spaces removed.
        Dim Folder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "src", "invoiceprint")
        Using Con As New Npgsql.NpgsqlConnection(ConnectionString)
            Con.Open()
            Folder = IO.Path.Combine(Folder, Fennoren.Shopaid.Setup.GetClientName(Con).Replace(" ", ""))
        End Using
        Try
            IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "Declaration"))
            IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "Terms"))
            ' The font table group is skipped when loaded, and the \b and \b0 words are dropped,
            ' so only the plain sentence is left.
            IO.File.WriteAllText(IO.Path.Combine(Folder, "Declaration", "Declaration.rtf"), "{\rtf1{\fonttbl{\f0 Arial;}}\f0 We declare the goods \b received\b0.}")
            IO.File.WriteAllText(IO.Path.Combine(Folder, "Terms", "Terms.rtf"), "{\rtf1 Payment in 30 days.}")
            Dim Html As String = Print(901, 21)
            Assert.Contains("<div>We declare the goods received.</div>", Html)
            Assert.Contains("<div>Payment in 30 days.</div>", Html)
        Finally
            ' GetDirectoryName gives the parent of the client folder, so the whole invoiceprint
            ' folder is deleted, with everything in it.
            IO.Directory.Delete(IO.Path.GetDirectoryName(Folder), True)
        End Try
    End Sub

    <Fact>
    Public Sub DetailXmlNumbersTheLinesOrSaysNoRecordFound()
        AddPurchase(901, 23, 3)
        AddPurchase(901, 24, 37, Temp:=True)
        Using Con As New Npgsql.NpgsqlConnection(ConnectionString)
            Con.Open()
            For Each Key As Object() In {New Object() {23, False}, New Object() {24, True}}
                ' Key(0) is the GRN number and Key(1) the temp flag. Posted 23 and pending 24 have
                ' the same lines, so both must give the same XML.
                Dim Xml As String = Ixtelin.GetInvoiceCopyDetail4Print4Ixtelin(Con, New Hashtable From {{"gDate", GRNDate}, {"SCode", 901}, {"gSeries", "TS"}, {"gNumber", Key(0)}, {"Mode", "1"}}, Key(1))
                Assert.Contains("<InvoiceDetail SNo=""1"" Quantity=""2"" MRP=""199.00"" AlternateProductCodes=""ART-1"" PurchasePrice=""125.50"" SizeName=""M"" />", Xml)
                Assert.Contains("SNo=""3""", Xml)
            Next
            ' Number 99 has no lines, so the marker text comes back instead of XML.
            Assert.Equal("No Record Found", Ixtelin.GetInvoiceCopyDetail4Print4Ixtelin(Con, New Hashtable From {{"gDate", GRNDate}, {"SCode", 901}, {"gSeries", "TS"}, {"gNumber", 99}, {"Mode", "1"}}, False))
        End Using
    End Sub
End Class
