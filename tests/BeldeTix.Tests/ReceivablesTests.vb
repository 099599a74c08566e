Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Receivables from the menu's list pages: A/R invoice, A/R reserve invoice, A/R down payment invoice,
''' A/R credit memo, sales return and lay-away. Customers, items with stock, and the sales orders,
''' deliveries, invoices and down payments to copy from come from the test's own SQL.
''' </summary>
Public Class ReceivablesTests

#Region "Helpers"
    ''' <summary>
    ''' Formats the current local date as two-digit month, two-digit day and four-digit year for the
    ''' delivery-date fields. In a .NET custom format the "/" is replaced by the current culture's
    ''' date separator, so the text follows the machine's culture.
    ''' </summary>
    Private Shared Function TodayText() As String
        Return DateTime.Now.ToString("MM/dd/yyyy")
    End Function

    ''' <summary>A new head-office user of role 1, logged in, so the lines it stages are its own.</summary>
    Private Shared Function NewUserBrowser(Optional ByRef user As String = Nothing) As Browser
        ' The generated code is lowercased once, and that same value is both stored as usercd and
        ' passed to Login, so the two always agree. Callers that pass a variable get the code back
        ' through ByRef, which lets them tie database rows to this user.
        user = Code("r").ToLower()
        ' The user gets branch '000', role 1 and default warehouse WHSEMAIN, the same branch and
        ' warehouse the fixture stocks. The password 'pw1' is stored through MySQL's aes_encrypt,
        ' and it is the plain text that Login is given.
        Db.Execute("insert into users (usercd, usernm, brcode, departmentCode, roleID, inactive, admin, pswrd, defaultWarehouse) " &
                   "values (@p0, @p1, '000', 'ADMIN', 1, 0, 0, aes_encrypt('pw1', 'YOUR_ENCRYPTION_KEY'), 'WHSEMAIN')", user, "User " & user)
        ' Each call builds a fresh Browser, so every test has its own session. Draft lines staged
        ' by one test are therefore never seen by another.
        Dim b As New Browser
        b.Login(user, "pw1")
        Return b
    End Function

    ''' <summary>
    ''' A customer on a 12% output tax group with its own price list, payment terms, sales employee and
    ''' addresses, and two items (100 in stock in WHSEMAIN) priced 100 and 50.
    ''' </summary>
    Private Class Fixture
        ''' <summary>
        ''' Field initializers run in declaration order, so Suffix is already set when ItemA and
        ''' ItemB are built from it. Everything the fixture inserts carries this suffix, which lets
        ''' searches on the suffix find only this fixture's customer and items.
        ''' </summary>
        Public Suffix As String = Code("")
        ''' <summary>
        ''' Set in the constructor from the prefix and Suffix, so a prefix such as "C\" yields a
        ''' code with a backslash in it.
        ''' </summary>
        Public Customer As String
        ''' <summary>
        ''' These three codes are fixed rather than suffixed; the constructor inserts them only when
        ''' absent, so repeated fixtures reuse one row each.
        ''' </summary>
        Public Terms As String = "RCV30"
        Public Tax As String = "OV12"
        Public Seller As String = "RCVSE"
        Public ItemA As String = "A" & Suffix
        Public ItemB As String = "B" & Suffix
        ''' <summary>A BOM id with no component rows: an item's lines pick up the components of its bomID.</summary>
        Public NoComponents As String = CStr(900000000 + New Random().Next(99999999))

        ''' <param name="codePrefix">What the customer's code begins with, before the suffix.</param>
        Public Sub New(Optional codePrefix As String = "C")
            ' Assigned here rather than in an initializer because it depends on the constructor
            ' argument.
            Customer = codePrefix & Suffix
            ' tax group, terms and seller are shared by these tests, so the pages' lists do not grow with each run
            Db.Execute("insert into taxgroup (code, name, rate, category, isactive) select 'OV12', 'Output VAT 12', 12, 'O', 1 from dual " &
                       "where not exists (select 1 from taxgroup where code = 'OV12')")
            ' The "where not exists" guard makes the insert idempotent: the RCV30 terms (30 days
            ' from posting date, one instalment) are created on the first run and skipped
            ' afterwards.
            Db.Execute("insert into paymentterms (paymentTypeCode, DueDateBasedOn, StartDays, StartMonths, NoOfInstallments, isactive) " &
                       "select @p0, 'Posting Date', 30, 0, 1, 1 from dual where not exists (select 1 from paymentterms where paymentTypeCode = @p0)", Terms)
            Db.Execute("insert into salesemp (sempcd, sempnm, inactive, brcode) select @p0, 'Receivables Seller', 0, '000' from dual " &
                       "where not exists (select 1 from salesemp where sempcd = @p0)", Seller)
            ' The new list's number is max(listnum)+1, computed in the same statement; ifnull
            ' turns an empty table's null max into 0, so the first list gets 1.
            Db.Execute("insert into pricelist (listname, listnum, isactive) select @p0, ifnull(max(listnum), 0) + 1, 1 from pricelist", "L" & Suffix)
            ' The insert...select copies listnum from the price list just created by name, linking
            ' the customer to its own prices. The customer gets VatStatus 'L', currency PHP and a
            ' blank wTCode, which one test later sets to 'WC'. The output tax group, terms and
            ' seller come from the fixture fields.
            Db.Execute("insert into customer (code, customerName, isActive, ECVatGroup, VatStatus, wTCode, listnum, paymentTerms, currencyCode, " &
                       "BPGroup1, BPGroup2, BPGroup3, BPGroup4, BPGroup5, BPGroup6, BPGroup7, BPGroup8, U_Disc1, U_Disc2, U_Disc3, U_Disc4, " &
                       "U_Discbase1, U_Discbase2, U_Discbase3, U_Discbase4, u_cost_center, U_ShipToAddress, U_BillToAddress) " &
                       "select @p0, @p1, 1, @p2, 'L', '', listnum, @p3, 'PHP', '', '', '', '', '', '', '', '', 0, 0, 0, 0, '', '', '', '', 0, '', '' " &
                       "from pricelist where listname = @p4", Customer, "Customer " & Suffix, Tax, Terms, "L" & Suffix)
            ' One ship-to ('S') and one bill-to ('B') address. Their texts are the exact values
            ' the tests post to cboShipTo and cboBillTo.
            Db.Execute("insert into customeraddress (CardCode, AdresType, Address) values (@p0, 'S', @p1), (@p0, 'B', @p2)", Customer, "Ship " & Suffix, "Bill " & Suffix)
            ' ItemA gets 100 and ItemB gets 50, both in the item row and in the customer's price
            ' list for branch '000'.
            For Each item In {ItemA, ItemB}
                Dim price = If(item = ItemA, 100, 50)
                Db.Execute("insert into item (itmcode, itmnme, salesItem, isActive, invntitem, manageItemBy, UgpEntry, salesUOM, inventoryUoM, numinsales, " &
                           "itmsgrpcod, isSalesBom, bomID, unitprice, dtadded) values (@p0, @p1, 1, 1, 1, 'NONE', '-1', 'PC', 'PC', 1, '1', 0, @p3, @p2, now())",
                           item, "Item " & item, price, NoComponents)
                Db.Execute("insert into prclst (listname, itemcode, brcode, price) values (@p0, @p1, '000', @p2)", "L" & Suffix, item, price)
                ' Each item starts with 100 on hand in WHSEMAIN. This is the baseline the tests'
                ' stock checks use: 98 after selling 2, 102 after taking 2 back.
                Db.Execute("insert into itembranch (brcode, itemcode, warehouse, onHand, isComitted, onOrder) values ('000', @p0, 'WHSEMAIN', 100, 0, 0)", item)
            Next
        End Sub

        ''' <summary>An open document header of the sales module with two lines (2 x A at 100, 3 x B at 50).</summary>
        Public Function SalesDocument(table As String, lineTable As String, prefix As String, Optional extra As String = "") As String
            ' For example, prefix "SO" gives "SO" followed by the suffix. Since the suffix is
            ' unique per fixture, so is the number.
            Dim transNo = prefix & Suffix
            ' Only invoiceh gets the balance, payment, type, down payment and withholding columns
            ' appended below.
            Dim isInvoice = (table = "invoiceh")
            ' Column names differ in case per table: salesorderh uses doctype, and deliveryh uses
            ' exchangerate. The totals match the two lines: 2 x 100 + 3 x 50 = 350 VAT-inclusive,
            ' 350 / 1.12 = 312.5 before tax, and 350 - 312.5 = 37.5 tax.
            Db.Execute("insert into " & table & " (transNo, brcode, customercode, status, transDate, deliveryDate, documentDate, " & If(table = "salesorderh", "doctype", "docType") & ", " &
                       "paymentTerms, currencyCode, " & If(table = "deliveryh", "exchangerate", "exchangeRate") & ", customerRefNo, totalBeforeDiscount, discount, freight, tax, salesPerson, " &
                       "totalPaymentDue, shipToAddress, billToAddress, childBP, remarks, dtAdded" & If(isInvoice, ", amountBalance, amountPaid, invType, downpayment, wtaxamount", "") & ") " &
                       "values (@p0, '000', @p1, 'Open', now(), now(), now(), 'Item', @p2, 'PHP', 1, @p3, 312.5, 0, 0, 37.5, @p4, 350, @p5, @p6, '', '', now()" &
                       If(isInvoice, ", 350, 0, 'A/R Invoice', 0, 0", "") & ")",
                       transNo, Customer, Terms, "REF" & Suffix, Seller, "Ship " & Suffix, "Bill " & Suffix)
            For i = 0 To 1
                Db.Execute("insert into " & lineTable & " (transno, brcode, itemcd, itemnm, qty, openQty, UoMCode, unitprice, currencyCode, exchangeRate, lnstatus, wrhse, " &
                           "discount, discountamount, WarrntTmpl, inventoryUOM, ItemsPerUnit, taxCode, taxAmount, lineTotalLocal, lineCurrency, lineTotalForeign, " &
                           "bomID, bomClass, vatinc, dtAdded" & extra & ") values (@p0, '000', @p1, @p1, @p2, @p2, 'PC', @p3, 'PHP', 1, 'POSTED', 'WHSEMAIN', 0, 0, '', 'PC', '1', @p4, @p7, " &
                           "@p5, 'PHP', @p5, '0', 'FG', 'Y', now() + interval @p6 second" & If(extra = "", "", ", @p1") & ")",
                           transNo, If(i = 0, ItemA, ItemB), If(i = 0, 2, 3), If(i = 0, 100, 50), Tax, If(i = 0, 200, 150), i, If(i = 0, 21.428571, 16.071429))
            Next
            Return transNo
        End Function

        ''' <summary>A paid A/R down payment invoice of 100 not yet applied.</summary>
        Public Function DownPayment() As String
            ' Always "DP" plus the suffix, so a fixture can hold only one down payment.
            Dim transNo = "DP" & Suffix
            ' The amount due of 100 is fully paid (amountPaid 100, amountBalance 0), while
            ' remainingDP 100 leaves all of it available to apply. The tests check that this drops
            ' to 0, or that the status becomes Closed, once an invoice uses it.
            Db.Execute("insert into ardownpaymentinvoiceh (transNo, brcode, customercode, status, transDate, totalPaymentDue, remainingDP, amountBalance, amountPaid, invType, dtAdded) " &
                       "values (@p0, '000', @p1, 'Open', now(), 100, 100, 0, 100, 'Downpayment', now())", transNo, Customer)
            Return transNo
        End Function

        Public Function Stock(item As String) As Double
            ' Reads only WHSEMAIN, the warehouse the fixture stocked; another warehouse's row
            ' needs its own query.
            Return CDbl(Db.Scalar("select onHand from itembranch where itemcode = @p0 and warehouse = 'WHSEMAIN'", item))
        End Function
    End Class

    ''' <summary>The names of a grid's row fields whose control ID is <paramref name="id"/>.</summary>
    Private Shared Function GridFields(b As Browser, grid As String, id As String) As List(Of String)
        ' Names come back in document order, which is grid row order, so index 0 is the first
        ' line.
        Dim names As New List(Of String)
        ' ASP.NET joins naming containers with "$", and each grid row is a ctl-numbered container.
        ' For example "...$gvList$ctl02$txtItemQty" matches grid gvList and id txtItemQty. The
        ' grid and id are inserted into the pattern as plain identifiers.
        For Each m As Match In Regex.Matches(b.Html, "name=""([^""]*\$" & grid & "\$ctl\d+\$" & id & ")""")
            names.Add(m.Groups(1).Value)
        Next
        Return names
    End Function

    ''' <summary>Line fields to post: the given values in order, and a cost centre for each active dimension.</summary>
    Private Shared Function LineFields(b As Browser, id As String, ParamArray values() As String) As Dictionary(Of String, String)
        ' Used both to change line values and, with no values, just to resubmit the lines along
        ' with their cost centres before Apply Changes.
        Dim d As New Dictionary(Of String, String)
        Dim names = GridFields(b, "gvList", id)
        ' Values are paired with fields by position, and the shorter of the two bounds the loop.
        ' With two lines and one value, only the first line's field is set; with no values,
        ' nothing is set here.
        For i = 0 To Math.Min(names.Count, values.Length) - 1
            d(names(i)) = values(i)
        Next
        ' Matches txtOcrCode and txtOcrCode followed by a single digit, on every gvList row. Each
        ' one gets "CC", so a page showing several dimensions has all of them filled.
        For Each m As Match In Regex.Matches(b.Html, "name=""([^""]*\$gvList\$ctl\d+\$txtOcrCode\d?)""")
            d(m.Groups(1).Value) = "CC"
        Next
        Return d
    End Function

    ''' <summary>The messages the page raised through AlertMessage(message, heading).</summary>
    Private Shared Function Alerts(b As Browser) As String
        ' Each capture stops at the first apostrophe after AlertMessage(', which gives the message
        ' text. Several alerts are joined with " | ", so Assert.Contains passes if any one of them
        ' holds the phrase. With no alerts the result is an empty string.
        Return String.Join(" | ", Regex.Matches(b.Html, "AlertMessage\('([^']*)'").Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
    End Function

    ''' <summary>A label's text; the status label carries an attribute with markup in it.</summary>
    Private Shared Function Label(b As Browser, id As String) As String
        ' The span is found by an id ending in "_" plus the given id. The attribute part accepts
        ' quoted values containing ">" so that markup inside an attribute does not end the tag
        ' early. The text is captured up to the next "<", and Nothing is returned when no such
        ' span exists.
        Dim m = Regex.Match(b.Html, "<span id=""[^""]*_" & id & """(?:[^>""]|""[^""]*"")*>([^<]*)<")
        Return If(m.Success, m.Groups(1).Value.Trim(), Nothing)
    End Function

    ''' <summary>Opens a list page from the menu, starts a new document and picks the fixture's customer.</summary>
    Private Shared Sub NewDocument(b As Browser, listPage As String, f As Fixture)
        ' Steps must run in this order: load the list page, start a new document, then search
        ' customers by the fixture's suffix.
        b.Get(listPage)
        b.Click("btnNewBranch")
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", f.Suffix))
        ' The suffix is unique to the fixture, so the first row of the search result is taken as
        ' its customer; the assertion that follows checks this.
        b.PostBack("gvCustomerList", "Select$0")
        Assert.Equal(f.Customer, b.Text("txtCustomerCode"))
    End Sub

    ''' <summary>Adds both fixture items through the item search, into WHSEMAIN.</summary>
    Private Shared Sub AddItems(b As Browser, f As Fixture)
        ' Searching by suffix in WHSEMAIN matches both A and B items of this fixture.
        b.Click("btnSearchItem", Fields("txtSearchItem", f.Suffix, "cboWarehouse", "WHSEMAIN"))
        Dim pick As New Dictionary(Of String, String)
        ' Every row's checkbox is ticked. The count check that follows fails if the search found
        ' anything other than the two fixture items.
        For Each name In GridFields(b, "gvItemList", "chkRow")
            pick(name) = "on"
        Next
        Assert.Equal(2, pick.Count)
        ' After Select, the document grid must show one quantity field per item.
        b.Click("btnSelect", pick)
        Assert.Equal(2, GridFields(b, "gvList", "txtItemQty").Count)
    End Sub

    ''' <summary>Opens the document numbered <paramref name="transNo"/> from its list page.</summary>
    Private Shared Sub OpenFromList(b As Browser, listPage As String, transNo As String)
        ' The search narrows the list to the number before the row is looked up.
        b.Get(listPage)
        b.Click("btnSearch", Fields("txtSearch", transNo))
        ' Only data rows carry a "Select$" postback, so header and pager rows are dropped. A row's
        ' position in this list is then the index the grid's Select command expects.
        Dim rows = Regex.Matches(b.Html, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match)().
            Where(Function(m) m.Value.Contains("Select$")).ToList()
        ' The number must fill a whole cell (">" number "<"), so a longer number that merely
        ' contains it is not picked.
        Dim index = rows.FindIndex(Function(m) m.Value.Contains(">" & transNo & "<"))
        Assert.True(index >= 0, transNo & " is not in " & listPage)
        ' Selecting the row loads the document, and the check that follows confirms the right one
        ' opened.
        b.PostBack("gvList", "Select$" & index)
        Assert.Equal(transNo, b.Text("txtTransNo"))
    End Sub

    Private Shared Function Header(table As String, customer As String, column As String) As Object
        ' Returns the newest header of the given table for this customer, ordered by dtAdded, so
        ' after a draft is posted it reads the same row's new values. When the customer has no
        ' header, the tests expect Nothing, as the Assert.Null checks show.
        Return Db.Scalar("select " & column & " from " & table & " where customercode = @p0 order by dtAdded desc limit 1", customer)
    End Function

    ''' <summary>Logs in with copy-from-sales-order switched on for A/R invoices (a setting read at log in).</summary>
    Private Shared Function CopyFromSOBrowser() As Browser
        Dim b As Browser
        ' The setting is switched on only for the login, because it is read when logging in.
        Db.Execute("update generalsettings set CopyFromSOinARI = 'Y'")
        ' Finally restores 'N' even if the login throws, so later logins in other tests start from
        ' 'N'.
        Try
            b = NewUserBrowser()
        Finally
            Db.Execute("update generalsettings set CopyFromSOinARI = 'N'")
        End Try
        Return b
    End Function
#End Region

#Region "A/R invoice"
    ''' <summary>
    ''' Draft, reopen, post, stock movement and list sorting are all covered in one pass over a
    ''' single invoice.
    ''' </summary>
    <Fact>
    Public Sub ARInvoice_TwoItemsSavedAsDraftThenPostedFromTheList()
        Dim f As New Fixture
        Dim user As String = Nothing
        Dim b = NewUserBrowser(user)
        NewDocument(b, "Sales/InvoiceListForm.aspx", f)
        AddItems(b, f)
        ' Quantities 2 and 3 give 2 x 100 + 3 x 50 = 350 VAT-inclusive. The tax is 350 - 350/1.12
        ' = 37.50.
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "2", "3"))
        Assert.Equal("350.00", b.Text("txtTotalPaymentDue"))
        Assert.Equal("37.50", b.Text("txtTax"))

        ' Saving a draft needs the seller, the ship-to and bill-to addresses and the customer
        ' reference.
        b.Click("btnSaveAsDraft", Fields("cbosalesPerson", f.Seller, "cboShipTo", "Ship " & f.Suffix, "cboBillTo", "Bill " & f.Suffix, "txtCustomerRefNo", "CR" & f.Suffix))
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        ' The draft number is read now because posting gives the document a new transNo.
        Dim draftNo = CStr(Header("invoiceh", f.Customer, "draftNo"))
        Assert.Equal("Draft", CStr(Header("invoiceh", f.Customer, "status")))
        Assert.Equal(312.5D, CDec(Header("invoiceh", f.Customer, "totalBeforeDiscount")))

        ' The draft is opened by its draft number, the same way a posted document is opened by
        ' transNo.
        OpenFromList(b, "Sales/InvoiceListForm.aspx", draftNo)
        Assert.Equal("Draft", Label(b, "lblStatus"))
        ' The trailing quote keeps the match to the name attributes, which counts the two grid
        ' lines once each.
        Assert.Equal(2, Regex.Matches(b.Html, "\$gvList\$ctl\d+\$txtItemQty""").Count)
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alerts(b))

        ' Once posted, the document carries a number starting with the branch, "AR-000-". Posting
        ' takes stock: 100 - 2 = 98 for A and 100 - 3 = 97 for B.
        Dim transNo = CStr(Header("invoiceh", f.Customer, "transNo"))
        Assert.StartsWith("AR-000-", transNo)
        Assert.Equal("Open", CStr(Header("invoiceh", f.Customer, "status")))
        Assert.Equal(350D, CDec(Header("invoiceh", f.Customer, "totalPaymentDue")))
        Assert.Equal(312.5D, CDec(Header("invoiceh", f.Customer, "totalBeforeDiscount")))
        Assert.Equal(98.0, f.Stock(f.ItemA))
        Assert.Equal(97.0, f.Stock(f.ItemB))
        OpenFromList(b, "Sales/InvoiceListForm.aspx", transNo)
        Assert.Equal("Open", Label(b, "lblStatus"))

        ' the list sorts its date and amounts by value: the first sort is descending, the next ascending
        Dim older = "X" & f.Suffix, newer = "Y" & f.Suffix
        ' Two extra invoices with no customer are added, both found by a search on the suffix.
        ' "older" has the earlier date and the larger total (1000), "newer" the later date and the
        ' smaller total (200).
        Db.Execute("insert into invoiceh (transNo, brcode, status, invType, transDate, totalPaymentDue, amountPaid, amountBalance, addedByUser, dtAdded) " &
                   "values (@p0, '000', 'Open', 'A/R Invoice', '2019-12-31', 1000, 0, 1000, @p2, now()), (@p1, '000', 'Open', 'A/R Invoice', '2020-01-05', 200, 0, 200, @p2, now())", older, newer, user)
        b.Get("Sales/InvoiceListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", f.Suffix))
        ' Each column's header link is clicked once. The first click, on Date, sorts descending,
        ' so the later date (newer) comes first. The next click, on Total Payment Due, sorts
        ' ascending, so 200 (newer) again comes before 1000. Either way newer must precede older.
        For Each column In {"Date", "Total Payment Due"}
            ' The sort argument is read from the header link whose text is the column name. Its
            ' closing apostrophe may be HTML-encoded as &#39;.
            Dim sort = Regex.Match(b.Html, "(Sort\$[^&']+)(&#39;|')\)"">" & column & "<")
            Assert.True(sort.Success, column)
            b.PostBack("gvList", sort.Groups(1).Value)
            ' Requiring first > 0 also proves newer is on the page at all.
            Dim first = b.Html.IndexOf(">" & newer & "<")
            Assert.True(first > 0 AndAlso first < b.Html.IndexOf(">" & older & "<"), column)
        Next
    End Sub

    <Fact>
    Public Sub ARInvoice_DraftEditedWithANewLineKeepsTheLine()
        ' The same pattern is followed by the down payment draft test.
        Dim f As New Fixture
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/InvoiceListForm.aspx", f)
        ' The first pass adds A, saves a new draft ("Saved!"), reopens it and presses Edit. The
        ' second pass adds B to that same draft, so saving reports "Updated!".
        For Each item In {f.ItemA, f.ItemB}
            b.Click("btnSearchItem", Fields("txtSearchItem", item, "cboWarehouse", "WHSEMAIN"))
            ' The search is by the exact item code, so the first checkbox is that item.
            b.Click("btnSelect", Fields(GridFields(b, "gvItemList", "chkRow")(0), "on"))
            ' No values are posted, so the staged quantities stand; only the cost centres are
            ' filled.
            b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
            b.Click("btnSaveAsDraft", Fields("cbosalesPerson", f.Seller, "cboShipTo", "Ship " & f.Suffix, "cboBillTo", "Bill " & f.Suffix, "txtCustomerRefNo", "CR" & f.Suffix))
            Assert.Contains("Record Successfully " & If(item = f.ItemA, "Saved!", "Updated!"), Alerts(b))
            If item = f.ItemA Then
                OpenFromList(b, "Sales/InvoiceListForm.aspx", CStr(Header("invoiceh", f.Customer, "draftNo")))
                b.Click("btnEdit")
            End If
        Next
        Dim draftNo = CStr(Header("invoiceh", f.Customer, "draftNo"))
        ' Draft lines are stored under the draft number. Two lines show that the line added after
        ' Edit was kept alongside the first.
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from invoicel where transno = @p0", draftNo)))
        ' The amount before tax is the VAT-inclusive total divided by 1.12 and rounded to two
        ' places; for example 150 / 1.12 = 133.93.
        Assert.Equal(Math.Round(CDec(Header("invoiceh", f.Customer, "totalPaymentDue")) / 1.12D, 2), CDec(Header("invoiceh", f.Customer, "totalBeforeDiscount")))
    End Sub

    <Fact>
    Public Sub ARInvoice_ServiceDraftReopenedShowsItsLine()
        Dim f As New Fixture
        ' The account is added as postable so that the Service item search offers it.
        Dim account = Code("4")
        Db.Execute("insert into oact (acctCode, acctName, Finanse, Postable, validFor) values (@p0, @p1, 'N', 'Y', 'N')", account, "Service " & f.Suffix)
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/InvoiceListForm.aspx", f)
        ' Switching cboDocType to Service makes the same search return accounts instead of items.
        b.Click("btnSearchItem", Fields("cboDocType", "Service", "txtSearchItem", account))
        b.Click("btnSelect", Fields(GridFields(b, "gvItemList", "chkRow")(0), "on"))
        ' The single line gets unit price 100, and its description is set on the first row's
        ' txtDescription field.
        Dim lines = LineFields(b, "txtUnitPrice", "100")
        lines(GridFields(b, "gvList", "txtDescription")(0)) = "Repair " & f.Suffix
        b.Click("btnApplyChanges", lines)
        b.Click("btnSaveAsDraft", Fields("cbosalesPerson", f.Seller, "cboShipTo", "Ship " & f.Suffix, "cboBillTo", "Bill " & f.Suffix, "txtCustomerRefNo", "CR" & f.Suffix))
        Assert.Contains("Record Successfully Saved!", Alerts(b))

        OpenFromList(b, "Sales/InvoiceListForm.aspx", CStr(Header("invoiceh", f.Customer, "draftNo")))
        ' Comparing against a one-element array checks both that exactly one line came back and
        ' that it kept its description.
        Assert.Equal({"Repair " & f.Suffix}, GridFields(b, "gvList", "txtDescription").Select(Function(n) b.FormFields()(n)))
    End Sub

    <Fact>
    Public Sub ARInvoice_PostingRefusesAWarehouseWithoutStock()
        Dim f As New Fixture
        ' A second warehouse in which ItemA has a row but 0 on hand.
        Dim depot = InventoryTests.NewWarehouse()
        Db.Execute("insert into itembranch (brcode, itemcode, warehouse, onHand, isComitted, onOrder) values ('000', @p0, @p1, 0, 0, 0)", f.ItemA, depot)
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/InvoiceListForm.aspx", f)
        ' The same item is added twice, once from each warehouse, giving two lines; only the depot
        ' line lacks stock.
        For Each warehouse In {"WHSEMAIN", depot}
            b.Click("btnSearchItem", Fields("txtSearchItem", f.ItemA, "cboWarehouse", warehouse))
            b.Click("btnSelect", Fields(GridFields(b, "gvItemList", "chkRow")(0), "on"))
        Next
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
        b.Click("btnPost", Fields("cbosalesPerson", f.Seller, "cboShipTo", "Ship " & f.Suffix, "txtCustomerRefNo", "CR" & f.Suffix))
        ' No Open invoice exists, and neither warehouse's stock moved, so the whole posting was
        ' refused rather than just the empty line.
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from invoiceh where customercode = @p0 and status = 'Open'", f.Customer)))
        Assert.Equal(100.0, f.Stock(f.ItemA))
        Assert.Equal(0.0, CDbl(Db.Scalar("select onHand from itembranch where itemcode = @p0 and warehouse = @p1", f.ItemA, depot)))
    End Sub

    <Fact>
    Public Sub ARInvoice_CopiedFromSalesOrderWithDownPaymentClosesBoth()
        ' a backslash in the customer's code finds its down payment and is posted as typed
        Dim f As New Fixture("C\")
        ' The sales order is numbered "SO" plus the suffix.
        Dim order = f.SalesDocument("salesorderh", "salesorderl", "SO")
        ' one of the three B is delivered already, so the invoice takes the other two, at 2 x 50 with their tax
        Db.Execute("update salesorderl set openQty = 2 where transno = @p0 and itemcd = @p1", order, f.ItemB)
        ' The fixture's paid down payment of 100 is what the invoice applies below.
        Dim dp = f.DownPayment()
        ' Only a session logged in with CopyFromSOinARI 'Y' offers the copy-from-sales-order
        ' button.
        Dim b = CopyFromSOBrowser()
        NewDocument(b, "Sales/InvoiceListForm.aspx", f)
        b.Click("btnCopyFromSO")
        ' The customer's only sales order is the first row.
        b.PostBack("gvCopyFromSO", "Select$0")
        Assert.Equal("Based From: " & order, b.Text("txtRemarks"))
        ' Both order lines still have open quantity, so both are copied.
        Assert.Equal(2, GridFields(b, "gvList", "txtItemQty").Count)

        ' Exactly one down payment is listed: the fixture's, found for a customer code containing
        ' a backslash.
        Dim dpRow = GridFields(b, "gridDP", "chkDPRow")
        Assert.Single(dpRow)
        b.Click("btnApplyDp", Fields(dpRow(0), "on"))
        ' The open lines are 2 x 100 + 2 x 50 = 300 VAT-inclusive. Applying the 100 down payment
        ' leaves 200 due.
        Assert.Equal("100.00", b.Text("txtDownPayment"))
        Assert.Equal("200.00", b.Text("txtTotalPaymentDue"))
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
        b.Click("btnPost", Fields("cbosalesPerson", f.Seller, "cboShipTo", "Ship " & f.Suffix))
        Assert.Contains("Record Successfully Saved!", Alerts(b))

        Dim transNo = CStr(Header("invoiceh", f.Customer, "transNo"))
        Assert.Equal(200D, CDec(Header("invoiceh", f.Customer, "totalPaymentDue")))
        ' invoicedp links the down payment to the posted invoice.
        Assert.Equal(transNo, CStr(Db.Scalar("select invtransNo from invoicedp where dptransNo = @p0", dp)))
        ' Applying the whole 100 closes the down payment. Invoicing all open quantity closes the
        ' order and brings its open quantities to 0.
        Assert.Equal("Closed", CStr(Db.Scalar("select status from ardownpaymentinvoiceh where transNo = @p0", dp)))
        Assert.Equal("Closed", CStr(Db.Scalar("select status from salesorderh where transNo = @p0", order)))
        Assert.Equal(0D, CDec(Db.Scalar("select sum(openQty) from salesorderl where transno = @p0", order)))
        ' Only A is checked: 2 of its 100 units left the warehouse.
        Assert.Equal(98.0, f.Stock(f.ItemA))

        ' the posted invoice offers its print layouts, which print it
        OpenFromList(b, "Sales/InvoiceListForm.aspx", transNo)
        ' Takes the report link with any layout number for this transNo. The "amp;" is optional
        ' because the href may be HTML-encoded.
        Dim print = Regex.Match(b.Html, "\.\./Reports/(PrintReportForm\.aspx\?m=39&(amp;)?l=\d+&(amp;)?t=" & transNo & ")").Groups(1).Value
        Assert.NotEqual("", print)
        ' The link is decoded before the request. "%PDF" is the signature that begins every PDF
        ' file.
        Assert.StartsWith("%PDF", b.Get("Reports/" & Net.WebUtility.HtmlDecode(print)))
    End Sub

    <Fact>
    Public Sub ARInvoice_CopiedFromChosenDeliveryLinesLeavesStockAlone()
        Dim f As New Fixture
        ' Passing serNo makes each delivery line store its item code in that column.
        Dim delivery = f.SalesDocument("deliveryh", "deliveryl", "DL", ", serNo")
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/InvoiceListForm.aspx", f)
        ' Copy From opens the delivery lines, each with a chkDelLine checkbox whose value
        ' identifies the line.
        b.Click("btnCopyFrom")
        Dim lines = Regex.Matches(b.Html, "class=""chkDelLine"" value='([^']*)'").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
        Assert.Equal(2, lines.Count)
        ' hdnSelected takes every chosen value followed by "@"; for example, two lines x and y
        ' give "x@y@".
        b.Click("btnChoose", Fields("hdnSelected", String.Join("", lines.Select(Function(l) l & "@"))))
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
        b.Click("btnPost", Fields("cbosalesPerson", f.Seller))
        Assert.Contains("Record Successfully Saved!", Alerts(b))

        Assert.Equal("Open", CStr(Header("invoiceh", f.Customer, "status")))
        ' The invoice lines record that they are based on a delivery (DEL) with its number.
        Assert.Equal("DEL", CStr(Db.Scalar("select basedFrom from invoicel where basedTransNo = @p0 limit 1", delivery)))
        Assert.Equal("Closed", CStr(Db.Scalar("select status from deliveryh where transNo = @p0", delivery)))
        ' The delivery was inserted directly without moving stock, and the invoice copied from it
        ' leaves both items at 100 as well.
        Assert.Equal(100.0, f.Stock(f.ItemA))
        Assert.Equal(100.0, f.Stock(f.ItemB))
    End Sub

    <Fact>
    Public Sub ARInvoice_CopiedFromDeliveryCarriesTheCustomersWithholdingFlag()
        Dim f As New Fixture
        f.SalesDocument("deliveryh", "deliveryl", "DT", ", serNo")
        ' The customer's wTCode is set after the delivery exists but before its lines are copied,
        ' so the page reads it at copy time.
        Db.Execute("update customer set wTCode = 'WC' where code = @p0", f.Customer)
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/InvoiceListForm.aspx", f)
        b.Click("btnCopyFrom")
        Dim lines = Regex.Matches(b.Html, "class=""chkDelLine"" value='([^']*)'").Cast(Of Match)().Select(Function(m) m.Groups(1).Value)
        b.Click("btnChoose", Fields("hdnSelected", String.Join("", lines.Select(Function(l) l & "@"))))
        ' 312.5 is the net of the 350 VAT-inclusive lines, shown without two-decimal formatting.
        ' Because the customer now has a wTCode, the lines count as liable without any per-line
        ' choice.
        Assert.Equal("312.5", b.Text("txtWTaxLiableNet"))
    End Sub

    <Fact>
    Public Sub ARInvoiceAndLayaway_BookTheDownPaymentAmountApplied()
        ' Each page gets a new fixture and a new user, so the two passes share no customer, order
        ' or down payment.
        For Each list In {"Sales/InvoiceListForm.aspx", "Sales/LayawayListForm.aspx"}
            Dim f As New Fixture
            f.SalesDocument("salesorderh", "salesorderl", "SD")
            f.DownPayment()
            Dim b = NewUserBrowser()
            NewDocument(b, list, f)
            ' The lay-away page lists the down payment only after a sales order is copied; the
            ' invoice page lists it directly.
            If list.Contains("Layaway") Then
                b.Click("btnCopyFrom")
                b.PostBack("gvCopyFrom", "Select$0")
            End If
            ' Posting 40 in the amount field applies 40 of the 100 available, and the total shows
            ' the amount typed rather than the whole down payment.
            b.Click("btnApplyDp", Fields(GridFields(b, "gridDP", "chkDPRow")(0), "on", GridFields(b, "gridDP", "txtDPPrice")(0), "40"))
            Assert.Equal("40.00", b.Text("txtDownPayment"))
        Next
    End Sub

    <Fact>
    Public Sub ARInvoice_DraftNeedsTheCollectionReceiptNumber()
        Dim f As New Fixture
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/InvoiceListForm.aspx", f)
        AddItems(b, f)
        ' Saving before Apply Changes is refused first.
        b.Click("btnSaveAsDraft")
        Assert.Contains("Kindly click the Apply Changes button before posting.", Alerts(b))
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "1", "1"))
        ' This save omits txtCustomerRefNo, which the other draft saves post, and it is refused
        ' with the collection receipt message.
        b.Click("btnSaveAsDraft", Fields("cbosalesPerson", f.Seller, "cboShipTo", "Ship " & f.Suffix))
        Assert.Contains("Please enter Collection Receipt No.", Alerts(b))
        ' Neither refused save wrote a header for the customer.
        Assert.Null(Header("invoiceh", f.Customer, "status"))
    End Sub

    <Fact>
    Public Sub ARInvoice_WithholdingTaxAndWarrantyKeptOnPosting()
        Dim f As New Fixture
        Dim delivery = f.SalesDocument("deliveryh", "deliveryl", "DW", ", serNo")
        Dim wt = "W" & f.Suffix
        ' A 2% withholding tax, effective from a day before now and active, is assigned to this
        ' customer through bptax with type 'C'.
        Db.Execute("insert into withholdingtax (wtcode, WtName, Rate, category, BaseType, effecDate, isActive, account) values (@p0, @p1, 2, 'I', 'N', now() - interval 1 day, 1, '2100')", wt, "EWT " & wt)
        Db.Execute("insert into bptax (bpType, code, wtCode) values ('C', @p0, @p1)", f.Customer, wt)
        Dim warranty = "WARR" & f.Suffix
        Db.Execute("insert into contracttemplate (TmpltName, Description, isActive) values (@p0, @p0, 1)", warranty)
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/InvoiceListForm.aspx", f)
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")

        ' warranty of the first line, picked from the search
        b.Click("btnSearchWarranty", Fields("txtRow", "0", "txtSearchWarranty", warranty))
        b.PostBack("gvWarranty", "Select$0")
        Assert.Equal(warranty, b.FormFields()(GridFields(b, "gvList", "txtWarranty")(0)))
        Dim lines = LineFields(b, "txtItemQty")
        ' Every line's withholding flag is set to "Y", so the whole 312.5 net is liable.
        For Each name In GridFields(b, "gvList", "cboGvWtax")
            lines(name) = "Y"
        Next
        b.Click("btnApplyChanges", lines)
        Assert.Equal("312.5", b.Text("txtWTaxLiableNet"))

        b.Click("btnSearchWTax")
        b.Click("btnSelectWTax", Fields(GridFields(b, "gvWTaxList", "chkRow")(0), "on"))
        ' 2% of 312.50 is 6.25.
        Assert.Equal("6.25", b.Text("txtWtaxAmount"))
        b.Click("btnApplyWTAdd")
        ' Adding the withholding reduces the amount due: 350 - 6.25 = 343.75.
        Assert.Equal("343.75", b.Text("txtTotalPaymentDue"))
        b.Click("btnPost", Fields("cbosalesPerson", f.Seller, "cboShipTo", "Ship " & f.Suffix))
        Assert.Contains("Record Successfully Saved!", Alerts(b))

        Dim transNo = CStr(Header("invoiceh", f.Customer, "transNo"))
        ' The header, the invoicewtax row and the first line's warranty all survive posting.
        Assert.Equal(6.25D, CDec(Header("invoiceh", f.Customer, "wtaxamount")))
        Assert.Equal(343.75D, CDec(Header("invoiceh", f.Customer, "totalPaymentDue")))
        Assert.Equal(312.5D, CDec(Header("invoiceh", f.Customer, "totalBeforeDiscount")))
        Assert.Equal(6.25D, CDec(Db.Scalar("select wtamntSC from invoicewtax where transNo = @p0 and wtcode = @p1", transNo, wt)))
        Assert.Equal(warranty, CStr(Db.Scalar("select WarrntTmpl from invoicel where transno = @p0 and itemcd = @p1", transNo, f.ItemA)))
    End Sub

    <Fact>
    Public Sub ARInvoice_PostingWithAnApprovalTemplateSendsItForApproval()
        Dim f As New Fixture
        f.SalesDocument("deliveryh", "deliveryl", "DA", ", serNo")
        Dim user As String = Nothing
        Dim b = NewUserBrowser(user)
        ' Template for object type 39, the type the alert notification's fromModuleID is checked
        ' against below.
        Db.Execute("insert into apptemp (name, objType, isActive) values (@p0, 39, 1)", "A/R invoice " & user)
        ' max(wtmCode) is taken as the template just inserted.
        Dim wtm = CInt(Db.Scalar("select max(wtmCode) from apptemp"))
        ' The test user is the originator, the single stage S1 needs one approval, and the
        ' approver is the user 'manager'.
        Db.Execute("insert into apptemp1 (WtmCode, UserID) select @p0, userid from users where usercd = @p1", wtm, user)
        Db.Execute("insert into apptemp2 (wtmCode, wstcode, sortID, MaxReqr, MaxRejReqr) values (@p0, 'S1', 1, 1, 1)", wtm)
        Db.Execute("insert into apptemp3 (wtmCode, wstCode, UserID) select @p0, 'S1', userid from users where usercd = 'manager'", wtm)
        NewDocument(b, "Sales/InvoiceListForm.aspx", f)
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
        b.Click("btnPost", Fields("cbosalesPerson", f.Seller, "cboShipTo", "Ship " & f.Suffix))
        ' The function's own definition is removed first, so what remains proves the page actually
        ' calls ShowForApproval().
        Assert.Contains("ShowForApproval();", Regex.Replace(b.Html, "function ShowForApproval\(\)", ""))
        ' Posting under a template writes nothing until it is sent for approval.
        Assert.Null(Header("invoiceh", f.Customer, "status"))

        ' Sending for approval saves a draft with approvalStat 1 and a notification to 'manager'
        ' under the draft number.
        b.Click("btnForApproval", Fields("txtApprovalRemarks", "please approve"))
        Assert.Equal("Pending", Label(b, "lblApprovalStatus"))
        Dim draftNo = CStr(Header("invoiceh", f.Customer, "draftNo"))
        Assert.Equal("Draft", CStr(Header("invoiceh", f.Customer, "status")))
        Assert.Equal(1, CInt(Header("invoiceh", f.Customer, "approvalStat")))
        Assert.Equal("manager", CStr(Db.Scalar("select toUserCd from alertnotification where transNo = @p0 and fromModuleID = 39", draftNo)))
    End Sub
#End Region

#Region "A/R reserve invoice and lay-away"
    <Fact>
    Public Sub ARReserveInvoice_CopiedFromSalesOrderWithDownPaymentPostedThenCancelledByManager()
        Dim f As New Fixture
        Dim order = f.SalesDocument("salesorderh", "salesorderl", "SR")
        Dim dp = f.DownPayment()
        Dim b As New Browser
        ' Cancelling is done as 'manager'; that user's password is its code.
        b.Login("manager", "manager")
        NewDocument(b, "Sales/ARReserveInvoiceListForm.aspx", f)
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")
        Assert.Equal(2, GridFields(b, "gvList", "txtItemQty").Count)
        ' The one listed down payment of 100 is applied in full.
        b.Click("btnApplyDp", Fields(GridFields(b, "gridDP", "chkDPRow")(0), "on"))
        Assert.Equal("100.00", b.Text("txtDownPayment"))
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        Dim transNo = CStr(Header("invoiceh", f.Customer, "transNo"))
        Assert.Equal("A/R Reserve Invoice", CStr(Header("invoiceh", f.Customer, "invType")))
        Assert.Equal(100D, CDec(Header("invoiceh", f.Customer, "downpayment")))
        ' 350 with its VAT: 312.50 before it
        Assert.Equal(312.5D, CDec(Header("invoiceh", f.Customer, "totalBeforeDiscount")))
        ' The reserve invoice uses up the down payment's remaining 100.
        Assert.Equal(0D, CDec(Db.Scalar("select remainingDP from ardownpaymentinvoiceh where transNo = @p0", dp)))
        Assert.Equal("Closed", CStr(Db.Scalar("select status from salesorderh where transNo = @p0", order)))
        ' The link's "&l=" may be plain or encoded, so it is normalised to "&amp;l=" before the
        ' check.
        Assert.Contains("PrintReportForm.aspx?m=58&amp;l=", b.Html.Replace("&l=", "&amp;l="))

        OpenFromList(b, "Sales/ARReserveInvoiceListForm.aspx", transNo)
        ' Close on a posted reserve invoice cancels it. That reopens the sales order and restores
        ' its open quantities to 2 + 3 = 5.
        b.Click("btnClose")
        Assert.Contains("Cancelled Successfully", Alerts(b))
        Assert.Equal("Cancelled", CStr(Header("invoiceh", f.Customer, "status")))
        Assert.Equal("Open", CStr(Db.Scalar("select status from salesorderh where transNo = @p0", order)))
        Assert.Equal(5D, CDec(Db.Scalar("select sum(openQty) from salesorderl where transno = @p0", order)))
    End Sub

    <Fact>
    Public Sub ARReserveInvoice_CopiedLineKeepsAChangedDiscountPercent()
        Dim f As New Fixture
        Dim order = f.SalesDocument("salesorderh", "salesorderl", "SK")
        ' The order's A line starts at a 10% discount.
        Db.Execute("update salesorderl set discount = 10, discountamount = 10 where transno = @p0 and itemcd = @p1", order, f.ItemA)
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/ARReserveInvoiceListForm.aspx", f)
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")
        ' Only the first line's discount field gets "20", and A is the first line because the
        ' order's lines were added in that order.
        b.Click("btnApplyChanges", LineFields(b, "txtDiscount", "20"))
        ' 2 x 100 at 20% off, VAT inclusive
        Dim line = Db.Table("select discount, lineTotalLocal from invoicel where transno = '' and itemcd = @p0", f.ItemA).Rows(0)
        Assert.Equal(20D, CDec(line("discount")))
        ' 2 x 100 at 20% off gives 160.
        Assert.Equal(160D, CDec(line("lineTotalLocal")))
        ' kept as a draft, then saved again after Edit: 310 with its VAT is 276.79 before it
        b.Click("btnSaveAsDraft")
        ' 160 + 150 = 310 VAT-inclusive, and 310 / 1.12 = 276.79. Reading the same value after
        ' Edit and a second save shows that the 20% was not reset to the order's 10%.
        Assert.Equal(276.79D, CDec(Header("invoiceh", f.Customer, "totalBeforeDiscount")))
        b.Click("btnEdit")
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
        b.Click("btnSaveAsDraft")
        Assert.Contains("Record Successfully Updated!", Alerts(b))
        Assert.Equal(276.79D, CDec(Header("invoiceh", f.Customer, "totalBeforeDiscount")))
    End Sub

    <Fact>
    Public Sub Layaway_CopiedFromSalesOrderWithDownPaymentPosted()
        Dim f As New Fixture
        Dim order = f.SalesDocument("salesorderh", "salesorderl", "SL")
        ' one of the three B is delivered already, so the lay-away takes the other two with their tax
        Db.Execute("update salesorderl set openQty = 2 where transno = @p0 and itemcd = @p1", order, f.ItemB)
        Dim dp = f.DownPayment()
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/LayawayListForm.aspx", f)
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")
        ' the header comes from the sales order
        Assert.Equal("REF" & f.Suffix, b.Text("txtCustomerRefNo"))
        b.Click("btnApplyDp", Fields(GridFields(b, "gridDP", "chkDPRow")(0), "on"))
        Assert.Equal("200.00", b.Text("txtTotalPaymentDue"))
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
        ' A lay-away posts with a delivery date.
        b.Click("btnPost", Fields("txtDeliveryDate", TodayText()))
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        Dim transNo = CStr(Header("invoiceh", f.Customer, "transNo"))
        ' A posted lay-away is numbered "LA-000-" and typed "Lay Away" in the same invoiceh table.
        Assert.StartsWith("LA-000-", transNo)
        Assert.Equal("Lay Away", CStr(Header("invoiceh", f.Customer, "invType")))
        Assert.Equal(200D, CDec(Header("invoiceh", f.Customer, "totalPaymentDue")))
        Assert.Equal("Closed", CStr(Db.Scalar("select status from ardownpaymentinvoiceh where transNo = @p0", dp)))
        Assert.Equal("Closed", CStr(Db.Scalar("select status from salesorderh where transNo = @p0", order)))
        OpenFromList(b, "Sales/LayawayListForm.aspx", transNo)
        Assert.Contains("PrintReportForm.aspx?m=17&amp;l=", b.Html.Replace("&l=", "&amp;l="))
        ' a new document after it starts with no down payment
        b.Click("btnAddNew")
        Assert.Equal("0", b.Text("txtDownPayment"))
    End Sub

    <Fact>
    Public Sub Layaway_CopiedFromPartOfASalesOrderLeavesItOpenAndUnstamped()
        Dim f As New Fixture
        Dim order = f.SalesDocument("salesorderh", "salesorderl", "SP")
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/LayawayListForm.aspx", f)
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")
        ' Only the first line (A) is set to 1 of its 2, so the order keeps open quantity.
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "1"))
        b.Click("btnPost", Fields("txtDeliveryDate", TodayText()))
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        Assert.Equal("Open", CStr(Db.Scalar("select status from salesorderh where transNo = @p0", order)))
        ' The order row exists but its closing time is null, which Scalar returns as DBNull.
        Assert.Equal(DBNull.Value, Db.Scalar("select dtClosed from salesorderh where transNo = @p0", order))
    End Sub

    <Fact>
    Public Sub Layaway_BadQuantityOnALaterLineChangesNoLine()
        Dim f As New Fixture
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/LayawayListForm.aspx", f)
        AddItems(b, f)
        ' The first line's quantity is valid and the second's is not a number.
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "2", "x"))
        Assert.Contains("You have entered an invalid quantity for item code " & f.ItemB, Alerts(b))
        ' A's staged line keeps the quantity of 1 it had after AddItems, so the valid "2" was not
        ' saved either.
        Assert.Equal(1D, CDec(Db.Scalar("select qty from invoicel where transno = '' and itemcd = @p0", f.ItemA)))
    End Sub
#End Region

#Region "A/R down payment invoice"
    <Fact>
    Public Sub ARDownpaymentInvoice_TwoLinesAtFiftyPercentPosted()
        Dim f As New Fixture
        ' two instalments of half each
        Db.Execute("insert into paymentterms (paymentTypeCode, DueDateBasedOn, StartDays, StartMonths, NoOfInstallments, isactive) " &
                   "select 'RCV2X', 'Posting Date', 0, 0, 2, 1 from dual where not exists (select 1 from paymentterms where paymentTypeCode = 'RCV2X')")
        ' The union yields months 1 and 2, each at 50%. The guard adds the pair only when the
        ' terms have no schedule yet.
        Db.Execute("insert into paymenttermsschedule (paymentTermsCode, months, days, percentage) select 'RCV2X', m, 0, 50 from " &
                   "(select 1 as m union select 2) x where not exists (select 1 from paymenttermsschedule where paymentTermsCode = 'RCV2X')")
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/ARDownpaymentinvoicelistForm.aspx", f)
        ' Each pair holds an item code and its quantity. This page adds one item at a time through
        ' its search and Save Edit.
        For Each line In {({f.ItemA, "2"}), ({f.ItemB, "3"})}
            b.Click("btnSearchItem", Fields("txtSearchItem", line(0)))
            b.PostBack("gvItemList", "Select$0")
            Assert.Equal(line(0), b.Text("txtItemCode"))
            b.Click("btnSaveEdit", Fields("txtQty", line(1)))
        Next
        Assert.Equal(2, GridFields(b, "gvList", "txtItemQty").Count)
        ' Applying a down payment percentage is refused until Apply Changes has run.
        b.Click("btnApplyDP", Fields("txtDownPaymentPercent", "50"))
        Assert.Contains("Kindly click the Apply Changes first before applying a downpayment.", Alerts(b))
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
        Assert.Equal("350.00", b.Text("txtTotalPaymentDue"))
        ' 150 is outside the accepted 1 to 100.
        b.Click("btnApplyDP", Fields("txtDownPaymentPercent", "150"))
        Assert.Contains("Please enter a value from 1 to 100 for DPM %", Alerts(b))
        b.Click("btnApplyDP", Fields("txtDownPaymentPercent", "50"))
        ' 50% of 350 is 175, which both becomes the down payment and replaces the amount due.
        Assert.Equal("175.00", b.Text("txtDownPayment"))
        Assert.Equal("175.00", b.Text("txtTotalPaymentDue"))
        b.Click("btnPost", Fields("txtDeliveryDate", TodayText(), "cboShipTo", "Ship " & f.Suffix, "cboPaymentTerms", "RCV2X"))
        Assert.Contains("Record Successfully Saved!", Alerts(b))

        Dim transNo = CStr(Header("ardownpaymentinvoiceh", f.Customer, "transNo"))
        Assert.Equal("Open", CStr(Header("ardownpaymentinvoiceh", f.Customer, "status")))
        Assert.Equal(175D, CDec(Header("ardownpaymentinvoiceh", f.Customer, "totalPaymentDue")))
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from ardownpaymentinvoicel where transno = @p0", transNo)))
        ' The RCV2X terms split 175 into two instalments of 50%, so the second is labelled "2 of
        ' 2" and due 87.5.
        Dim schedule = Db.Table("select sched, amountDue from ardownpaymentinvoiceschedule where transNo = @p0 order by sched", transNo)
        Assert.Equal(2, schedule.Rows.Count)
        Assert.Equal("2 of 2", CStr(schedule.Rows(1)("sched")))
        Assert.Equal(87.5D, CDec(schedule.Rows(1)("amountDue")))
        OpenFromList(b, "Sales/ARDownpaymentinvoicelistForm.aspx", transNo)
        Assert.Contains("PrintReportForm.aspx?m=16&amp;l=", b.Html.Replace("&l=", "&amp;l="))
    End Sub

    <Fact>
    Public Sub ARDownpaymentInvoice_DraftEditedWithANewLineKeepsTheEdit()
        Dim f As New Fixture
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/ARDownpaymentinvoicelistForm.aspx", f)
        ' The first pass saves a new draft and reopens it for Edit; the second adds B and saves
        ' again, changing the remarks.
        For Each item In {f.ItemA, f.ItemB}
            b.Click("btnSearchItem", Fields("txtSearchItem", item))
            b.PostBack("gvItemList", "Select$0")
            b.Click("btnSaveEdit", Fields("txtQty", "1"))
            b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
            b.Click("btnApplyDP", Fields("txtDownPaymentPercent", "50"))
            b.Click("btnSaveAsDraft", Fields("txtDeliveryDate", TodayText(), "cboShipTo", "Ship " & f.Suffix, "txtRemarks", "Saved with " & item))
            Assert.Contains("Record Successfully " & If(item = f.ItemA, "Saved!", "Updated!"), Alerts(b))
            If item = f.ItemA Then
                OpenFromList(b, "Sales/ARDownpaymentinvoicelistForm.aspx", CStr(Header("ardownpaymentinvoiceh", f.Customer, "draftNo")))
                b.Click("btnEdit")
            End If
        Next
        Dim draftNo = CStr(Header("ardownpaymentinvoiceh", f.Customer, "draftNo"))
        ' The remarks are those of the second save, and the draft holds both lines.
        Assert.Equal("Saved with " & f.ItemB, CStr(Header("ardownpaymentinvoiceh", f.Customer, "remarks")))
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from ardownpaymentinvoicel where transno = @p0", draftNo)))
    End Sub
#End Region

#Region "A/R credit memo and sales return"
    ''' <summary>The memo (350) settles the invoice whole, or, once 150 of it is paid, its balance of 200;
    ''' either way the invoice ends fully paid.</summary>
    <Theory>
    <InlineData(0)>
    <InlineData(150)>
    Public Sub ARCreditMemo_CopiedFromInvoiceClosesItAndRestocks(paid As Integer)
        ' The paid case is set directly on the invoice: 150 paid leaves a balance of 350 - 150 =
        ' 200.
        Dim f As New Fixture
        Dim invoice = f.SalesDocument("invoiceh", "invoicel", "IV", ", serNo")
        Db.Execute("update invoiceh set amountPaid = @p1, amountBalance = 350 - @p1 where transNo = @p0", invoice, paid)
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/ARCreditMemoListForm.aspx", f)
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")
        Assert.Equal(2, GridFields(b, "gvList", "txtItemQty").Count)
        ' Both invoice lines are taken at their full quantities of 2 and 3.
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alerts(b))

        Dim transNo = CStr(Header("arcreditmemoh", f.Customer, "transNo"))
        Assert.StartsWith("ARCM-000-", transNo)
        Assert.Equal(350D, CDec(Header("arcreditmemoh", f.Customer, "totalPaymentDue")))
        ' Whatever was paid, the invoice ends Closed with amountPaid 350.
        Assert.Equal("Closed", CStr(Db.Scalar("select status from invoiceh where transNo = @p0", invoice)))
        Assert.Equal(350D, CDec(Db.Scalar("select amountPaid from invoiceh where transNo = @p0", invoice)))
        ' A memo copied from the invoice brings the goods back: 100 + 2 and 100 + 3.
        Assert.Equal(102.0, f.Stock(f.ItemA))
        Assert.Equal(103.0, f.Stock(f.ItemB))
        OpenFromList(b, "Sales/ARCreditMemoListForm.aspx", transNo)
        Assert.Contains("PrintReportForm.aspx?m=60&amp;l=", b.Html.Replace("&l=", "&amp;l="))
    End Sub

    <Fact>
    Public Sub ARCreditMemo_CopiedFromReturnClosesItWithoutRestocking()
        Dim f As New Fixture
        Dim ret = "RT" & f.Suffix
        ' The return mirrors the fixture's two-line document: 350 due, 312.5 before tax and 37.5
        ' tax, with its own number as the customer reference.
        Db.Execute("insert into returnh (transNo, brcode, customercode, status, transDate, deliveryDate, documentDate, docType, paymentTerms, currencyCode, exchangeRate, " &
                   "customerRefNo, totalBeforeDiscount, discount, freight, tax, salesPerson, totalPaymentDue, remarks, dtAdded) " &
                   "values (@p0, '000', @p1, 'Open', now(), now(), now(), 'Item', @p2, 'PHP', 1, @p0, 312.5, 0, 0, 37.5, @p3, 350, '', now())", ret, f.Customer, f.Terms, f.Seller)
        For i = 0 To 1
            ' The lines match the fixture's: A quantity 2 at 100 with 21.428571 tax, and B
            ' quantity 3 at 50 with 16.071429 tax.
            Db.Execute("insert into returnl (transno, brcode, itemcd, itemnm, qty, openQty, UoMCode, unitPrice, currencyCode, exchangeRate, lnstatus, wrhse, discount, " &
                       "inventoryUOM, ItemsPerUnit, taxCode, taxAmount, lineTotalLocal, lineCurrency, lineTotalForeign, bomID, bomClass, vatinc, dtAdded, serNo) " &
                       "values (@p0, '000', @p1, @p1, @p2, @p2, 'PC', @p3, 'PHP', 1, 'POSTED', 'WHSEMAIN', 0, 'PC', '1', @p4, @p5, @p6, 'PHP', @p6, '0', 'FG', 'Y', now() + interval @p7 second, @p1)",
                       ret, If(i = 0, f.ItemA, f.ItemB), If(i = 0, 2, 3), If(i = 0, 100, 50), f.Tax, If(i = 0, 21.428571, 16.071429), If(i = 0, 200, 150), i)
        Next
        ' the return line's serials: one active, one deactivated, and another module's row under the same number and line id
        Db.Execute("insert into serialtrans (LID, fromModule, transNo, itemcode, serialNo, qty, remqty, isActive, dtAdded) " &
                   "select dellID, m, @p0, @p1, concat(m, a, @p2), 1, 1, a, now() from returnl, (select 'RETURN' m, 1 a union all select 'RETURN', 0 union all select 'DEL', 1) s " &
                   "where transno = @p0 and itemcd = @p1", ret, f.ItemA, f.Suffix)
        Dim user As String = Nothing
        Dim b = NewUserBrowser(user)
        NewDocument(b, "Sales/ARCreditMemoListForm.aspx", f)
        b.Click("btnCopyFromReturn")
        b.PostBack("gvCopyFromReturn", "Select$0")
        Assert.Equal(2, GridFields(b, "gvList", "txtItemQty").Count)
        ' Copying brings over only the active RETURN serial, so the user's ARCM serials join to
        ' exactly "RETURN1" plus the suffix.
        Assert.Equal("RETURN1" & f.Suffix, CStr(Db.Scalar("select group_concat(serialNo) from serialtrans where fromModule = 'ARCM' and addedByUser = @p0", user)))
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        Assert.Equal(350D, CDec(Header("arcreditmemoh", f.Customer, "totalPaymentDue")))
        Assert.Equal("RETURN", CStr(Db.Scalar("select basedFrom from arcreditmemol where basedTransNo = @p0 limit 1", ret)))
        Assert.Equal("Closed", CStr(Db.Scalar("select status from returnh where transNo = @p0", ret)))
        ' A memo based on a return leaves stock at 100; only the return itself would move it.
        Assert.Equal(100.0, f.Stock(f.ItemA))
    End Sub

    <Fact>
    Public Sub ARCreditMemo_SerialsCreatedAutomaticallyComeBackInStock()
        Dim f As New Fixture
        ' Only A is managed by serial.
        Db.Execute("update item set manageItemBy = 'SERIAL' where itmcode = @p0", f.ItemA)
        For Each n In {"001", "002"}
            ' serials the customer bought
            Db.Execute("insert into osri (brcode, itemcode, serialNo, qty, remQty, status, warehouseCode, dtAdded) values ('000', @p0, @p1, 1, 0, 1, 'WHSEMAIN', now())", f.ItemA, "CM" & f.Suffix & n)
        Next
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/ARCreditMemoListForm.aspx", f)
        AddItems(b, f)
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "2", "3"))
        ' The first item code cell shows which row A sits on. The pattern expects the codes as A
        ' or B followed by eight hex characters. If the first cell is A, the row is 0; otherwise
        ' it is 1.
        Dim row = If(Regex.Matches(b.Html, "<td>([AB][0-9A-F]{8})</td>")(0).Groups(1).Value = f.ItemA, 0, 1)
        ' The line's serial link shares the quantity field's name apart from its last part, so
        ' replacing the id gives its postback target.
        b.PostBack(GridFields(b, "gvList", "txtItemQty")(row).Replace("txtItemQty", "lnkSerial"), "")
        Assert.Equal(f.ItemA, b.Text("txtItemCodePop"))
        ' A non-numeric number part is refused with the message asserted next.
        b.Click("btnAutoCreate", Fields("txtString", "CM" & f.Suffix, "txtNumber", "x"))
        Assert.Equal("Auto Add Failed! Please enter a valid numeric combination for the numeric section.", b.Text("lblSerialPopStat"))
        ' Starting at "001" for a quantity of 2 creates "001" and "002", the serials the customer
        ' bought.
        b.Click("btnAutoCreate", Fields("txtString", "CM" & f.Suffix, "txtNumber", "001"))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alerts(b))

        Dim transNo = CStr(Header("arcreditmemoh", f.Customer, "transNo"))
        ' Both serials are recorded against the memo, both osri rows have changed from status 1 to
        ' 0, and A's stock is 100 + 2.
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from serialtrans where itemcode = @p0 and transNo = @p1 and fromModule = 'ARCM'", f.ItemA, transNo)))
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from osri where itemcode = @p0 and status = 0", f.ItemA)))
        Assert.Equal(102.0, f.Stock(f.ItemA))
    End Sub

    <Fact>
    Public Sub SalesReturn_CopiedFromDeliveryBringsStockBack()
        Dim f As New Fixture
        Dim delivery = f.SalesDocument("deliveryh", "deliveryl", "RD", ", serNo")
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/newreturnlistForm.aspx", f)
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")
        Assert.Equal(2, GridFields(b, "gvList", "txtItemQty").Count)
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty"))
        b.Click("btnPost")
        ' A return cannot post without a return type.
        Assert.Contains("Please select return type.", Alerts(b))
        b.Click("btnPost", Fields("cboReturnType", "Return"))
        Assert.Contains("Record Successfully Saved!", Alerts(b))

        Dim transNo = CStr(Header("returnh", f.Customer, "transNo"))
        Assert.StartsWith("RET-000-", transNo)
        Assert.Equal("Closed", CStr(Db.Scalar("select status from deliveryh where transNo = @p0", delivery)))
        ' The return brings stock back: 100 + 2 for A and 100 + 3 for B.
        Assert.Equal(102.0, f.Stock(f.ItemA))
        Assert.Equal(103.0, f.Stock(f.ItemB))
        Assert.Contains("PrintReportForm.aspx?m=36&amp;l=", b.Html.Replace("&l=", "&amp;l="))
    End Sub

    <Fact>
    Public Sub SalesReturn_DraftWithADiscountThenPostedKeepsTheTotalBeforeDiscount()
        Dim f As New Fixture
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/newreturnlistForm.aspx", f)
        AddItems(b, f)
        ' The plain "txtDiscount" key is the header field rather than a grid field, and 10 is
        ' posted to it.
        Dim lines = LineFields(b, "txtItemQty", "2", "2")
        lines("txtDiscount") = "10"
        b.Click("btnApplyChanges", lines)
        ' The lines total 2 x 100 + 2 x 50 = 300. With 12% tax that is 336, and the amount due is
        ' 10 less, 326.
        Assert.Equal("326.00", b.Text("txtTotalPaymentDue"))
        b.Click("btnSaveAsDraft", Fields("cboReturnType", "Return"))
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        Dim draftNo = CStr(Header("returnh", f.Customer, "draftNo"))
        ' the lines' totals with their 12% tax
        Assert.Equal(336D, CDec(Header("returnh", f.Customer, "totalBeforeDiscount")))

        ' Posting the reopened draft must keep both 336 and 326.
        OpenFromList(b, "Sales/newreturnlistForm.aspx", draftNo)
        b.Click("btnPost", Fields("cboReturnType", "Return"))
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        Assert.StartsWith("RET-000-", CStr(Header("returnh", f.Customer, "transNo")))
        Assert.Equal(336D, CDec(Header("returnh", f.Customer, "totalBeforeDiscount")))
        Assert.Equal(326D, CDec(Header("returnh", f.Customer, "totalPaymentDue")))
    End Sub

    <Fact>
    Public Sub SalesReturn_SerialsCreatedAutomaticallyAndViewedAfterPosting()
        Dim f As New Fixture
        Db.Execute("update item set manageItemBy = 'SERIAL' where itmcode = @p0", f.ItemA)
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/newreturnlistForm.aspx", f)
        AddItems(b, f)
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "2", "3"))
        Dim row = If(Regex.Matches(b.Html, "<td>([AB][0-9A-F]{8})</td>")(0).Groups(1).Value = f.ItemA, 0, 1)
        b.PostBack(GridFields(b, "gvList", "txtItemQty")(row).Replace("txtItemQty", "lnkSerial"), "")
        Assert.Equal(f.ItemA, b.Text("txtItemCodePop"))
        b.Click("btnAutoCreate", Fields("txtString", "SN" & f.Suffix, "txtNumber", "001"))
        ' Before posting, the two new serials are staged for the return module.
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from serialtrans where itemcode = @p0 and fromModule = 'RETURN'", f.ItemA)))
        b.Click("btnPost", Fields("cboReturnType", "Return"))
        Assert.Contains("Record Successfully Saved!", Alerts(b))

        Dim transNo = CStr(Header("returnh", f.Customer, "transNo"))
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from serialtrans where itemcode = @p0 and transNo = @p1", f.ItemA, transNo)))
        ' Posting puts both serials back in WHSEMAIN with status 0, and A's stock becomes 100 + 2.
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from osri where itemcode = @p0 and status = 0 and warehouseCode = 'WHSEMAIN'", f.ItemA)))
        Assert.Equal(102.0, f.Stock(f.ItemA))

        ' a line whose unit holds two: its View link counts the two serials as one unit
        Db.Execute("update returnl set ItemsPerUnit = '2' where transno = @p0 and itemcd = @p1", transNo, f.ItemA)
        OpenFromList(b, "Sales/newreturnlistForm.aspx", transNo)
        ' The page encodes apostrophes as &#39;, and the captured names are in row order, so the
        ' same row index picks A's link.
        Dim links = Regex.Matches(b.Html, "__doPostBack\(&#39;([^&]*\$lnkViewSerial)&#39;").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
        b.PostBack(links(row), "")
        Assert.Contains("SN" & f.Suffix & "001", b.Html)
        Assert.Contains("SN" & f.Suffix & "002", b.Html)
        ' Two serials at two per unit count as 2 / 2 = 1 unit.
        Assert.Equal("1.000000", Label(b, "lblTotalSelected"))
    End Sub
#End Region

End Class
