Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Reports, each opened from the menu and run on documents that the test puts in: the sales and
''' inventory report menus, the point-of-sale sales reports with their printable daily versions, the
''' inventory reports, and the ERP reports whose Crystal print (the stand-in) lists the rows of its
''' stored procedure in a PDF.
''' </summary>
Public Class ReportsTests

#Region "Helpers"
    ''' <summary>
    ''' One generator feeds both Suffix and RandomDay. System.Random is not thread-safe, so each use
    ''' locks on it to keep concurrent callers from corrupting its state.
    ''' </summary>
    Private Shared ReadOnly Rng As New Random()

    ''' <summary>
    ''' Next's upper bound is exclusive, so the result is always six digits, from 100000 to 999998.
    ''' A code such as "RA" &amp; Suffix() is therefore always eight characters long, for example
    ''' "RA123456".
    ''' </summary>
    Private Shared Function Suffix() As String
        SyncLock Rng
            Return Rng.Next(100000, 999999).ToString()
        End SyncLock
    End Function

    ''' <summary>A day of its own for a test's documents, so that other documents stay out of its date range.</summary>
    Private Shared Function RandomDay() As Date
        SyncLock Rng
            ' Adds 0 to 3649 days to 1 January 2001, so the day falls between 2001-01-01 and
            ' 2010-12-29 at midnight. Tests add hours to it to place documents inside that day,
            ' and every such day lies well before today.
            Return New Date(2001, 1, 1).AddDays(Rng.Next(0, 3650))
        End SyncLock
    End Function

    ''' <summary>
    ''' Builds a form-field map from alternating name and value arguments. F("a", "1", "b", "2")
    ''' gives {a: 1, b: 2}. A trailing name without a value is dropped because the loop stops at
    ''' Length - 2, and a repeated name keeps its last value.
    ''' </summary>
    Private Shared Function F(ParamArray kv As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To kv.Length - 2 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function

    Private Shared Function Mdy(d As Date) As String
        ' The invariant culture keeps the separator a literal "/" on any machine, so a day in
        ' March 2005 prints as "03/07/2005". This is the form the point-of-sale pages take and
        ' show.
        Return d.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Ymd(d As Date) As String
        ' The year-first form, such as "2005/03/07", is the one the ERP report pages' date fields
        ' are filled with here.
        Return d.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Every call returns a fresh browser with its own session, logged in as the given user. Two
    ''' calls therefore act as two independent users or windows.
    ''' </summary>
    Private Shared Function LoggedIn(Optional user As String = "manager", Optional password As String = "manager") As Browser
        Dim b As New Browser
        b.Login(user, password)
        Return b
    End Function

    ''' <summary>Opens the page of a menu row by the row's own URL, as the master's menu does.</summary>
    Private Shared Sub OpenMenu(b As Browser, menuID As Integer)
        ' Menu URLs are stored with the "/QPortal/" prefix. Cutting exactly that many characters
        ' leaves the path relative to the site that b.Get is given, so a stored URL shorter than
        ' the prefix would throw here.
        Dim url = CStr(Db.Scalar("select url from menu where menuID = @p0", menuID))
        b.Get(url.Substring("/QPortal/".Length))
        ' The 200 check alone would let an error page through, so the absence of "Server Error" in
        ' the page text is asserted as well.
        Assert.Equal(HttpStatusCode.OK, b.Status)
        Assert.DoesNotContain("Server Error", b.Html)
    End Sub

    ''' <summary>The rows of a table (grid or asp:Table) by control ID, each row its cells' texts.</summary>
    Private Shared Function Rows(b As Browser, id As String) As List(Of String())
        Dim result As New List(Of String())
        ' Controls inside a naming container render with a prefixed id such as "..._gvList", so
        ' the suffix match is tried first. The match is non-greedy and ends at the first closing
        ' table tag after the id.
        Dim m = Regex.Match(b.Html, "<table[^>]*id=""[^""]*_" & id & """.*?</table>", RegexOptions.Singleline)
        ' Falls back to a table whose id is exactly the given one, as an asp:Table outside a
        ' container renders.
        If Not m.Success Then m = Regex.Match(b.Html, "<table[^>]*id=""" & id & """.*?</table>", RegexOptions.Singleline)
        ' When neither table is found, the result is an empty list. RowWith then returns Nothing,
        ' and indexing Rows(...)(0) throws.
        If Not m.Success Then Return result
        ' Header rows are included, so for a grid, index 0 holds the column titles and data rows
        ' start at 1. The Select$ postbacks below subtract 1 for this reason.
        For Each r As Match In Regex.Matches(m.Value, "<tr.*?</tr>", RegexOptions.Singleline)
            Dim cells As New List(Of String)
            For Each c As Match In Regex.Matches(r.Value, "<t[dh][^>]*>(.*?)</t[dh]>", RegexOptions.Singleline)
                ' Each cell's inner markup is stripped and its entities decoded. The decoded
                ' no-break space (U+00A0) becomes a plain space before trimming, so a grid's empty
                ' "&nbsp;" cell compares equal to "".
                cells.Add(WebUtility.HtmlDecode(Regex.Replace(c.Groups(1).Value, "<[^>]*>", "")).Replace(ChrW(160), " "c).Trim())
            Next
            result.Add(cells.ToArray())
        Next
        Return result
    End Function

    ''' <summary>The row of a table whose cells hold <paramref name="text"/>, or Nothing.</summary>
    Private Shared Function RowWith(b As Browser, id As String, text As String) As String()
        ' Returns the first row, header included, in which some cell equals the text exactly. A
        ' cell holding "INV-1-2" does not match "INV-1", but a header cell with the same text
        ' would.
        For Each r In Rows(b, id)
            If Array.Exists(r, Function(c) c = text) Then Return r
        Next
        Return Nothing
    End Function

    Private Shared Function Alerts(b As Browser) As String
        Dim sb As New StringBuilder
        ' Captures both quoted arguments of each AlertMessage call and allows backslash-escaped
        ' quotes inside them. The result reads "title | message ; " per call, with escapes left as
        ' they are, so tests can only check it with Contains.
        For Each m As Match In Regex.Matches(b.Html, "AlertMessage\('((?:[^'\\]|\\.)*)',\s*'((?:[^'\\]|\\.)*)'\)")
            sb.Append(m.Groups(1).Value).Append(" | ").Append(m.Groups(2).Value).Append(" ; ")
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Opens a Crystal report page in the browser's session, as the window the list page opens does,
    ''' and returns the text of the PDF it hands on: the report's title and a "column: value" line for
    ''' each column of each row. Browser reads answers as text, so the PDF is fetched here as bytes.
    ''' </summary>
    Private Shared Function PdfText(b As Browser, path As String) As String
        ' The request reuses the browser's cookies so that it carries the logged-in session and
        ' the criteria stored in it. Without them, the report page would see an anonymous caller.
        Dim cookies = b.Cookies
        Dim request = CType(WebRequest.Create(Browser.BaseUrl & path), HttpWebRequest)
        request.CookieContainer = cookies
        ' Timeout is in milliseconds, so rendering the PDF may take up to five minutes before
        ' GetResponse throws.
        request.Timeout = 300000
        Dim data As Byte()
        Using response = CType(request.GetResponse(), HttpWebResponse), s = response.GetResponseStream(), ms As New MemoryStream
            ' HttpWebRequest follows redirects by default. The final URI shows that the report
            ' page handed on to DisplayPrintForm.aspx rather than answering itself.
            Assert.EndsWith("DisplayPrintForm.aspx", response.ResponseUri.AbsolutePath)
            s.CopyTo(ms)
            data = ms.ToArray()
        End Using
        ' Code page 28591 (ISO-8859-1) maps each byte to exactly one character. String indexes
        ' found in raw are therefore byte offsets in data, which the MemoryStream slice below
        ' depends on.
        Dim raw = Encoding.GetEncoding(28591).GetString(data)
        Assert.StartsWith("%PDF", raw)
        Dim text As New StringBuilder
        ' Finds every Flate-compressed object stream. The match ends just past the "stream"
        ' keyword and its line break, so m.Index + m.Length is the first byte of the compressed
        ' data.
        For Each m As Match In Regex.Matches(raw, "/FlateDecode[^>]*>>\s*stream\r?\n")
            Dim start = m.Index + m.Length
            ' The slice runs up to "endstream". The zlib checksum and any line break before that
            ' keyword lie after the final deflate block, so the decoder does not need them.
            Dim stop_ = raw.IndexOf("endstream", start, StringComparison.Ordinal)
            ' a zlib stream: two header bytes, then deflate
            Using z As New DeflateStream(New MemoryStream(data, start + 2, stop_ - start - 2), CompressionMode.Decompress), r As New StreamReader(z, Encoding.GetEncoding(28591))
                Dim content As String
                Try
                    ' A stream that is not valid deflate data makes ReadToEnd throw
                    ' InvalidDataException, and that stream is skipped instead of failing the
                    ' test.
                    content = r.ReadToEnd()
                Catch ex As InvalidDataException
                    Continue For
                End Try
                ' Picks out each literal string shown with the Tj operator, allowing escaped
                ' parentheses inside it. Each shown string becomes its own line, which is why
                ' tests check "column: value" per line and join adjacent lines with a newline.
                For Each t As Match In Regex.Matches(content, "\(((?:[^()\\]|\\.)*)\) Tj")
                    ' Drops the backslash before each escaped character, so "\(" becomes "(" and
                    ' "\\" becomes "\".
                    text.AppendLine(Regex.Replace(t.Groups(1).Value, "\\(.)", "$1"))
                Next
            End Using
        Next
        Return text.ToString()
    End Function

    Private Shared Sub AddBranch(code As String, name As String)
        ' The new branch carries only code, name and Type 'Branch'. Tests give each one a unique
        ' suffixed code so that no earlier data shares it.
        Db.Execute("insert into branch (brCode, brnme, Type) values (@p0, @p1, 'Branch')", code, name)
    End Sub

    Private Shared Sub AddItem(code As String, name As String, Optional group As String = "100")
        ' The item is marked active, an inventory, purchase and sales item, counted in 'PC' and
        ' managed by 'S'. Its name goes into both name columns, and its group defaults to "100"
        ' unless the ERP data passes its own group.
        Db.Execute("insert into item (itmcode, itmnme, itemnm, isActive, invntItem, invntlItem, purchaseItem, salesItem, inventoryUoM, itmsgrpcod, manageItemBy, dtadded) " &
                   "values (@p0, @p1, @p1, 1, 1, 1, 1, 1, 'PC', @p2, 'S', now())", code, name, group)
    End Sub
#End Region

#Region "Report menus"
    ''' <summary>Each link of the two report menus opens its report page.</summary>
    <Fact>
    Public Sub ReportMenusOpenEachReport()
        ' Runs as the default manager, so both menus show every link.
        Dim b = LoggedIn()
        ' Maps each sales menu link's id to the title the opened report must show in lblModule.
        Dim salesLinks = New Dictionary(Of String, String) From {
            {"SalesReportLink", "Daily Sales Report"}, {"SalesReportperItemLink", "Sales Report per Item Report"},
            {"SalesReportperItemwithSerialLink", "Sales Report per Item With Serial Report"}, {"SalesReportperBranchLink", "Sales Report per Branch"},
            {"SalesReportperBranchWithAmountLink", "Sales Report per Branch (with Amount)"}, {"ExchangeReportLink", "Daily Exchange Report"},
            {"ReturnReportLink", "Daily Return Report"}, {"DiscountReportLink", "Discount Report"},
            {"CheckTransactionReportLink", "Check Transaction Report"}, {"GiftCertificateReportLink", "Gift Certificate Report"}}
        ' The menu is reopened on every pass because clicking a link leaves the menu page.
        For Each kv In salesLinks
            OpenMenu(b, 102)
            b.Click(kv.Key)
            Assert.Contains("/Operation/Reports/", b.Url)
            Assert.Equal(kv.Value, b.Text("lblModule"))
        Next
        ' The inventory reports are checked by a control id their page must render rather than by
        ' a title. Several of them share the same table id.
        Dim inventoryLinks = New Dictionary(Of String, String) From {
            {"InventoryBalanceReportLink", "tblInventoryBalanceReport"}, {"InventoryBalanceReportperSerialLink", "tblInventoryBalanceReport"},
            {"InventoryBalanceReportperBranchLink", "tblSalesReport"}, {"InventoryBalanceReportperBranchWithAmountLink", "tblSalesReport"},
            {"InventoryCountedItemsLink", "txtTransNo"}, {"InventoryDetailsLink", "txtTransNo"}, {"SearchItemLink", "txtItem"},
            {"SearchItemBySerialLink", "txtItem"}, {"AuditTrailPerSerialLink", "txtItem"}, {"DailyPullOutReportLink", "tblReport"},
            {"DailyExpectedTransferLink", "tblReport"}, {"DeliveyReceiptReportLink", "gvList"}}
        For Each kv In inventoryLinks
            OpenMenu(b, 103)
            b.Click(kv.Key)
            Assert.Contains("/Operation/Reports/", b.Url)
            Assert.Equal(HttpStatusCode.OK, b.Status)
            ' The leading "_" and the trailing quote match the end of a container-prefixed id
            ' attribute, so "tblReport" cannot match inside a longer id.
            Assert.Contains("_" & kv.Value & """", b.Html)
        Next
    End Sub

    ''' <summary>The audit trail link is for head office sessions only.</summary>
    <Fact>
    Public Sub AuditTrailLinkShowsOnlyForHeadOffice()
        ' The manager's session belongs to head office, so the link must be present for it. This
        ' makes its absence for the branch user meaningful.
        Dim b = LoggedIn()
        OpenMenu(b, 103)
        Assert.Contains("AuditTrailPerSerialLink", b.Html)
        ' One suffix names both the branch and the user, so they stay paired and unique across
        ' runs.
        Dim s = Suffix(), branch = "RB" & s, user = "ru" & s
        AddBranch(branch, "Branch " & s)
        ' The user is active, not admin, in department 'ADMIN' with role 1, and belongs to the new
        ' branch. The password is stored through the database's aes_encrypt, the same way
        ' LoggedIn(user, "pw1") is checked against.
        Db.Execute("insert into users (usercd, usernm, brcode, departmentCode, roleID, inactive, admin, pswrd, defaultWarehouse) " &
                   "values (@p0, @p0, @p1, 'ADMIN', 1, 0, 0, aes_encrypt('pw1', 'YOUR_ENCRYPTION_KEY'), 'WHSEMAIN')", user, branch)
        Dim bb = LoggedIn(user, "pw1")
        OpenMenu(bb, 103)
        ' Confirms that the menu did render for the branch user before asserting that the audit
        ' link is missing from it.
        Assert.Contains("InventoryBalanceReportLink", bb.Html)
        Assert.DoesNotContain("AuditTrailPerSerialLink", bb.Html)
    End Sub
#End Region

#Region "POS sales reports"
    ''' <summary>Point-of-sale documents of two new branches on a day of their own.</summary>
    Private Class PosData
        ''' <summary>
        ''' S is the shared suffix, B1/B2 are the two branch codes and N1/N2 their names. The
        ''' remaining fields are the item codes and the numbers of the three invoices, the exchange
        ''' and the refund, all found again by text in the reports.
        ''' </summary>
        Public S, B1, B2, N1, N2, ItemA, ItemB, Inv1, Inv2, Inv3, Exch, Refund As String
        Public Day As Date
    End Class

    Private Shared Function NewPosData() As PosData
        Dim p As New PosData
        p.S = Suffix() : p.Day = RandomDay()
        p.B1 = "RA" & p.S : p.B2 = "RB" & p.S : p.N1 = "Branch A " & p.S : p.N2 = "Branch B " & p.S
        AddBranch(p.B1, p.N1) : AddBranch(p.B2, p.N2)
        p.ItemA = "RP" & p.S & "A" : p.ItemB = "RP" & p.S & "B"
        AddItem(p.ItemA, "Phone A " & p.S) : AddItem(p.ItemB, "Phone B " & p.S)
        ' Pay types are inserted only when their code is missing, so they are shared between tests
        ' and any existing row keeps its own name. Tests therefore read a pay type's name from the
        ' table instead of assuming it.
        For Each pt In {"CASH|Cash|Cash", "CHK-D|Dated Cheque|Cheque", "GC|Gift Certificate|Other"}
            Dim v = pt.Split("|"c)
            Db.Execute("insert into paytype (paycd, paynm, Type, hold) select @p0, @p1, @p2, 0 from dual where not exists (select 1 from paytype where paycd = @p0)", v(0), v(1), v(2))
        Next
        ' The salesperson belongs to B1 but is put on all three invoices, so the seller column
        ' reads "Seller <S>" even for B2's invoice.
        Db.Execute("insert into salesemp (sempcd, sempnm, brcode, inactive) values (@p0, @p1, @p2, 0)", "SP" & p.S, "Seller " & p.S, p.B1)
        p.Inv1 = "INV-" & p.S & "-1" : p.Inv2 = "INV-" & p.S & "-2" : p.Inv3 = "INV-" & p.S & "-3"
        ' invoice, branch, item, serial, price, discount, tender, amount
        For Each inv In {New Object() {p.Inv1, p.B1, p.ItemA, "SA1" & p.S, 100, 10, "CASH", 90},
                         New Object() {p.Inv2, p.B1, p.ItemB, "SB1" & p.S, 200, 0, "CHK-D", 200},
                         New Object() {p.Inv3, p.B2, p.ItemA, "SA2" & p.S, 150, 0, "GC", 150}}
            ' Each invoice is posted at 10:00 of the test's day. discountApprovedBy is
            ' "supervisor" only when there is a discount, so only Inv1 gets it, and that is what
            ' the discount report's last column shows.
            Db.Execute("insert into invh (transNo, brcode, transDate, invno, orno, saleper, paytype, status, discountApprovedBy, custname) " &
                       "values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 'Posted', @p7, 'Walk-in')",
                       inv(0), inv(1), p.Day.AddHours(10), "SI" & inv(0), "OR" & inv(0), "SP" & p.S, inv(6), If(CInt(inv(5)) > 0, "supervisor", ""))
            ' One line per invoice with quantity 1, its item's name looked up by code, and the
            ' line total equal to the paid amount. Inv1 is 100 - 10 = 90, Inv2 is 200 and Inv3 is
            ' 150.
            Db.Execute("insert into invl (transNo, brcode, itemcd, itemnm, serno, qty, price, discount, linettl, vatamt, usercd) " &
                       "values (@p0, @p1, @p2, (select itmnme from item where itmcode = @p2), @p3, 1, @p4, @p5, @p6, 0, 'manager')",
                       inv(0), inv(1), inv(2), inv(3), inv(4), inv(5), inv(7))
            ' Paid equals due, so no invoice has a balance.
            Db.Execute("insert into inpay2 (transNo, amntpaid, amntdue) values (@p0, @p1, @p1)", inv(0), inv(7))
            ' A cash tender gets an empty bank and a non-cash tender gets "BANK<S>". Every tender
            ' gets a cheque date 30 days after the sale and transCode "CK" & invoice. The cheque
            ' and gift certificate reports pick their rows by that bank and number.
            Db.Execute("insert into inpay1 (transno, brcode, paytype, payamnt, isbank, dtCheck, transCode, checkBranch, usercd) " &
                       "values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, 'manager')",
                       inv(0), inv(1), inv(6), inv(7), If(CStr(inv(6)) = "CASH", "", "BANK" & p.S), p.Day.AddDays(30), "CK" & inv(0), "Main")
        Next
        p.Exch = "EX-" & p.S
        ' The exchange is posted at B1 at 11:00 for sold serial SA1, with SA9 given in its place
        ' on the line below.
        Db.Execute("insert into exch (transno, brcode, transDate, status, hserno, hitemnm, reason) values (@p0, @p1, @p2, 'Posted', @p3, @p4, 'Defective')",
                   p.Exch, p.B1, p.Day.AddHours(11), "SA1" & p.S, "Phone A " & p.S)
        Db.Execute("insert into exchl (transno, brcode, serno, itemnm) values (@p0, @p1, @p2, @p3)", p.Exch, p.B1, "SA9" & p.S, "Phone A " & p.S)
        p.Refund = "RF-" & p.S
        ' The refund is posted at B2 at 12:00 for SA2, with 150 in each amount column, so the
        ' report's three amounts read "150.00" whatever their order.
        Db.Execute("insert into refndh (transno, brcode, transDate, status, rpayType, cancelAmount, cashOut, totalAmountRefund, reason) " &
                   "values (@p0, @p1, @p2, 'Posted', 'CASH', 150, '150', 150, 'Changed mind')", p.Refund, p.B2, p.Day.AddHours(12))
        Db.Execute("insert into refndl (transNo, serNo, itemnm) values (@p0, @p1, @p2)", p.Refund, "SA2" & p.S, "Phone A " & p.S)
        Return p
    End Function

    ''' <summary>
    ''' Opens the sales menu, follows the link, then refreshes with the branch and with both dates
    ''' set to the test's own day. This keeps other tests' documents out of the list.
    ''' </summary>
    Private Shared Sub RunPosReport(b As Browser, link As String, p As PosData, branch As String)
        OpenMenu(b, 102)
        b.Click(link)
        b.Click("btnRefresh", F("cboBranch", branch, "txtStartDate", Mdy(p.Day), "txtEndDate", Mdy(p.Day)))
    End Sub

    ''' <summary>
    ''' The daily sales report lists the posted sales of the day with their payments and cash / other
    ''' totals, for all branches or one; its printable version and its Excel export show the same.
    ''' </summary>
    <Fact>
    Public Sub SalesReportListsSalesPaymentsAndTotalsPrintsAndExports()
        ' From NewPosData, cash is Inv1's 90, other tenders are 200 + 150 = 350, and all sales are
        ' 440. For B1 alone the total is 90 + 200 = 290.
        Dim p = NewPosData()
        Dim b = LoggedIn()
        ' The code "999" selects every branch; the printable version below labels b=999 as "All
        ' Branches".
        RunPosReport(b, "SalesReportLink", p, "999")
        Dim r = RowWith(b, "gvList", p.Inv1)
        ' The row opens with the grid's "Print" cell. It then holds the invoice, date, sales
        ' invoice and OR numbers, seller, paid amount, serial, item name, price, discount and
        ' tender.
        Assert.Equal({"Print", p.Inv1, Mdy(p.Day), "SI" & p.Inv1, "OR" & p.Inv1, "Seller " & p.S, "90.00", "SA1" & p.S, "Phone A " & p.S, "100.00", "10.00", "CASH"}, r)
        Assert.NotNull(RowWith(b, "gvList", p.Inv2))
        Assert.NotNull(RowWith(b, "gvList", p.Inv3))
        Assert.Equal("90.00", b.Text("lblTotalCash"))
        Assert.Equal("350.00", b.Text("lblTotalOther"))
        Assert.Equal("440.00", b.Text("lblTotalSales"))
        ' The payment summary row is found by the cheque pay type's stored name, and its second
        ' cell holds Inv2's 200.
        Assert.Equal("200.00", RowWith(b, "gripPay", CStr(Db.Scalar("select paynm from paytype where paycd = 'CHK-D'")))(1))

        ' one branch
        b.Click("btnRefresh", F("cboBranch", p.B1))
        Assert.NotNull(RowWith(b, "gvList", p.Inv2))
        Assert.Null(RowWith(b, "gvList", p.Inv3))
        Assert.Equal("290.00", b.Text("lblTotalSales"))

        ' the export holds the grid's rows
        b.Click("btnExport")
        Assert.Contains(p.Inv1, b.Html)
        Assert.Contains(p.Inv2, b.Html)
        Assert.DoesNotContain(p.Inv3, b.Html)

        ' the printable version, as the print preview opens it
        b.Get("Operation/Reports/DailySalesReportForm.aspx?b=999&bn=All%20Branches&s=" & Mdy(p.Day) & "&e=" & Mdy(p.Day))
        Assert.Equal("All Branches", b.Text("lblBranch"))
        Assert.NotNull(RowWith(b, "gvList", p.Inv3))
        Assert.Equal("440.00", b.Text("lblTotalSales"))
        Assert.Equal("90.00", b.Text("lblTotalCash"))
    End Sub

    ''' <summary>The exchange, return and discount reports list the day's posted documents, on screen and printed.</summary>
    <Fact>
    Public Sub ExchangeReturnAndDiscountReportsListTheDocuments()
        Dim p = NewPosData()
        Dim b = LoggedIn()
        RunPosReport(b, "ExchangeReportLink", p, "999")
        ' The replacement column joins the new serial and its item name with "-", as in
        ' "SA9<S>-Phone A <S>".
        Assert.Equal({"Print", p.Exch, Mdy(p.Day), p.N1, "SA1" & p.S, "Phone A " & p.S, "SA9" & p.S & "-Phone A " & p.S, "Defective"}, RowWith(b, "gvList", p.Exch))
        ' The printable form filters by the b code, not by the label. The exchange is at B1, so it
        ' is missing for B2 and present for B1.
        b.Get("Operation/Reports/DailyExchangeReportForm.aspx?b=" & p.B2 & "&bn=B&s=" & Mdy(p.Day) & "&e=" & Mdy(p.Day))
        Assert.Null(RowWith(b, "gvList", p.Exch))
        b.Get("Operation/Reports/DailyExchangeReportForm.aspx?b=" & p.B1 & "&bn=A&s=" & Mdy(p.Day) & "&e=" & Mdy(p.Day))
        Assert.NotNull(RowWith(b, "gvList", p.Exch))

        ' The refund was posted at B2, so that branch alone lists it.
        RunPosReport(b, "ReturnReportLink", p, p.B2)
        Assert.Equal({"Print", p.Refund, Mdy(p.Day), p.N2, "SA2" & p.S & "-Phone A " & p.S, "CASH", "150.00", "150.00", "150.00", "Changed mind"}, RowWith(b, "gvList", p.Refund))
        b.Get("Operation/Reports/DailyReturnReportForm.aspx?b=999&bn=All&s=" & Mdy(p.Day) & "&e=" & Mdy(p.Day))
        Assert.NotNull(RowWith(b, "gvList", p.Refund))

        ' only the discounted line
        RunPosReport(b, "DiscountReportLink", p, "999")
        Assert.Equal({"Print", p.Inv1, Mdy(p.Day), p.N1, "SA1" & p.S, "Phone A " & p.S, "100.00", "10.00", "manager", "Seller " & p.S, "supervisor"}, RowWith(b, "gvList", p.Inv1))
        Assert.Null(RowWith(b, "gvList", p.Inv2))
        b.Get("Operation/Reports/DailyDiscountReportForm.aspx?b=999&bn=All&s=" & Mdy(p.Day) & "&e=" & Mdy(p.Day))
        Assert.NotNull(RowWith(b, "gvList", p.Inv1))
        Assert.Null(RowWith(b, "gvList", p.Inv3))
    End Sub

    ''' <summary>The cheque and gift certificate reports list the day's tenders of their kind only.</summary>
    <Fact>
    Public Sub ChequeAndGiftCertificateReportsListTheirTenders()
        Dim p = NewPosData()
        Dim b = LoggedIn()
        ' The cheque and gift certificate tenders both carry bank "BANK<S>". Finding exactly one
        ' row here shows that the cheque report keeps only Inv2's cheque.
        RunPosReport(b, "CheckTransactionReportLink", p, "999")
        Dim chkRows = Rows(b, "gvList")
        Dim found = chkRows.FindAll(Function(r) r.Length > 2 AndAlso r(2) = "BANK" & p.S)
        Assert.Single(found)
        Assert.Equal({"Print", p.Inv2, "BANK" & p.S, Mdy(p.Day.AddDays(30)), "CK" & p.Inv2, "Main", "200.00"}, found(0))
        ' Print opens the row's own transaction
        b.PostBack("gvList", "Select$" & (chkRows.IndexOf(found(0)) - 1))
        Assert.EndsWith("id=" & p.Inv2, b.Url)
        b.Get("Operation/Reports/DailyCheckTransactionReportForm.aspx?b=999&bn=All&s=" & Mdy(p.Day) & "&e=" & Mdy(p.Day))
        Assert.NotNull(RowWith(b, "gvList", "CK" & p.Inv2))

        ' The same bank filter now has to find only Inv3's gift certificate. Its columns put the
        ' cheque number before the date, unlike the cheque report.
        RunPosReport(b, "GiftCertificateReportLink", p, "999")
        Dim gcRows = Rows(b, "gvList")
        found = gcRows.FindAll(Function(r) r.Length > 2 AndAlso r(2) = "BANK" & p.S)
        Assert.Single(found)
        Assert.Equal({"Print", p.Inv3, "BANK" & p.S, "CK" & p.Inv3, Mdy(p.Day.AddDays(30)), "150.00"}, found(0))
        ' Print opens the row's own transaction
        b.PostBack("gvList", "Select$" & (gcRows.IndexOf(found(0)) - 1))
        Assert.EndsWith("id=" & p.Inv3, b.Url)
        ' Inv3 belongs to B2, so the printable report for B1 must not list its certificate.
        b.Get("Operation/Reports/DailyCertificateReportForm.aspx?b=" & p.B1 & "&bn=A&s=" & Mdy(p.Day) & "&e=" & Mdy(p.Day))
        Assert.Null(RowWith(b, "gvList", "CK" & p.Inv3))
    End Sub

    ''' <summary>The cheques for deposit report lists a branch's point-of-sale cheques due by the date
    ''' and not deposited; a date that is not one stands for today.</summary>
    <Fact>
    Public Sub ChequeForDepositReportListsTheDueUndepositedCheques()
        Dim p = NewPosData()
        ' A second cheque "CKD<S>" for Inv2 at B1, due on the test's day, is added together with a
        ' deposit line for the same cheque number. That cheque counts as deposited and must never
        ' be listed.
        Db.Execute("insert into inpay1 (transno, brcode, paytype, payamnt, isbank, dtCheck, transCode, checkBranch, usercd) " &
                   "values (@p0, @p1, 'CHK-D', 50, @p2, @p3, @p4, 'Main', 'manager')", p.Inv2, p.B1, "BANK" & p.S, p.Day, "CKD" & p.S)
        Db.Execute("insert into depositl (transNo, duedate, bank, chequeNo, amount, brcode) values (@p0, @p1, @p2, @p3, 50, @p4)",
                   "DEP-" & p.S, p.Day, "BANK" & p.S, "CKD" & p.S, p.B1)
        Dim b = LoggedIn()
        OpenMenu(b, 102)
        b.Click("ChequeForDepositReportLink")
        Assert.Equal("Cheque for Deposit Report", b.Text("lblModule"))
        ' CK<Inv2> is due at Day + 30, so a due date of Day + 29 leaves it out.
        b.Click("btnRefresh", F("cboBranch", p.B1, "txtDueDate", Mdy(p.Day.AddDays(29))))
        Assert.Null(RowWith(b, "gvList", "CK" & p.Inv2))
        ' An unreadable due date is replaced by today. Since the test's day is before 2011, Day +
        ' 30 is already past, so CK<Inv2> is listed while the deposited CKD<S> is not.
        b.Click("btnRefresh", F("txtDueDate", "someday"))
        Assert.Equal(Mdy(Date.Now), b.Text("txtDueDate"))
        Assert.Equal({"BANK" & p.S, Mdy(p.Day.AddDays(30)), "CK" & p.Inv2, "Main", "200.00"}, RowWith(b, "gvList", "CK" & p.Inv2))
        Assert.Null(RowWith(b, "gvList", "CKD" & p.S))
        b.Click("btnExport")
        Assert.Contains("CK" & p.Inv2, b.Html)
    End Sub

    ''' <summary>The cross-tabs count the items sold per branch (with their amounts); the per-item
    ''' reports give each item's total, its subtotal per branch and the sales with their serials.</summary>
    <Fact>
    Public Sub SalesCrossTabsAndPerItemReportsCountTheItemsSold()
        Dim p = NewPosData()
        Dim b = LoggedIn()
        ' The item range ItemA to ItemB and branch "999" cover both branches, and the dates keep
        ' out every other test's sales.
        Dim criteria = F("txtFromItem", p.ItemA, "txtToItem", p.ItemB, "cboBranch", "999", "txtStartDate", Mdy(p.Day), "txtEndDate", Mdy(p.Day))
        OpenMenu(b, 102)
        b.Click("SalesReportperBranchLink")
        b.Click("btnRefresh", criteria)
        ' Branch columns are found by their header names, so the tests do not depend on the order
        ' the branch columns come in.
        Dim head = Rows(b, "GridViewItems")(0)
        Dim c1 = Array.IndexOf(head, p.N1), c2 = Array.IndexOf(head, p.N2), total = Array.IndexOf(head, "TOTAL")
        Dim a = RowWith(b, "GridViewItems", p.ItemA), bb = RowWith(b, "GridViewItems", p.ItemB)
        ' ItemA sold once at B1 (Inv1) and once at B2 (Inv3), 2 in all. ItemB sold once at B1
        ' (Inv2) and never at B2.
        Assert.Equal({"1", "1", "2"}, {a(c1), a(c2), a(total)})
        Assert.Equal({"1", "0", "1"}, {bb(c1), bb(c2), bb(total)})
        ' FindLast takes the final row whose first cell is "TOTAL", the column totals: 2 at B1, 1
        ' at B2, 3 overall.
        Dim totals = Rows(b, "GridViewItems").FindLast(Function(r) r(0) = "TOTAL")
        Assert.Equal({"2", "1", "3"}, {totals(c1), totals(c2), totals(total)})

        OpenMenu(b, 102)
        b.Click("SalesReportperBranchWithAmountLink")
        b.Click("btnRefresh", criteria)
        head = Rows(b, "GridViewItems")(0)
        a = RowWith(b, "GridViewItems", p.ItemA)
        ' Cells read "quantity = amount" using line totals. ItemA at B1 is 1 = 90.00, and overall
        ' 90 + 150 gives 2 = 240.00.
        Assert.Equal("1 = 90.00", a(Array.IndexOf(head, p.N1)))
        Assert.Equal("2 = 240.00", a(Array.IndexOf(head, "TOTAL")))

        OpenMenu(b, 102)
        b.Click("SalesReportperItemLink")
        b.Click("btnRefresh", F("txtItem", "Phone A " & p.S, "cboBranch", "999", "txtStartDate", Mdy(p.Day), "txtEndDate", Mdy(p.Day)))
        ' Cells are joined with ";" and rows with "|", so one Contains can check several adjacent
        ' cells of one row.
        Dim text = String.Join("|", Rows(b, "tblSalesReport").ConvertAll(Function(r) String.Join(";", r)))
        ' The heading shows the item, the date range with dashes and the item's total. The
        ' per-branch subtotal and Inv3's detail line follow it.
        Assert.Contains("Phone A " & p.S & ";" & p.Day.ToString("MM-dd-yyyy") & " to " & p.Day.ToString("MM-dd-yyyy") & ";Total: 2", text)
        Assert.Contains(p.N1 & ";Sub Total: 1", text)
        Assert.Contains(p.Inv3 & ";SA2" & p.S & ";SI" & p.Inv3 & ";OR" & p.Inv3 & ";1", text)
        Assert.DoesNotContain("Phone B " & p.S, text)

        OpenMenu(b, 102)
        b.Click("SalesReportperItemwithSerialLink")
        ' Limited to B2, only SA2 from Inv3 is sold there, so the total is 1 and SA1 of B1 is
        ' missing.
        b.Click("btnRefresh", F("txtItem", "Phone A " & p.S, "cboBranch", p.B2, "txtStartDate", Mdy(p.Day), "txtEndDate", Mdy(p.Day)))
        text = String.Join("|", Rows(b, "tblSalesReport").ConvertAll(Function(r) String.Join(";", r)))
        Assert.Contains("Total: 1", text)
        Assert.Contains("SA2" & p.S, text)
        Assert.DoesNotContain("SA1" & p.S, text)
    End Sub

    ''' <summary>A branch user sees only the own branch, with today's dates locked, even when the
    ''' printable version is asked for all branches.</summary>
    <Fact>
    Public Sub BranchUserSeesOnlyTheOwnBranch()
        Dim p = NewPosData()
        Dim user = "rp" & p.S
        ' A non-admin user of branch B1. The insert matches the one in
        ' AuditTrailLinkShowsOnlyForHeadOffice.
        Db.Execute("insert into users (usercd, usernm, brcode, departmentCode, roleID, inactive, admin, pswrd, defaultWarehouse) " &
                   "values (@p0, @p0, @p1, 'ADMIN', 1, 0, 0, aes_encrypt('pw1', 'YOUR_ENCRYPTION_KEY'), 'WHSEMAIN')", user, p.B1)
        Dim b = LoggedIn(user, "pw1")
        OpenMenu(b, 102)
        b.Click("SalesReportLink")
        ' A disabled drop-down may render with the disabled attribute or with the aspNetDisabled
        ' class, so either one is accepted.
        Assert.Matches("disabled|aspNetDisabled", Regex.Match(b.Html, "<select[^>]*_cboBranch""[^>]*>").Value)
        Assert.Contains("disabled", Regex.Match(b.Html, "<input[^>]*_txtStartDate""[^>]*>").Value)
        ' Collects the value of every option in the branch drop-down. The only one must be B1.
        Assert.Equal({p.B1}, Regex.Matches(Regex.Match(b.Html, "_cboBranch"".*?</select>", RegexOptions.Singleline).Value, "value=""([^""]*)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray())
        ' Even with b=999 and the test's own dates, the form lists only B1's invoices, 90 + 200 =
        ' 290.
        b.Get("Operation/Reports/DailySalesReportForm.aspx?b=999&bn=All&s=" & Mdy(p.Day) & "&e=" & Mdy(p.Day))
        Assert.NotNull(RowWith(b, "gvList", p.Inv1))
        Assert.Null(RowWith(b, "gvList", p.Inv3))
        Assert.Equal("290.00", b.Text("lblTotalSales"))
    End Sub

    ''' <summary>A printable report asked with dates that are not dates shows today's.</summary>
    <Fact>
    Public Sub PrintableReportWithoutDatesShowsToday()
        Dim b = LoggedIn()
        ' "yesterday" is not a date and the end date is empty, so both labels must fall back to
        ' today.
        b.Get("Operation/Reports/DailyReturnReportForm.aspx?b=999&bn=All&s=yesterday&e=")
        Assert.Equal(Mdy(Date.Now), b.Text("lblStartDate"))
        Assert.Equal(Mdy(Date.Now), b.Text("lblEndDate"))
    End Sub

    ''' <summary>A report refreshed with dates that are not dates lists today's.</summary>
    <Fact>
    Public Sub ReportWithoutDatesListsToday()
        Dim b = LoggedIn()
        For Each link In {"CheckTransactionReportLink", "GiftCertificateReportLink", "ExchangeReportLink", "SalesReportLink"}
            OpenMenu(b, 102)
            b.Click(link)
            ' An unreadable start date and an empty end date must not break the page, and both
            ' boxes must come back as today.
            b.Click("btnRefresh", F("cboBranch", "999", "txtStartDate", "someday", "txtEndDate", ""))
            Assert.Equal(HttpStatusCode.OK, b.Status)
            Assert.Equal(Mdy(Date.Now), b.Text("txtStartDate"))
            Assert.Equal(Mdy(Date.Now), b.Text("txtEndDate"))
        Next
    End Sub
#End Region

#Region "Inventory reports"
    ''' <summary>Serials of two items in two new branches, a posted transfer out of one to the other on a
    ''' day of its own, a posted inventory count and the stock card of a serial.</summary>
    Private Class InvData
        ''' <summary>
        ''' Holds the suffix, the two branch codes and names, the two items' codes and names, and
        ''' the numbers of the transfer and the count.
        ''' </summary>
        Public S, B1, B2, N1, N2, ItemA, ItemB, NameA, NameB, Trout, Count As String
        Public Day As Date
    End Class

    Private Shared Function NewInvData() As InvData
        Dim p As New InvData
        p.S = Suffix() : p.Day = RandomDay()
        p.B1 = "RC" & p.S : p.B2 = "RD" & p.S : p.N1 = "Store C " & p.S : p.N2 = "Store D " & p.S
        AddBranch(p.B1, p.N1) : AddBranch(p.B2, p.N2)
        p.ItemA = "RQ" & p.S & "A" : p.ItemB = "RQ" & p.S & "B" : p.NameA = "Watch A " & p.S : p.NameB = "Watch B " & p.S
        AddItem(p.ItemA, p.NameA) : AddItem(p.ItemB, p.NameB)
        ' item, serial, branch, status (1 = sold)
        For Each o In {New Object() {p.ItemA, "WA1", p.B1, 0}, New Object() {p.ItemA, "WA2", p.B1, 0}, New Object() {p.ItemA, "WA3", p.B2, 0},
                       New Object() {p.ItemB, "WB1", p.B1, 0}, New Object() {p.ItemB, "WB2", p.B1, 1}}
            ' Every serial has quantity 1 in WHSEMAIN. Unsold serials (status 0) are WA1, WA2 and
            ' WB1 at B1 and WA3 at B2; WB2 at B1 is sold. So B1 holds ItemA 2 and ItemB 1, and B2
            ' holds ItemA 1.
            Db.Execute("insert into osri (itemcode, serialNo, sysserial, status, brcode, dtAdded, isLayAway, qty, remqty, warehousecode) values (@p0, @p1, @p1, @p2, @p3, now(), 0, 1, 1, 'WHSEMAIN')",
                       o(0), o(1) & p.S, o(3), o(2))
        Next
        ' These LPP prices give the amounts in the balance-with-amount report. B1's two ItemA
        ' serials make 2 × 100 = 200, and all three make 300.
        Db.Execute("insert into prclst (itemcode, listname, price, pricelist) values (@p0, 'LPP', 100, 'LPP'), (@p1, 'LPP', 50, 'LPP')", p.ItemA, p.ItemB)
        p.Trout = "TO-" & p.S
        ' A posted transfer out of B1 to B2 at 09:00, two units in one box. Its serials stay at B1
        ' in osri.
        Db.Execute("insert into trout (transno, brcode, tobrncd, tobrnnm, transDate, status, ttlqty, nobox, remarks) values (@p0, @p1, @p2, @p3, @p4, 'Posted', 2, 1, 'Pull out')",
                   p.Trout, p.B1, p.B2, p.N2, p.Day.AddHours(9))
        ' The two transfer lines carry WA1 and WB1.
        Db.Execute("insert into troutln (transno, brcode, itemcd, itemnm, serNo, qty) values (@p0, @p1, @p2, @p3, @p4, 1), (@p0, @p1, @p5, @p6, @p7, 1)",
                   p.Trout, p.B1, p.ItemA, p.NameA, "WA1" & p.S, p.ItemB, p.NameB, "WB1" & p.S)
        p.Count = "IC-" & p.S
        ' A posted count at B1 on the day, with total quantity 3.
        Db.Execute("insert into invcount (transNo, brcode, transDate, status, ttlqty) values (@p0, @p1, @p2, 'POSTED', 3)", p.Count, p.B1, p.Day)
        ' Variance 0 marks WA1 as COUNTED. WA2 (+1) and WA9 (-1) are VARIANCE, and WA9 is not a
        ' serial in osri.
        For Each c In {New Object() {"WA1", 0}, New Object() {"WA2", 1}, New Object() {"WA9", -1}}
            Db.Execute("insert into invcountln (transNo, brCode, itemcd, itemnm, serNo, qty, varianceCount, stat, usercd, dtAdded) values (@p0, @p1, @p2, @p3, @p4, 1, @p5, @p6, 'manager', @p7)",
                       p.Count, p.B1, p.ItemA, p.NameA, c(0) & p.S, c(1), If(CInt(c(1)) = 0, "COUNTED", "VARIANCE"), p.Day.AddHours(15))
        Next
        ' The transfer code gets its name "Transfer Out" only when 'TO' is missing, so the audit
        ' trail can show that name.
        Db.Execute("insert into transmaster (transCode, transName) select 'TO', 'Transfer Out' from dual where not exists (select 1 from transmaster where transCode = 'TO')")
        ' A stock card movement for WA1 under the transfer, which the audit trail lists beside the
        ' count.
        Db.Execute("insert into stockcard (serialNo, itemCode, transno, stat, brcode, usercd, dateAdded) values (@p0, @p1, @p2, 'TO', @p3, 'manager', @p4)",
                   "WA1" & p.S, p.ItemA, p.Trout, p.B1, p.Day.AddHours(9))
        Return p
    End Function

    Private Shared Function TableText(b As Browser, id As String) As String
        ' Flattens a table, joining cells with ";" and rows with "|". Rows {"A","B"} and {"C"}
        ' give "A;B|C".
        Return String.Join("|", Rows(b, id).ConvertAll(Function(r) String.Join(";", r)))
    End Function

    ''' <summary>
    ''' The balances count the unsold serials per branch and item (per serial, and with their amounts
    ''' at the LPP price list); the quantity opens the item's serials in the balance popup.
    ''' </summary>
    <Fact>
    Public Sub InventoryBalancesCountTheUnsoldSerialsPerBranch()
        Dim p = NewInvData()
        Dim b = LoggedIn()
        OpenMenu(b, 103)
        b.Click("InventoryBalanceReportLink")
        ' B1 holds two unsold ItemA serials and one unsold ItemB, since the sold WB2 is not
        ' counted.
        b.Click("btnRefresh", F("cboBranch", p.B1))
        Dim text = TableText(b, "tblInventoryBalanceReport")
        Assert.Contains("Branch Code:" & p.B1 & ";Branch Name:" & p.N1, text)
        Assert.Contains(p.ItemA & ";" & p.NameA & ";2", text)
        Assert.Contains(p.ItemB & ";" & p.NameB & ";1", text)
        ' The quantity's link calls OpenDetails with branch and item. The HTML is decoded first
        ' because the quotes inside the attribute may be encoded.
        Assert.Contains("OpenDetails('" & p.B1 & "','" & p.ItemA & "')", WebUtility.HtmlDecode(b.Html))
        ' The popup for B1 and ItemA lists WA1 and WA2 but not WA3, which is at B2.
        b.Get("Operation/Reports/InventoryBalancePopForm.aspx?brcode=" & p.B1 & "&itemCode=" & p.ItemA)
        text = TableText(b, "tblInventoryBalanceReport")
        Assert.Contains(p.ItemA & ";" & p.NameA & ";2", text)
        Assert.Contains("WA1" & p.S, text)
        Assert.Contains("WA2" & p.S, text)
        Assert.DoesNotContain("WA3" & p.S, text)

        OpenMenu(b, 103)
        b.Click("InventoryBalanceReportperSerialLink")
        ' B2 holds only WA3 of ItemA and none of ItemB.
        b.Click("btnRefresh", F("cboBranch", p.B2))
        text = TableText(b, "tblInventoryBalanceReport")
        Assert.Contains(p.ItemA & ";" & p.NameA & ";1", text)
        Assert.Contains("WA3" & p.S, text)
        Assert.DoesNotContain(p.ItemB, text)

        ' a branch whose name holds an apostrophe heads its column by that name
        p.N2 = "Store D'Arcy " & p.S
        ' Renames B2 so its column header contains an apostrophe.
        Db.Execute("update branch set brnme = @p1 where brCode = @p0", p.B2, p.N2)
        Dim criteria = F("txtFromItem", p.ItemA, "txtToItem", p.ItemB, "cboBranch", "999", "txtStartDate", Mdy(p.Day), "txtEndDate", Mdy(p.Day))
        OpenMenu(b, 103)
        b.Click("InventoryBalanceReportperBranchLink")
        b.Click("btnRefresh", criteria)
        Dim head = Rows(b, "GridViewItems")(0)
        Dim c1 = Array.IndexOf(head, p.N1), c2 = Array.IndexOf(head, p.N2), total = Array.IndexOf(head, "TOTAL")
        Dim a = RowWith(b, "GridViewItems", p.ItemA), bb = RowWith(b, "GridViewItems", p.ItemB)
        ' ItemA has 2 at B1 and 1 at B2, 3 in all. ItemB has 1 at B1 and 0 at B2.
        Assert.Equal({"2", "1", "3"}, {a(c1), a(c2), a(total)})
        Assert.Equal({"1", "0", "1"}, {bb(c1), bb(c2), bb(total)})

        OpenMenu(b, 103)
        b.Click("InventoryBalanceReportperBranchWithAmountLink")
        b.Click("btnRefresh", criteria)
        head = Rows(b, "GridViewItems")(0)
        a = RowWith(b, "GridViewItems", p.ItemA)
        ' The amounts use the LPP price of 100: 2 × 100 = 200 at B1 and 3 × 100 = 300 overall.
        Assert.Equal("2 = 200.00", a(Array.IndexOf(head, p.N1)))
        Assert.Equal("3 = 300.00", a(Array.IndexOf(head, "TOTAL")))
    End Sub

    ''' <summary>The count reports list the counted serials per item, a variance marked; the searches
    ''' find an item's stock per branch and a serial's branch and status; the audit trail lists a
    ''' serial's movements and counts.</summary>
    <Fact>
    Public Sub CountSearchAndAuditTrailReportsFollowTheSerials()
        Dim p = NewInvData()
        ' a line whose typed code ends in a backslash
        Db.Execute("insert into invcountln (transNo, brCode, itemcd, itemnm, serNo, qty, varianceCount, stat, usercd, dtAdded) values (@p0, @p1, @p2, 'Typed', @p3, 1, 0, 'COUNTED', 'manager', now())",
                   p.Count, p.B1, "T" & p.S & "\", "WT1" & p.S)
        Dim b = LoggedIn()
        OpenMenu(b, 103)
        b.Click("InventoryCountedItemsLink")
        b.Click("btnRefresh", F("txtTransNo", p.Count))
        Dim text = TableText(b, "tblInventoryBalanceReport")
        ' The counted-items report counts 2 for ItemA (WA1 and WA2), lists the typed line's WT1,
        ' marks the variance serial WA2 with "*", and leaves out WA9.
        Assert.Contains(p.ItemA & ";" & p.NameA & ";2", text)
        Assert.Contains("WT1" & p.S, text)
        Assert.Contains("WA1" & p.S, text)
        Assert.Contains("WA2" & p.S & "*", text)
        Assert.DoesNotContain("WA9" & p.S, text)

        OpenMenu(b, 103)
        b.Click("InventoryDetailsLink")
        b.Click("btnRefresh", F("txtTransNo", p.Count))
        text = TableText(b, "tblInventoryBalanceReport")
        ' The details report counts all three ItemA lines and shows the extra serial WA9 in
        ' parentheses.
        Assert.Contains(p.ItemA & ";" & p.NameA & ";3", text)
        Assert.Contains("(WA9" & p.S & ")", text)
        Assert.Contains("WT1" & p.S, text)

        OpenMenu(b, 103)
        b.Click("SearchItemLink")
        ' Searching by name lists ItemA's unsold stock per branch: 2 at C and 1 at D.
        b.Click("btnRefresh", F("txtItem", p.NameA))
        text = TableText(b, "tblInventoryBalanceReport")
        Assert.Contains(p.N1 & ";" & p.ItemA & ";" & p.NameA & ";2", text)
        Assert.Contains(p.N2 & ";" & p.ItemA & ";" & p.NameA & ";1", text)

        OpenMenu(b, 103)
        b.Click("SearchItemBySerialLink")
        ' WB2 has status 1, so it reads "Unavailable". WA3 has status 0, so it reads "Available".
        b.Click("btnRefresh", F("txtItem", "WB2" & p.S))
        Assert.Contains(p.N1 & ";" & p.ItemB & ";" & p.NameB & ";Unavailable", TableText(b, "tblInventoryBalanceReport"))
        b.Click("btnRefresh", F("txtItem", "WA3" & p.S))
        Assert.Contains(p.N2 & ";" & p.ItemA & ";" & p.NameA & ";Available", TableText(b, "tblInventoryBalanceReport"))

        OpenMenu(b, 103)
        b.Click("AuditTrailPerSerialLink")
        b.Click("btnRefresh", F("txtItem", "WA1" & p.S))
        text = TableText(b, "tblInventoryBalanceReport")
        ' The audit trail of WA1 shows the transfer by its code name with the route from N1 to N2,
        ' and the count of B1.
        Assert.Contains("Transfer Out;" & p.N1 & " to " & p.N2 & ";" & p.Trout, text)
        Assert.Contains("Inventory Count;" & p.N1 & ";" & p.Count, text)
    End Sub

    ''' <summary>Posting a count moves to its branch a counted serial that is on hand at another branch,
    ''' but not the other serials of an item counted by its code; a Post from a page opened before the
    ''' count was posted changes nothing.</summary>
    <Fact>
    Public Sub InventoryCountPostMovesOnlyTheCountedSerials()
        Dim p = NewInvData()
        Dim count = "IC-" & p.S & "B"
        ' An on-going count at B2 of count type 0, separate from the posted one NewInvData makes.
        Db.Execute("insert into invcount (transNo, brcode, transDate, status, ttlqty, countType) values (@p0, @p1, now(), 'ON-GOING', 2, 0)", count, p.B2)
        ' One line counts by item code, with ItemA's code in both the item and serial columns. The
        ' other counts the serial WB1, which is at B1.
        For Each c In {p.ItemA, "WB1" & p.S}
            Db.Execute("insert into invcountln (transNo, brCode, itemcd, itemnm, serNo, qty, stat, usercd, dtAdded) values (@p0, @p1, @p2, 'Counted', @p2, 1, 'POSTED', 'manager', now())", count, p.B2, c)
        Next
        Dim pages = {LoggedIn(), LoggedIn()}
        ' Both pages load the count form, choose B2 and click Post, so each holds a page opened
        ' before the count was posted.
        For Each b In pages
            b.Get("Inventory/InventoryCountForm.aspx")
            b.PostBack("cboBranch", "", F("cboBranch", p.B2))
            b.Click("btnPost", F("cboBranch", p.B2))
        Next
        ' Only the first page completes the post.
        pages(0).Click("btnPost")
        Assert.Equal("POSTED", CStr(Db.Scalar("select status from invcount where transNo = @p0", count)))
        ' Returns "branch/status" of a serial. "RC123456/0" means an unsold serial at C.
        Dim branchOf = Function(serial As String) CStr(Db.Scalar("select concat(brcode, '/', status) from osri where serialNo = @p0", serial & p.S))
        ' Only WB1 moves from B1 to B2. WA1 and WA2 stay at B1 although ItemA was counted by code,
        ' WA3 is already at B2, and every status stays 0.
        Assert.Equal({p.B1 & "/0", p.B1 & "/0", p.B2 & "/0", p.B2 & "/0"}, {branchOf("WA1"), branchOf("WA2"), branchOf("WA3"), branchOf("WB1")})
        ' The second page posts a count that is already posted. It must not add B2 lines with an
        ' empty transaction number.
        pages(1).Click("btnPost")
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from invcountln where brCode = @p0 and transNo = ''", p.B2)))
    End Sub

    ''' <summary>The pull-out report lists the day's transfers out per originating branch, the expected
    ''' transfers and the delivery receipts those per receiving branch, with their lines; the receipt
    ''' summary prints them.</summary>
    <Fact>
    Public Sub TransferReportsListTheDaysTransfers()
        Dim p = NewInvData()
        Dim b = LoggedIn()
        Dim criteria = F("txtStartDate", Mdy(p.Day), "txtEndDate", Mdy(p.Day))
        OpenMenu(b, 103)
        b.Click("DailyPullOutReportLink")
        ' The pull-out report is read from the originating branch, B1.
        criteria("cboBranch") = p.B1
        b.Click("btnRefresh", criteria)
        Dim text = TableText(b, "tblReport")
        Assert.Contains("Originating Branch: " & p.N1, text)
        ' The transfer row shows date, number, destination name and quantity 2. The lines below
        ' carry item, name and serial.
        Assert.Contains(Mdy(p.Day) & ";" & p.Trout & ";" & p.N2 & ";2", text)
        Assert.Contains(p.ItemA & ";" & p.NameA & ";WA1" & p.S, text)
        Assert.Contains(p.ItemB & ";" & p.NameB & ";WB1" & p.S, text)

        OpenMenu(b, 103)
        b.Click("DailyExpectedTransferLink")
        ' An expected transfer shows at the receiving branch only: missing for B1, present for B2.
        criteria("cboBranch") = p.B1
        b.Click("btnRefresh", criteria)
        Assert.DoesNotContain(p.Trout, TableText(b, "tblReport"))
        criteria("cboBranch") = p.B2
        b.Click("btnRefresh", criteria)
        text = TableText(b, "tblReport")
        Assert.Contains(Mdy(p.Day) & ";" & p.Trout & ";" & p.N2 & ";2", text)
        Assert.Contains("WB1" & p.S, text)

        OpenMenu(b, 103)
        b.Click("DeliveyReceiptReportLink")
        ' The criteria still hold B2 from the expected-transfer check, so the receipts are those
        ' received at B2.
        b.Click("btnRefresh", criteria)
        ' The row holds the origin name, total quantity 2 with six decimals, one box and the
        ' remarks.
        Assert.Equal({"Print", p.Trout, Mdy(p.Day), p.N1, "2.000000", "1", "Pull out"}, RowWith(b, "gvList", p.Trout))
        ' The printable summary follows the b code, so B2 lists the receipt and B1 does not.
        b.Get("Operation/Reports/DRSummaryForm.aspx?b=" & p.B2 & "&bn=D&s=" & Mdy(p.Day) & "&e=" & Mdy(p.Day))
        Assert.NotNull(RowWith(b, "gvList", p.Trout))
        b.Get("Operation/Reports/DRSummaryForm.aspx?b=" & p.B1 & "&bn=C&s=" & Mdy(p.Day) & "&e=" & Mdy(p.Day))
        Assert.Null(RowWith(b, "gvList", p.Trout))
    End Sub
#End Region

#Region "ERP reports"
    ''' <summary>An item of a new group with two serials in a new warehouse of head office, received and
    ''' partly issued on a day of its own; a vendor and a customer.</summary>
    Private Class ErpData
        Public S, Group, Item, ItemName, Warehouse, WarehouseName, Vendor, Customer, CustomerName As String
        Public Day As Date
    End Class

    Private Shared Function NewErpData() As ErpData
        Dim p As New ErpData
        p.S = Suffix() : p.Day = RandomDay()
        p.Group = "RG" & p.S
        Db.Execute("insert into itemgroup (code, description, shortName, isActive) values (@p0, @p1, @p1, 1)", p.Group, "Group " & p.S)
        p.Item = "RE" & p.S : p.ItemName = "Laptop " & p.S
        AddItem(p.Item, p.ItemName, p.Group)
        p.Warehouse = "RW" & p.S : p.WarehouseName = "Store Room " & p.S
        Db.Execute("insert into warehouse (warehouseCode, warehouseName, isactive, isMain, clearingWhse, dtAdded, addedByUser) values (@p0, @p1, 1, 0, 'N', now(), 'manager')", p.Warehouse, p.WarehouseName)
        ' Head office ('000') has 3 on hand of the item in the new warehouse.
        Db.Execute("insert into itembranch (itemcode, brcode, warehouse, onHand, isComitted, onOrder) values (@p0, '000', @p1, 3, 0, 0)", p.Item, p.Warehouse)
        ' Serial SX1 was added 40 days ago and SX2 10 days ago under the same GRPO number. These
        ' are the ages the aging report shows.
        Db.Execute("insert into serialtrans (itemcode, serialNo, dtAdded, qty, remqty, transNo, fromModule, isActive) values (@p0, @p1, now() - interval 40 day, 1, 1, @p3, 'GRPO', 1), (@p0, @p2, now() - interval 10 day, 1, 1, @p3, 'GRPO', 1)",
                   p.Item, "SX1" & p.S, "SX2" & p.S, "GRPO-" & p.S)
        ' Only SX1 is entered in osri, in the new warehouse.
        Db.Execute("insert into osri (itemcode, serialNo, sysserial, status, brcode, dtAdded, isLayAway, qty, remqty, warehousecode) values (@p0, @p1, @p1, 0, '000', now(), 0, 1, 1, @p2)", p.Item, "SX1" & p.S, p.Warehouse)
        Db.Execute("insert into greceipth (transno, brcode, transDate, status, toWarehouse) values (@p0, '000', @p1, 'Posted', @p2)", "GR-" & p.S, p.Day, p.Warehouse)
        ' The goods receipt adds 5 at 09:00 (0 → 5) and the issue removes 2 at 10:00 (5 → 3), both
        ' at unit price 1000. These supply the movement and posting reports' quantities and
        ' balances.
        Db.Execute("insert into inventorymovement (itemcode, itemname, fromModule, transno, warehouseCode, InQty, OutQty, beginQty, endQty, unitPrice, dtAdded) values " &
                   "(@p0, @p1, 'GR', @p2, @p3, 5, 0, 0, 5, 1000, @p4), (@p0, @p1, 'GI', @p5, @p3, 0, 2, 5, 3, 1000, @p6)",
                   p.Item, p.ItemName, "GR-" & p.S, p.Warehouse, p.Day.AddHours(9), "GI-" & p.S, p.Day.AddHours(10))
        p.Vendor = "RV" & p.S
        ' The vendor is active and uses PHP, and its name "Supplier <S>" is what the reports show.
        Db.Execute("insert into vendor (code, vendorname, isActive, currencyCode) values (@p0, @p1, 1, 'PHP')", p.Vendor, "Supplier " & p.S)
        p.Customer = "RK" & p.S : p.CustomerName = "Client " & p.S
        Db.Execute("insert into customer (code, customerName, isActive, currencyCode) values (@p0, @p1, 1, 'PHP')", p.Customer, p.CustomerName)
        Return p
    End Function

    ''' <summary>Inventory aging lists the serials of the branch with their age for the group and
    ''' warehouse chosen; its print lists the same rows.</summary>
    <Fact>
    Public Sub InventoryAgingListsAndPrintsTheSerialsAge()
        Dim p = NewErpData()
        ' A GRPO line with quantity 2 under the serials' GRPO number, the quantity shown in the
        ' aging row.
        Db.Execute("insert into grpol (transno, itemcd, itemnm, qty) values (@p0, @p1, @p2, 2)", "GRPO-" & p.S, p.Item, p.ItemName)
        Dim b = LoggedIn()
        OpenMenu(b, 104)
        ' Limits the report to the new warehouse and group, so only this test's serials carry the
        ' suffix.
        b.Click("btnOk", F("cboWarehouse", p.Warehouse, "cboItemgroup", p.Group))
        ' Keeps rows whose fifth cell, the serial, ends in the suffix.
        Dim found = Rows(b, "gvList").FindAll(Function(r) r.Length > 4 AndAlso r(4).EndsWith(p.S))
        ' SX2 (10 days) comes before SX1 (40 days).
        Assert.Equal({"SX2" & p.S, "SX1" & p.S}, found.ConvertAll(Function(r) r(4)).ToArray())
        ' Cells 1 to 5 are item name, quantity, group description, serial and warehouse name.
        Assert.Equal({p.ItemName, "2.000000", "Group " & p.S, "SX1" & p.S, p.WarehouseName}, found(1).Skip(1).Take(5).ToArray())
        Assert.Equal("40", found(1)(7))
        ' Print sends the same criteria again. The page then contains the report page's URL for
        ' the print window.
        b.Click("btnPrint", F("cboWarehouse", p.Warehouse, "cboItemgroup", p.Group))
        Assert.Contains("InventoryAgingReport.aspx", b.Html)
        Dim pdf = PdfText(b, "Reports/InventoryAgingReport.aspx")
        ' AppendLine writes the platform newline. Normalizing to CRLF lets the two consecutive
        ' lines, serial then warehouse name, match on any platform.
        Assert.Contains("serialNo: SX1" & p.S & vbCrLf & "warehouseName: " & p.WarehouseName, pdf.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
        Assert.Contains("Age: 10", pdf)
        Assert.Contains("Age: 40", pdf)
    End Sub

    ''' <summary>The inventory movement report lists an item's movements of the date range with their
    ''' warehouses and quantities; the store inventory report its stock per serial and warehouse; each
    ''' prints its rows.</summary>
    <Fact>
    Public Sub InventoryMovementAndStoreInventoryListAndPrintTheStock()
        Dim p = NewErpData()
        Dim b = LoggedIn()
        OpenMenu(b, 105)
        b.Click("btnSearch", F("txtSearch", p.Item))
        ' Selects the first search result, which fills the item code field.
        b.PostBack("gvList", "Select$0")
        Assert.Equal(p.Item, b.Text("txtItemCode"))
        ' "all" keeps every group and warehouse, and the dates keep only the test's two movements.
        Dim criteria = F("txtFromDate", Ymd(p.Day), "txtToDate", Ymd(p.Day), "cboGrpName", "all", "cboWarehouse", "all")
        b.Click("btnsearchPopulate", criteria)
        ' The GR row shows quantity 5.000000 and ends with the date in year-month-day order.
        Assert.Equal({p.Item, p.ItemName, "", "", p.WarehouseName, "GR", "GR-" & p.S, p.Warehouse, "0.00", "5.000000", "5.00", p.Day.ToString("yyyy-MM-dd")}, RowWith(b, "gvlist2", "GR-" & p.S))
        ' The issue's quantity in cell 9 is shown negative, as -2.
        Assert.Equal("-2.000000", RowWith(b, "gvlist2", "GI-" & p.S)(9))
        b.Click("btnPrint", criteria)
        Dim pdf = PdfText(b, "Reports/ReportInventory.aspx")
        ' The first shown text is the report's title, since titles come first in the page's
        ' content streams.
        Assert.StartsWith("Inv_tbl", pdf)
        Assert.Contains("transNo: GR-" & p.S, pdf)
        Assert.Contains("transNo: GI-" & p.S, pdf)
        Assert.Contains("warehouseNameTO: " & p.WarehouseName, pdf)
        Assert.Contains("QTY: -2.000000", pdf)

        OpenMenu(b, 106)
        b.Click("btnSearch", F("txtSearch", p.Item))
        b.PostBack("gvList", "Select$0")
        criteria = F("cboWarehouse", p.Warehouse)
        b.Click("btnsearchPopulate", criteria)
        ' Only the first six cells are compared: receipt number, item, name, serial, warehouse and
        ' quantity 1.00.
        Assert.Equal({"GR-" & p.S, p.Item, p.ItemName, "SX1" & p.S, p.WarehouseName, "1.00"}, RowWith(b, "gvlist2", "SX1" & p.S).Take(6).ToArray())
        b.Click("btnPrint", criteria)
        pdf = PdfText(b, "Reports/StoreReportInventory.aspx")
        Assert.Contains("itemcode: " & p.Item, pdf)
        Assert.Contains("serialNo: SX1" & p.S, pdf)
    End Sub

    ''' <summary>The store inventory report as of the day before an item's movements lists none of them.</summary>
    <Fact>
    Public Sub StoreInventoryAsOfAnEarlierDayLeavesOutLaterMovements()
        Dim p = NewErpData()
        Dim b = LoggedIn()
        OpenMenu(b, 106)
        b.Click("btnSearch", F("txtSearch", p.Item))
        b.PostBack("gvList", "Select$0")
        ' The date is the day before the receipt and issue, so the report finds nothing.
        b.Click("btnsearchPopulate", F("cboWarehouse", p.Warehouse, "txtFromDate", Ymd(p.Day.AddDays(-1))))
        Assert.Contains("No records.", b.Html)
    End Sub

    ''' <summary>The inventory posting list shows an item's postings with their balances and prints
    ''' them; searching without an item is refused.</summary>
    <Fact>
    Public Sub InventoryPostingListShowsAndPrintsAnItemsPostings()
        Dim p = NewErpData()
        Dim b = LoggedIn()
        OpenMenu(b, 108)
        ' Searching before choosing an item must raise the alert.
        b.Click("btnSearch")
        Assert.Contains("Please Select Item.", Alerts(b))
        b.Click("btnSearchItem", F("txtSearchItem", p.ItemName))
        ' Selects the first item found, which fills the item name field.
        b.PostBack("gvItemList", "Select$0")
        Assert.Equal(p.ItemName, b.Text("txtItemname"))
        Dim criteria = F("txtFromDate", Ymd(p.Day), "txtToDate", Ymd(p.Day))
        b.Click("btnSearch", criteria)
        ' The issue's row shows the date in invariant long form, the module, warehouse code, name,
        ' unit, begin 5, in 0, out 2, end 3 and price 1,000.00.
        Assert.Equal({p.Day.ToString("MMMM dd, yyyy", Globalization.CultureInfo.InvariantCulture), "GI", p.Warehouse, p.ItemName, "PC", "5.00", "0.00", "2.00", "3.00", "1,000.00"}, RowWith(b, "gvList", "GI"))
        ' Sorting by out-quantity puts GI (out 2) before GR (out 0) in the module column.
        b.PostBack("gvList", "Sort$OutQty", criteria)
        Assert.Equal({"GI", "GR"}, Rows(b, "gvList").Skip(1).Select(Function(r) r(1)).ToArray())
        b.Click("btnPrint", criteria)
        Assert.Contains("Reports/InventoryReportPosting.aspx", b.Html)
        Dim pdf = PdfText(b, "Reports/InventoryReportPosting.aspx")
        Assert.Contains("transno: GR-" & p.S, pdf)
        Assert.Contains("Document: GI", pdf)
        Assert.Contains("Balance: 3.000000", pdf)
    End Sub

    ''' <summary>The purchase order, goods receipt PO and delivery list reports list the documents of
    ''' the date range, type and status, and print their lines.</summary>
    <Fact>
    Public Sub PurchaseGoodsReceiptAndDeliveryListsShowAndPrintTheDocuments()
        Dim p = NewErpData()
        Dim po = "PO-" & p.S, po2 = "PO-" & p.S & "C", grpo = "GRPO-" & p.S, del = "DEL-" & p.S, so = "SO-" & p.S
        For Each d In {New Object() {po, "Open", 500}, New Object() {po2, "Closed", 300}}
            ' Both orders are approved (approvalStat 2, shown as "Approved") for the same vendor
            ' on the same day: po Open for 500, po2 Closed for 300.
            Db.Execute("insert into purchaseorderh (transNo, brcode, transDate, documentDate, doctype, status, vendorcode, totalPaymentDue, addedByUser, approvalStat) values (@p0, '000', @p1, @p1, 'Item', @p2, @p3, @p4, 'manager', 2)",
                       d(0), p.Day, d(1), p.Vendor, d(2))
            Db.Execute("insert into purchaseorderl (transno, itemcd, itemnm, qty, UoMCode, unitprice, discount, taxAmount, lineTotalLocal) values (@p0, @p1, @p2, 5, 'PC', 100, 0, 0, @p3)",
                       d(0), p.Item, p.ItemName, d(2))
        Next
        ' The GRPO refers to po and its receiving slip "RS<S>", so the row shows po as its
        ' reference.
        Db.Execute("insert into grpoh (transNo, brcode, transDate, docType, status, vendorcode, receivingSlip, PurchaseOrderReference, totalPaymentDue) values (@p0, '000', @p1, 'Item', 'Open', @p2, @p3, @p4, 500)",
                   grpo, p.Day, p.Vendor, "RS" & p.S, po)
        Db.Execute("insert into grpol (transno, basedTransNo, itemcd, itemnm, qty, UoMCode, unitPrice, lineTotalLocal) values (@p0, @p1, @p2, @p3, 5, 'PC', 100, 500)", grpo, po, p.Item, p.ItemName)
        Db.Execute("insert into deliveryh (transNo, brcode, transDate, drNo, customercode, status) values (@p0, '000', @p1, @p2, @p3, 'Open')", del, p.Day, "DR" & p.S, p.Customer)
        ' The delivery line's base number "SO-<S>" is shown as the delivery's sales order.
        Db.Execute("insert into deliveryl (transno, basedTransNo, itemcd, itemnm, qty, UoMCode, unitprice, lineTotalLocal) values (@p0, @p1, @p2, @p3, 2, 'PC', 1500, 3000)", del, so, p.Item, p.ItemName)
        Dim b = LoggedIn()

        OpenMenu(b, 107)
        Dim criteria = F("txtFromDate", Ymd(p.Day), "txtToDate", Ymd(p.Day), "cboDocType", "All", "cboStatus", "All")
        b.Click("btnSearch", criteria)
        Assert.Equal({"Open", po, Mdy(p.Day), "Item", "Supplier " & p.S, "500.00", "Open", "Approved", "manager"}, RowWith(b, "gvList", po))
        Assert.NotNull(RowWith(b, "gvList", po2))
        criteria("cboStatus") = "Open"
        ' Status Open drops the closed po2.
        b.Click("btnSearch", criteria)
        Assert.Null(RowWith(b, "gvList", po2))
        b.Click("btnPrint", criteria)
        Assert.Contains("Reports/ReportPO.aspx", b.Html)
        Dim pdf = PdfText(b, "Reports/ReportPO.aspx")
        ' po2 is po with "C" appended, so the value is anchored by its line break to make sure it
        ' is po's own line.
        Assert.Contains("transNo: " & po & vbLf, pdf.Replace(vbCrLf, vbLf))
        Assert.Contains("supplier: Supplier " & p.S, pdf)
        Assert.Contains("lineTotalLocal: 500.000000", pdf)
        Assert.DoesNotContain(po2, pdf)

        OpenMenu(b, 109)
        ' A start date without an end date must raise the alert.
        b.Click("btnSearch", F("txtFromDate", Ymd(p.Day), "txtToDate", ""))
        Assert.Contains("Missing Date To", Alerts(b))
        criteria = F("txtFromDate", Ymd(p.Day), "txtToDate", Ymd(p.Day), "cboDocType", "Item", "cboStatus", "Open")
        b.Click("btnSearch", criteria)
        Assert.Equal({Ymd(p.Day), grpo, "Item", "RS" & p.S, po, po, "Supplier " & p.S, "Open"}, RowWith(b, "gvList", grpo))
        b.Click("btnPrint", criteria)
        pdf = PdfText(b, "Reports/GRPOReport.aspx")
        Assert.StartsWith("GRPOListReport", pdf)
        Assert.Contains("transNo: " & grpo, pdf)
        Assert.Contains("PO_Ref: " & po, pdf)

        OpenMenu(b, 110)
        ' A range of two days still takes the delivery on the first day.
        criteria = F("txtFromDate", Ymd(p.Day), "txtToDate", Ymd(p.Day.AddDays(1)))
        b.Click("btnSearch", criteria)
        Assert.Equal({Ymd(p.Day), del, "DR" & p.S, p.CustomerName, so}, RowWith(b, "gvList", del))
        b.Click("btnPrint", criteria)
        pdf = PdfText(b, "Reports/DeliveryReport.aspx")
        Assert.Contains("transNo: " & del, pdf)
        Assert.Contains("customerName: " & p.CustomerName, pdf)
        Assert.Contains("lineTotalLocal: 3000.000000", pdf)
    End Sub

    ''' <summary>Sales order aging puts each open order of the customer in the column of its age.</summary>
    <Fact>
    Public Sub SalesOrderAgingPutsOrdersInTheirAgeColumn()
        Dim p = NewErpData()
        ' Open order A is dated 45 days ago and B 5 days ago. Both are due today.
        Db.Execute("insert into salesorderh (transNo, brcode, transDate, documentDate, deliveryDate, customercode, customerRefNo, status) values " &
                   "(@p0, '000', now(), now() - interval 45 day, now(), @p2, 'REF1', 'Open'), (@p1, '000', now(), now() - interval 5 day, now(), @p2, 'REF2', 'Open')",
                   "SO-" & p.S & "A", "SO-" & p.S & "B", p.Customer)
        Dim b = LoggedIn()
        OpenMenu(b, 111)
        b.Click("btnSearchCustomer", F("txtSearchCustomer", p.CustomerName))
        b.PostBack("gvCustomerList", "Select$0")
        Assert.Equal(p.Customer, b.Text("lblCustomerCode"))
        b.Click("btnSearch")
        Dim head = Rows(b, "gvList")(0)
        Dim a = RowWith(b, "gvList", "REF1"), bb = RowWith(b, "gvList", "REF2")
        ' A's age of 45 days falls in 31-60, and its 0-30 cell stays empty.
        Assert.Equal("SO-" & p.S & "A", a(Array.IndexOf(head, "31-60")))
        Assert.Equal("", a(Array.IndexOf(head, "0-30")))
        Assert.Equal("SO-" & p.S & "B", bb(Array.IndexOf(head, "0-30")))
        ' The header plus this customer's two open orders.
        Assert.Equal(3, Rows(b, "gvList").Count)
    End Sub

    ''' <summary>The daily summary shows the chosen report's rows for the branch and dates in the
    ''' viewer (the financial report with its tender subreport) and prints them.</summary>
    <Fact>
    Public Sub DailySummaryShowsAndPrintsEachReport()
        Dim p = NewPosData()
        Dim b = LoggedIn()
        OpenMenu(b, 112)
        ' The daily sales summary for B1 on the test's day.
        Dim criteria = F("ddlType", "sumSales", "ddlBranch", p.B1, "txtFrom", Ymd(p.Day), "txtTo", Ymd(p.Day))
        b.Click("btnPrintReportForm", criteria)
        Assert.Contains("DisplayPrintForm.aspx", b.Html)
        ' Takes the viewer's markup up to the first closing div after its id.
        Dim viewer = Regex.Match(b.Html, "id=""[^""]*CrystalReportViewer1"".*?</div>", RegexOptions.Singleline).Value
        Assert.Contains("DailySalesReport", viewer)
        ' B1's invoices appear as whole cell texts, and B2's Inv3 does not appear at all.
        Assert.Contains(">" & p.Inv1 & "<", viewer)
        Assert.Contains(">" & p.Inv2 & "<", viewer)
        Assert.DoesNotContain(p.Inv3, viewer)

        criteria("ddlType") = "FinancialTemp"
        criteria("ddlBranch") = "All"
        b.Click("btnPrintReportForm", criteria)
        viewer = Regex.Match(b.Html, "id=""[^""]*CrystalReportViewer1"".*?</div>", RegexOptions.Singleline).Value
        ' Somewhere after B1's cell on the same line there is a cell holding 2, matching B1's two
        ' invoices.
        Assert.Matches(">" & p.B1 & "<[^\n]*?>2<", viewer)
        Assert.Contains("FinancialTempSUB", viewer)
        ' The tender subreport lists the cheque pay type by its stored name.
        Assert.Contains(">" & CStr(Db.Scalar("select paynm from paytype where paycd = 'CHK-D'")) & "<", viewer)
        ' The PDF is requested from the display page itself, with the report stored in the
        ' session.
        Dim pdf = PdfText(b, "Reports/DisplayPrintForm.aspx")
        Assert.StartsWith("FinancialReport", pdf)
        Assert.Contains("branchName: " & p.N2, pdf)
        Assert.Contains("tenderName: " & CStr(Db.Scalar("select paynm from paytype where paycd = 'GC'")), pdf)
    End Sub

    ''' <summary>The vendor list prints the active vendors.</summary>
    <Fact>
    Public Sub VendorListPrintsTheVendors()
        Dim p = NewErpData()
        Dim b = LoggedIn()
        b.Get("Maintenance/VendorListForm.aspx")
        b.Click("btnPrint")
        Dim pdf = PdfText(b, "Reports/CustomerVendorListReportForm.aspx")
        Assert.StartsWith("CustomerVendorListReport", pdf)
        ' The vendor's code and name must be consecutive lines, so line endings are normalized
        ' first.
        Assert.Contains("code: " & p.Vendor & vbLf & "name: Supplier " & p.S, pdf.Replace(vbCrLf, vbLf))
    End Sub
#End Region

End Class
