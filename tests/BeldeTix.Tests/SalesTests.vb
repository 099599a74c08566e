Imports System.Collections.Generic
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Sales documents from the menu's list pages: quotation, order, order tagging, delivery, dispatch,
''' pick and pack with its pick lists, the return and the sales opportunity. Customers, items with stock and price
''' lists come from the test's own SQL.
''' </summary>
Public Class SalesTests

#Region "Helpers"
    ''' <summary>A new head-office user of role 1, logged in: the lines it stages and the lists it sees are its own.</summary>
    Private Shared Function NewUserBrowser(Optional ByRef user As String = Nothing) As Browser
        ' The user code is lowercased before it is stored and used to log in, so the user row, the
        ' login name and the ByRef value handed back all match exactly. Callers that pass a
        ' variable get the code back for their own queries. Callers that omit it get only the
        ' browser.
        user = Code("s").ToLower()
        ' The row makes an active, non-admin head-office user of branch '000' with role 1. Its
        ' default warehouse is WHSEMAIN, the warehouse every fixture item is stocked in. The
        ' password goes through the database's aes_encrypt, so the login below can check it.
        Db.Execute("insert into users (usercd, usernm, brcode, departmentCode, roleID, inactive, admin, pswrd, defaultWarehouse) " &
                   "values (@p0, @p1, '000', 'ADMIN', 1, 0, 0, aes_encrypt('pw1', 'YOUR_ENCRYPTION_KEY'), 'WHSEMAIN')", user, "User " & user)
        Dim b As New Browser
        ' Logging in at once means every test and helper receives a browser that is already inside
        ' the application, with a session of its own.
        b.Login(user, "pw1")
        Return b
    End Function

    ''' <summary>
    ''' A customer on 12% output VAT, its own price list and payment terms, a sales employee and ship-to
    ''' and bill-to addresses; and its items (50 in stock in WHSEMAIN) priced in that list.
    ''' </summary>
    Private Class Fixture
        ''' <summary>
        ''' Customer code of this fixture. The customer name, the price list name and both addresses
        ''' are built from it, and so are the item names below. Searching by this code therefore
        ''' finds both the customer and, through their names, its items.
        ''' </summary>
        Public Customer As String
        ''' <summary>
        ''' Item codes in the order the prices were passed, so Items(i) is the item priced at
        ''' prices(i).
        ''' </summary>
        Public Items As New List(Of String)

        ''' <summary>
        ''' Each element of prices adds one item. An empty array, as the sort and opportunity tests
        ''' pass, yields a customer with no items. manageBy goes straight into the item's
        ''' manageItemBy, e.g. "Serial" for the serial-number delivery test.
        ''' </summary>
        Public Sub New(prices() As Double, Optional manageBy As String = "None")
            Customer = Code("C")
            ' The tax group, sales employee and payment terms are shared by every fixture. Each
            ' insert therefore selects from dual only when the code is absent: the first fixture
            ' creates the row, and later ones reuse it instead of adding a duplicate.
            Db.Execute("insert into taxgroup (code, name, rate, category, isactive) select 'OV12', 'Output VAT 12', 12, 'O', 1 from dual " &
                       "where not exists (select 1 from taxgroup where code = 'OV12')")
            Db.Execute("insert into salesemp (sempcd, sempnm, inactive, brcode) select 'SALES7', 'Sales Seven', 0, '000' from dual " &
                       "where not exists (select 1 from salesemp where sempcd = 'SALES7')")
            Db.Execute("insert into paymentterms (paymentTypeCode, DueDateBasedOn, StartDays, StartMonths, NoOfInstallments, isactive) select 'NOW7', 'Document Date', 0, 0, 1, 1 from dual " &
                       "where not exists (select 1 from paymentterms where paymentTypeCode = 'NOW7')")
            ' The new list number is one above the highest existing one, or 1 on an empty table,
            ' and is computed inside the same statement. It is then read back by the list's name,
            ' which carries the customer code, rather than assumed.
            Db.Execute("insert into pricelist (listname, listnum, isactive) select @p0, ifnull(max(listnum), 0) + 1, 1 from pricelist", "L" & Customer)
            Dim listnum = CInt(Db.Scalar("select listnum from pricelist where listname = @p0", "L" & Customer))
            ' The customer is VAT status 'L' on OV12 and bills in PHP. Its group fields are blank
            ' and every discount and discount base is zero, so no automatic discount line appears
            ' unless a test sets one, as the group-discount test does.
            Db.Execute("insert into customer (code, customerName, isActive, ECVatGroup, VatStatus, listnum, paymentTerms, currencyCode, slpcode, groupCode, " &
                       "BPGroup1, BPGroup2, BPGroup3, BPGroup4, BPGroup5, BPGroup6, BPGroup7, BPGroup8, U_Disc1, U_Disc2, U_Disc3, U_Disc4, " &
                       "U_Discbase1, U_Discbase2, U_Discbase3, U_Discbase4, u_cost_center, U_ShipToAddress, U_BillToAddress) " &
                       "values (@p0, @p1, 1, 'OV12', 'L', @p2, @p3, 'PHP', @p4, '', '', '', '', '', '', '', '', '', 0, 0, 0, 0, 0, 0, 0, 0, 0, @p5, @p6)",
                       Customer, "Customer " & Customer, listnum, "NOW7", "SALES7", "Ship " & Customer, "Bill " & Customer)
            ' The same ship-to and bill-to texts the customer row names are also stored as address
            ' rows, 'S' for ship-to and 'B' for bill-to.
            Db.Execute("insert into customeraddress (CardCode, AdresType, Address) values (@p0, 'S', @p1), (@p0, 'B', @p2)", Customer, "Ship " & Customer, "Bill " & Customer)
            For i = 0 To prices.Length - 1
                Dim item = Code("SI")
                ' Each item is a sale, purchase and inventory item in PC units, one per sales
                ' unit, and not a sales BOM. Its name holds the customer code, which is what an
                ' item search for that code matches. The 50 on hand agrees with the branch row
                ' below.
                Db.Execute("insert into item (itmcode, itmnme, itemnm, salesItem, purchaseItem, invntitem, isActive, itemType, manageItemBy, inventoryUoM, salesUOM, " &
                           "numinsales, UgpEntry, itmsgrpcod, bomID, isSalesBom, onHand, isComitted, onOrder, dtadded) " &
                           "values (@p0, @p1, @p1, 1, 1, 1, 1, 'Items', @p2, 'PC', 'PC', 1, '-1', '100', '0', 0, 50, 0, 0, now())", item, "Item " & Customer & " " & i, manageBy)
                ' The price row ties the item to this customer's list by both name and number, for
                ' branch '000', so the customer's documents pick up prices(i).
                Db.Execute("insert into prclst (brcode, itemcode, listname, pricelist, price) values ('000', @p0, @p1, @p2, @p3)", item, "L" & Customer, listnum, prices(i))
                ' Stock is also held per warehouse. The delivery, return and pick tests count down
                ' from these 50 on hand, with nothing committed, on order or set aside for
                ' picking.
                Db.Execute("insert into itembranch (brcode, itemcode, warehouse, onHand, isComitted, onOrder, forPick, stat) values ('000', @p0, 'WHSEMAIN', 50, 0, 0, 0, 1)", item)
                Items.Add(item)
            Next
        End Sub
    End Class

    ''' <summary>The names of the line grid's fields ending in <paramref name="id"/>.</summary>
    Private Shared Function GridFields(b As Browser, grid As String, id As String) As List(Of String)
        Dim names As New List(Of String)
        ' Controls inside a grid row post under names like container$gvList$ctl02$txtItemQty, one
        ' per row. The pattern keeps every name whose last part matches id. grid and id are
        ' spliced into the regex unescaped, so id may itself be a pattern. Names come back in page
        ' order.
        For Each m As Match In Regex.Matches(b.Html, "name=""([^""]*\$" & grid & "\$ctl\d+\$" & id & ")""")
            names.Add(m.Groups(1).Value)
        Next
        ' An empty list means the grid has no rows or no such column. Assert.Single and the Count
        ' checks in the tests depend on this.
        Return names
    End Function

    ''' <summary>Every line of the grid gets <paramref name="value"/> in <paramref name="id"/>; active dimensions get a cost centre.</summary>
    Private Shared Function LineFields(b As Browser, id As String, value As String) As Dictionary(Of String, String)
        ' Keys are full posted field names. A caller can therefore add header fields to the same
        ' dictionary before clicking, as the freight and VAT-inclusive tests do.
        Dim f As New Dictionary(Of String, String)
        For Each n In GridFields(b, "gvList", id)
            f(n) = value
        Next
        ' The \d? suffix matches the cost-centre column with no digit or with one digit, e.g.
        ' txtOcrCode and txtOcrCode2. Every dimension column rendered on a line gets CC1; columns
        ' the page does not render get nothing.
        For Each n In GridFields(b, "gvList", "txtOcrCode\d?")
            f(n) = "CC1"
        Next
        Return f
    End Function

    ''' <summary>From a list page's Create New: choose the customer in its search pop-up.</summary>
    Private Shared Sub NewDocument(b As Browser, listPage As String, customer As String)
        ' The flow starts from the list page, because its Create New button opens the blank form
        ' the rest of the steps fill.
        b.Get(listPage)
        b.Click("btnNewBranch")
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", customer))
        ' Select$0 takes the first row of the customer search. That row is this customer as long
        ' as its code matches no other customer, and the assert below stops the test early if it
        ' does not.
        b.PostBack("gvCustomerList", "Select$0")
        Assert.Equal(customer, b.Text("txtCustomerCode"))
    End Sub

    ''' <summary>A quotation or order of the fixture's customer with all its items, quantity <paramref name="qty"/> each, lines applied.</summary>
    Private Shared Sub NewDocumentWithItems(b As Browser, listPage As String, fx As Fixture, qty As String)
        NewDocument(b, listPage, fx.Customer)
        ' Searching items by the customer code finds the fixture's items because each item's name
        ' contains that code.
        b.Click("btnSearchItem", Fields("txtSearchItem", fx.Customer))
        Dim f As New Dictionary(Of String, String)
        ' Ticking every row's checkbox with "on", the value a browser posts for a checked box,
        ' selects all found items in one click.
        For Each n In GridFields(b, "gvItemList", "chkRow")
            f(n) = "on"
        Next
        ' Fails early if the search missed a fixture item or returned another one, before any line
        ' is staged.
        Assert.Equal(fx.Items.Count, f.Count)
        b.Click("btnSelect", f)
        ' Quantities typed into the grid reach the staged lines only through Apply Changes.
        ' Posting without it is refused, as OrderIsRefusedWithoutCustomerOrUnappliedLines shows.
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", qty))
    End Sub

    Private Shared Function Alert(b As Browser) As String
        ' Reads the first AlertMessage('title', 'text') call in the page and returns "title |
        ' text". When the page shows no alert it returns an empty string, so an Assert.Contains on
        ' an expected message fails rather than throws.
        Dim m = Regex.Match(b.Html, "AlertMessage\('([^']*)', '([^']*)'\)")
        Return If(m.Success, m.Groups(1).Value & " | " & m.Groups(2).Value, "")
    End Function

    Private Shared Function Value(sql As String, ParamArray values() As Object) As String
        ' Convert.ToString turns a null or DBNull result into an empty string. Decimal columns
        ' keep their scale, which is why the expected amounts read like "450.000000".
        Return Convert.ToString(Db.Scalar(sql, values))
    End Function

    ''' <summary>An order of two items (100 and 50, 3 each) posted by a new user; returns its number.</summary>
    Private Shared Function PostedOrder(b As Browser, fx As Fixture) As String
        ' With prices 100 and 50 at quantity 3, the order is 300 + 150 = 450 VAT-inclusive.
        NewDocumentWithItems(b, "Sales/SalesOrderListForm.aspx", fx, "3")
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alert(b))
        ' The order is found by its customer and Open status. Each test makes a new fixture
        ' customer, so one posted order is expected.
        Return Value("select transNo from salesorderh where customercode = @p0 and status = 'Open'", fx.Customer)
    End Function
#End Region

#Region "Sales quotation"
    <Fact>
    Public Sub QuotationOfTwoItemsIsPostedAndListedWithItsPrint()
        Dim fx As New Fixture({100, 50})
        Dim b = NewUserBrowser()
        NewDocumentWithItems(b, "Sales/SalesQuotationListForm.aspx", fx, "3")
        ' 300 + 150 VAT-inclusive: 401.79 net, 48.21 tax
        Assert.Equal("450.00", b.Text("txtTotalPaymentDue"))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alert(b))

        ' The document number is prefixed with the document type and the branch code '000'.
        Dim sq = Value("select transNo from salesquotationh where customercode = @p0", fx.Customer)
        Assert.StartsWith("SQ-000-", sq)
        Assert.Equal("450.000000", Value("select totalPaymentDue from salesquotationh where transNo = @p0", sq))
        ' The header's total before discount holds the net amount, not the 450 payment due.
        Assert.Equal("401.790000", Value("select totalBeforeDiscount from salesquotationh where transNo = @p0", sq))
        ' Both lines keep their full quantity of 3 open after posting, since nothing has been
        ' copied from them yet.
        Assert.Equal("2", Value("select count(*) from salesquotationl where transNo = @p0 and openQty = 3", sq))

        b.Get("Sales/SalesQuotationListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", sq))
        ' The search by number leaves one row, so Select$0 opens this quotation.
        b.PostBack("gvList", "Select$0")
        Assert.Contains("SalesQuotationForm.aspx?id=" & sq, b.Url)
        Assert.Contains(fx.Items(1), b.Html)
        ' The print link is matched with either a raw or an HTML-encoded ampersand, since the page
        ' may render it either way.
        Assert.Matches("PrintReportForm\.aspx\?m=33&(amp;)?l=\d+&(amp;)?t=" & sq, b.Html)
        ' posted again after Edit, it keeps its total before discount
        b.Click("btnEdit")
        ' Edit reopens the lines, and Apply Changes must be clicked again before the repost is
        ' accepted.
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "3"))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alert(b))
        Assert.Equal("401.790000", Value("select totalBeforeDiscount from salesquotationh where transNo = @p0", sq))
    End Sub

    <Fact>
    Public Sub QuotationCopiedFromAnotherTakesItsOpenLinesAndTheOtherIsClosedLater()
        ' Prices 80 and 20 at quantity 2 give 160 + 40 = 200.
        Dim fx As New Fixture({80, 20})
        Dim b = NewUserBrowser()
        NewDocumentWithItems(b, "Sales/SalesQuotationListForm.aspx", fx, "2")
        b.Click("btnPost")
        Dim first = Value("select transNo from salesquotationh where customercode = @p0", fx.Customer)

        NewDocument(b, "Sales/SalesQuotationListForm.aspx", fx.Customer)
        ' Copy From lists the customer's documents that can be copied, and the first quotation
        ' must be among them.
        b.Click("btnCopyFrom")
        Assert.Contains(first, b.Html)
        b.PostBack("gvCopyFrom", "Select$0")
        ' Both open lines of the first quotation come over as grid lines.
        Assert.Equal(2, GridFields(b, "gvList", "txtItemQty").Count)
        ' with a freight of 10
        Dim lines = LineFields(b, "txtItemQty", "2")
        ' Freight is a header field, posted in the same request as the line quantities.
        lines("txtFreight") = "10"
        b.Click("btnApplyChanges", lines)
        b.Click("btnSaveAsDraft")
        Assert.Contains("Record Successfully Saved!", Alert(b))
        ' A draft is found by its draft number, and its lines are stored under that number in
        ' transNo, as the next assert counts.
        Dim draft = Value("select draftNo from salesquotationh where customercode = @p0 and status = 'Draft'", fx.Customer)
        Assert.StartsWith("DRAFT-SQ-", draft)
        Assert.Equal("2", Value("select count(*) from salesquotationl where transNo = @p0", draft))
        ' 200 before the freight, on the first save and on the next
        Assert.Equal("200.000000", Value("select totalBeforeDiscount from salesquotationh where draftNo = @p0", draft))
        ' The draft is reopened by its draft number in the form's id parameter.
        b.Get("Sales/SalesQuotationForm.aspx?id=" & draft)
        b.Click("btnEdit")
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "2"))
        b.Click("btnSaveAsDraft")
        ' A second save of the same draft updates it instead of creating another.
        Assert.Contains("Record Successfully Updated!", Alert(b))
        Assert.Equal("200.000000", Value("select totalBeforeDiscount from salesquotationh where draftNo = @p0", draft))

        ' the first quotation is closed from its form: its open lines drop to zero
        b.Get("Sales/SalesQuotationForm.aspx?id=" & first)
        b.Click("btnClose")
        ' btnClose opens the close pop-up and btnCloseDocument confirms it. Both are needed before
        ' the status changes.
        b.Click("btnCloseDocument")
        Assert.Equal("Closed", Value("select status from salesquotationh where transNo = @p0", first))
        Assert.Equal("0", Value("select count(*) from salesquotationl where transNo = @p0 and openQty > 0", first))
    End Sub

    <Fact>
    Public Sub QuotationInAForeignCurrencyKeepsItsLineTotalsWhenChangesAreApplied()
        Dim fx As New Fixture({100})
        ' USD is added only when absent, and the customer is switched to it, so its documents are
        ' priced in a foreign currency.
        Db.Execute("insert into currencies (currencyCode, currencyName, isactive) select 'USD', 'US Dollar', 1 from dual where not exists (select 1 from currencies where currencyCode = 'USD')")
        Db.Execute("update customer set currencyCode = 'USD' where code = @p0", fx.Customer)
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/SalesQuotationListForm.aspx", fx.Customer)
        ' The exchange rate of 2 is posted with the item search, so the form holds it when the
        ' line is added.
        b.Click("btnSearchItem", Fields("txtSearchItem", fx.Customer, "txtExchangeRate", "2"))
        b.Click("btnSelect", Fields(GridFields(b, "gvItemList", "chkRow")(0), "on"))
        Dim line = "select concat_ws(' ', format(unitprice, 2), format(lineTotalLocal, 2), format(lineTotalForeign, 2), format(taxAmount, 2)) from salesquotationl where itemcd = @p0"
        ' 200 is the price entered in USD, and the local total is 200 / 2 = 100. The tax of 10.71
        ' is the VAT inside that local 100: 100 − 100 / 1.12 = 100 − 89.29.
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "1"))
        ' 200 VAT-inclusive at a rate of 2: the line total is the price, its local total and tax are halved
        Assert.Equal("200.00 100.00 200.00 10.71", Value(line, fx.Items(0)))
    End Sub

    <Fact>
    Public Sub QuotationOfAKitAddsItsComponentsAndKeepsTheChosenWarranty()
        Dim fx As New Fixture({100, 50})
        Dim kit = Code("K")
        ' The kit's bomID is its own code and isSalesBom is 1, which is what makes choosing it
        ' bring in the BOM rows below.
        Db.Execute("insert into item (itmcode, itmnme, salesItem, invntitem, isActive, itemType, manageItemBy, inventoryUoM, salesUOM, numinsales, UgpEntry, itmsgrpcod, bomID, isSalesBom, dtadded) " &
                   "values (@p0, @p1, 1, 1, 1, 'Items', 'None', 'PC', 'PC', 1, '-1', '100', @p0, 1, now())", kit, "Kit " & fx.Customer)
        ' Each kit holds two of the first fixture item and one of the second.
        Db.Execute("insert into bomrawmaterials (bomID, itemcode, qty, isActive, UoM) values (@p0, @p1, 2, 1, 'PC'), (@p0, @p2, 1, 1, 'PC')", kit, fx.Items(0), fx.Items(1))
        ' The warranty template is named after the kit, so the search below finds only this one.
        Db.Execute("insert into contracttemplate (TmpltName, isActive) values (@p0, 1)", "W" & kit)
        Dim user As String = Nothing
        Dim b = NewUserBrowser(user)
        NewDocument(b, "Sales/SalesQuotationListForm.aspx", fx.Customer)
        b.Click("btnSearchItem", Fields("txtSearchItem", "Kit " & fx.Customer))
        b.Click("btnSelect", Fields(GridFields(b, "gvItemList", "chkRow")(0), "on"))
        ' Three lines: the kit itself plus its two components.
        Assert.Equal(3, GridFields(b, "gvList", "txtItemQty").Count)
        ' The first component is staged with the BOM quantity of 2 per kit, before any document
        ' number exists.
        Assert.Equal("2.000000", Value("select qty from salesquotationl where transNo = '' and bomID = @p0 and itemcd = @p1", kit, fx.Items(0)))

        ' txtRow 0 tells the form which grid line the chosen warranty goes to.
        b.Click("btnSearchWarranty", Fields("txtSearchWarranty", "W" & kit, "txtRow", "0"))
        b.PostBack("gvWarranty", "Select$0")
        ' The first line's warranty field shows the template right after selection, before the
        ' lines are applied.
        Assert.Equal("W" & kit, b.FormFields()(GridFields(b, "gvList", "txtWarranty")(0)))
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "1"))
        ' After Apply Changes the template is stored on the kit's staged line, found by the user
        ' code that NewUserBrowser handed back.
        Assert.Equal("W" & kit, Value("select WarrntTmpl from salesquotationl where transNo = '' and itemcd = @p0 and usercd = @p1", kit, user))
    End Sub

    <Fact>
    Public Sub QuotationLineTakesAnItemsWarrantyWithAnApostrophe()
        Dim fx As New Fixture({100})
        ' The item carries a warranty template with an apostrophe in its name. Selecting the item
        ' must copy that name into the staged line unchanged.
        Db.Execute("update item set WarrntTmpl = @p1 where itmcode = @p0", fx.Items(0), "Owner's Care")
        Dim user As String = Nothing
        Dim b = NewUserBrowser(user)
        NewDocument(b, "Sales/SalesQuotationListForm.aspx", fx.Customer)
        b.Click("btnSearchItem", Fields("txtSearchItem", fx.Customer))
        b.Click("btnSelect", Fields(GridFields(b, "gvItemList", "chkRow")(0), "on"))
        Assert.Equal("Owner's Care", Value("select WarrntTmpl from salesquotationl where transNo = '' and itemcd = @p0 and usercd = @p1", fx.Items(0), user))
    End Sub

    <Fact>
    Public Sub QuotationItemSearchLeavesOutDeletedItems()
        Dim fx As New Fixture({100, 50})
        ' Setting isActive to 0 marks the second item deleted, so the search must leave it out
        ' while the first still appears.
        Db.Execute("update item set isActive = 0 where itmcode = @p0", fx.Items(1))
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/SalesQuotationListForm.aspx", fx.Customer)
        b.Click("btnSearchItem", Fields("txtSearchItem", fx.Customer))
        Assert.Contains(fx.Items(0), b.Html)
        Assert.DoesNotContain(fx.Items(1), b.Html)
    End Sub

    <Fact>
    Public Sub QuotationListSortsByTheClickedColumn()
        ' Fixtures with empty price arrays give two customers and no items; only customers are
        ' needed here.
        Dim fx1 As New Fixture({}), fx2 As New Fixture({})
        Dim user As String = Nothing
        Dim b = NewUserBrowser(user)
        ' the later customer name gets the lower number, so the list's own order shows it last
        Dim later = If(String.Compare(fx1.Customer, fx2.Customer) > 0, fx1.Customer, fx2.Customer)
        Dim earlier = If(later = fx1.Customer, fx2.Customer, fx1.Customer)
        ' Two headers are inserted directly, both added by this user. The later customer's gets
        ' the -1 number and the earlier customer's gets -2. Since customer names are "Customer "
        ' plus the code, comparing codes orders the names the same way.
        Db.Execute("insert into salesquotationh (transNo, brcode, status, customercode, addedByUser, transDate, totalPaymentDue) " &
                   "values (@p0, '000', 'Open', @p1, @p4, curdate(), 0), (@p2, '000', 'Open', @p3, @p4, curdate(), 0)",
                   "SQS-" & later & "-1", later, "SQS-" & later & "-2", earlier, user)
        b.Get("Sales/SalesQuotationListForm.aspx")
        ' the first sort is descending
        b.PostBack("gvList", "Sort$customer")
        ' After a descending sort by customer, the later customer's row comes first, so Select$0
        ' must open the -1 quotation.
        b.PostBack("gvList", "Select$0")
        Assert.Contains("id=SQS-" & later & "-1", b.Url)
    End Sub
#End Region

#Region "Sales order"
    <Fact>
    Public Sub OrderCopiedFromQuotationIsPostedCommitsStockAndClosesTheQuotation()
        Dim fx As New Fixture({100, 50})
        Dim b = NewUserBrowser()
        NewDocumentWithItems(b, "Sales/SalesQuotationListForm.aspx", fx, "3")
        b.Click("btnPost")
        Dim sq = Value("select transNo from salesquotationh where customercode = @p0", fx.Customer)

        NewDocument(b, "Sales/SalesOrderListForm.aspx", fx.Customer)
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")
        ' The order's remarks record the quotation it was copied from.
        Assert.Equal("Based From: " & sq, b.Text("txtRemarks"))
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "3"))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alert(b))

        Dim so = Value("select transNo from salesorderh where customercode = @p0", fx.Customer)
        Assert.StartsWith("SO-000-", so)
        ' 450 with its VAT: 401.79 before it
        Assert.Equal("401.790000", Value("select totalBeforeDiscount from salesorderh where transNo = @p0", so))
        ' Each copied line links back to the quotation through basedFrom 'SQ' and the quotation's
        ' number.
        Assert.Equal("2", Value("select count(*) from salesorderl where transNo = @p0 and basedFrom = 'SQ' and basedTransNo = @p1", so, sq))
        For Each item In fx.Items
            ' Posting commits 3 of each item in WHSEMAIN. The fixture started with nothing
            ' committed, so the committed count equals the ordered quantity.
            Assert.Equal("3.000000", Value("select isComitted from itembranch where itemcode = @p0 and warehouse = 'WHSEMAIN'", item))
        Next
        ' All quotation lines were copied in full, so the quotation closes when the order is
        ' posted.
        Assert.Equal("Closed", Value("select status from salesquotationh where transNo = @p0", sq))
        ' the Print dropdown's layout opens the order as a PDF
        Dim print = Regex.Match(b.Html, "(PrintReportForm\.aspx\?m=34&(amp;)?l=\d+&(amp;)?t=" & so & ")")
        Assert.True(print.Success)
        ' HtmlDecode turns &amp; back into & so the link can be requested as a URL. The reply must
        ' be a PDF, which begins with %PDF.
        Assert.StartsWith("%PDF", b.Get("Reports/" & WebUtility.HtmlDecode(print.Groups(1).Value)))
    End Sub

    <Fact>
    Public Sub OrderCopiesOnlyTheChosenQuotationLines()
        Dim fx As New Fixture({100, 50})
        Dim b = NewUserBrowser()
        NewDocumentWithItems(b, "Sales/SalesQuotationListForm.aspx", fx, "4")
        b.Click("btnPost")
        Dim sq = Value("select transNo from salesquotationh where customercode = @p0", fx.Customer)
        ' The line ID of the second item's quotation line, needed to name that line in the
        ' chosen-lines field.
        Dim line = Value("select sqlID from salesquotationl where transNo = @p0 and itemcd = @p1", sq, fx.Items(1))

        NewDocument(b, "Sales/SalesOrderListForm.aspx", fx.Customer)
        b.Click("btnCopyFrom")
        ' hdnSelected carries the chosen lines as transNo|item|qty|lineID, each ended by @. With
        ' one entry, only the second item is copied.
        b.Click("btnChoose", Fields("hdnSelected", sq & "|" & fx.Items(1) & "|4|" & line & "@"))
        Assert.Equal(1, GridFields(b, "gvList", "txtItemQty").Count)
        Assert.Contains(fx.Items(1), b.Html)
        Assert.DoesNotContain(fx.Items(0), b.Html)
    End Sub

    <Fact>
    Public Sub OrderDraftWithDiscountIsPostedFromTheListAndClosedReleasingStock()
        Dim fx As New Fixture({100, 50})
        Dim b = NewUserBrowser()
        ' 2 × 100 + 2 × 50 = 300 gross, and 300 / 1.12 = 267.86 net. The discount is 10% of that
        ' net, 26.79, not 10% of the gross.
        NewDocumentWithItems(b, "Sales/SalesOrderListForm.aspx", fx, "2")
        ' 10% of the net 267.86 before discount
        b.Click("txtDiscountPercentage", Fields("txtDiscountPercentage", "10"))
        Assert.Equal("26.79", b.Text("txtDiscount"))
        b.Click("btnSaveAsDraft")
        Dim draft = Value("select draftNo from salesorderh where customercode = @p0", fx.Customer)
        Assert.StartsWith("DRAFT-SO-", draft)
        ' A draft commits no stock; the first item's committed quantity stays at zero.
        Assert.Equal("0.000000", Value("select isComitted from itembranch where itemcode = @p0", fx.Items(0)))
        Assert.Equal("267.860000", Value("select totalBeforeDiscount from salesorderh where draftNo = @p0", draft))
        ' saved again after Edit, it keeps its total before discount
        b.Click("btnEdit")
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "2"))
        b.Click("btnSaveAsDraft")
        Assert.Contains("Record Successfully Updated!", Alert(b))
        Assert.Equal("267.860000", Value("select totalBeforeDiscount from salesorderh where draftNo = @p0", draft))
        ' the second line sold in pairs
        Db.Execute("update salesorderl set ItemsPerUnit = 2 where transNo = @p0 and itemcd = @p1", draft, fx.Items(1))

        b.Get("Sales/SalesOrderListForm.aspx")
        Assert.Contains(draft, b.Html)
        b.Click("btnSearch", Fields("txtSearch", draft))
        b.PostBack("gvList", "Select$0")
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alert(b))
        ' Posting the draft gives it a document number while it keeps its draft number, so it can
        ' be found by both.
        Dim so = Value("select transNo from salesorderh where draftNo = @p0 and status = 'Open'", draft)
        Assert.StartsWith("SO-000-", so)
        Assert.Equal("10.000000", Value("select discountPercentage from salesorderh where transNo = @p0", so))
        Assert.Equal("267.860000", Value("select totalBeforeDiscount from salesorderh where transNo = @p0", so))
        Assert.Equal("4.000000", Value("select isComitted from itembranch where itemcode = @p0", fx.Items(1)))

        b.Click("btnClose")
        ' The close pop-up offers one reason dropdown per order line.
        Assert.Equal(2, GridFields(b, "gvCloseDocumentList", "cboGvReason").Count)
        ' each line is released from its own warehouse, whatever the header's list shows
        b.Click("btnCloseDocument", Fields("cboWarehouse", "0"))
        Assert.Contains("SalesOrderListForm.aspx", b.Url)
        Assert.Equal("Closed", Value("select status from salesorderh where transNo = @p0", so))
        ' group_concat(distinct ...) yields one value only when every line has the same closed
        ' reason.
        Assert.Equal("Cancelled", Value("select group_concat(distinct closedReason) from salesorderl where transNo = @p0", so))
        ' Closing releases the 4 committed units of the second item back to zero.
        Assert.Equal("0.000000", Value("select isComitted from itembranch where itemcode = @p0", fx.Items(1)))
    End Sub

    <Fact>
    Public Sub OrderGroupDiscountOfALineNotVatInclusiveIsTakenOffItsNet()
        Dim fx As New Fixture({100})
        Dim user As String = Nothing
        Dim b = NewUserBrowser(user)
        Dim disc = Code("SD")
        ' The discount item is neither a purchase nor an inventory item and has no stock. It
        ' serves only as the line the group discount adds.
        Db.Execute("insert into item (itmcode, itmnme, itemnm, salesItem, purchaseItem, invntitem, isActive, itemType, manageItemBy, inventoryUoM, salesUOM, " &
                   "numinsales, UgpEntry, itmsgrpcod, bomID, isSalesBom, onHand, isComitted, onOrder, dtadded) " &
                   "values (@p0, @p1, @p1, 1, 0, 0, 1, 'Items', 'None', 'PC', 'PC', 1, '-1', '100', '0', 0, 0, 0, 0, now())", disc, "Discount " & disc)
        ' The customer's first group names the discount item by its name, with a 10% discount on a
        ' GROSS base.
        Db.Execute("update customer set BPGroup1 = @p1, U_Disc1 = 10, U_Discbase1 = 'GROSS' where code = @p0", fx.Customer, "Discount " & disc)
        NewDocument(b, "Sales/SalesOrderListForm.aspx", fx.Customer)
        b.Click("btnSearchItem", Fields("txtSearchItem", fx.Customer))
        b.Click("btnSelect", Fields(GridFields(b, "gvItemList", "chkRow")(0), "on"))
        Dim f = LineFields(b, "txtItemQty", "1")
        ' Setting the line's VAT-inclusive choice to N makes the price of 100 a net price. The
        ' precision argument of 2 in the assert below rounds both values to two decimals before
        ' comparing.
        f(GridFields(b, "gvList", "cboVATInc")(0)) = "N"
        b.Click("btnApplyChanges", f)
        ' 10% of the net 100, not of the 112 that holds its VAT
        Assert.Equal(10.0, CDbl(Value("select unitprice from salesorderl where itemcd = @p0 and usercd = @p1", disc, user)), 2)
    End Sub

    <Fact>
    Public Sub OrderListIsExportedForExcel()
        Dim fx As New Fixture({100})
        Dim b = NewUserBrowser()
        Dim so = PostedOrder(b, fx)
        b.Get("Sales/SalesOrderListForm.aspx")
        ' Extract renders the list as an HTML table under a Sales Order List heading, the shape
        ' the asserts look for.
        b.Click("btnExtract")
        Assert.Contains("<h2>Sales Order List</h2>", b.Html)
        Assert.Contains("<td>" & so & "</td>", b.Html)
        Assert.Contains("<td>Customer " & fx.Customer & "</td>", b.Html)
    End Sub

    <Fact>
    Public Sub OrderIsRefusedWithoutCustomerOrUnappliedLines()
        Dim b = NewUserBrowser()
        b.Get("Sales/SalesOrderListForm.aspx")
        b.Click("btnNewBranch")
        ' The form is blank, with no customer and no lines, so Apply Changes has nothing to apply.
        b.Click("btnApplyChanges")
        Assert.Contains("Kindly add an item before applying any changes.", Alert(b))
        ' Apply Changes is still pending
        b.Click("btnPost")
        Assert.Contains("Kindly click the Apply Changes button before posting.", Alert(b))
    End Sub

    <Fact>
    Public Sub OrderWhoseLinesWereRemovedInAnotherWindowIsNotPostedEmpty()
        Dim fx As New Fixture({100})
        Dim user As String = Nothing
        Dim b = NewUserBrowser(user)
        NewDocumentWithItems(b, "Sales/SalesOrderListForm.aspx", fx, "1")
        ' a new order opened in the same user's second window removes the unsaved lines
        Dim other As New Browser
        other.Login(user, "pw1")
        other.Get("Sales/SalesOrderListForm.aspx")
        other.Click("btnNewBranch")
        b.Click("btnPost")
        Assert.Contains("Please enter an item.", Alert(b))
        ' The refused post leaves no order header for the customer.
        Assert.Equal("0", Value("select count(*) from salesorderh where customercode = @p0", fx.Customer))
    End Sub

    <Fact>
    Public Sub HeaderKeptByThePageMethodComesBackOnTheNewForm()
        Dim b = NewUserBrowser()
        b.Get("Sales/SalesOrderListForm.aspx")
        b.Click("btnNewBranch")
        ' The page method is called with a JSON body outside the normal postback. It keeps the
        ' header values, which the empty-id form below reads back.
        Dim answer = b.Json("Sales/SalesOrderForm.aspx/SaveSessionWeb",
            "{""DeliveryDate"":""01/20/2026"",""DocumentDate"":""01/10/2026"",""CustomerCode"":"""",""CustomerName"":"""",""paymentTerms"":"""",""CustomerRefNo"":""REF-77"",""Discount"":""0"",""Freight"":""5"",""Tax"":""0"",""salesPerson"":"""",""Remarks"":""rush""}")
        Assert.Contains("Saved", answer)
        b.Get("Sales/SalesOrderForm.aspx?id=")
        Assert.Equal("REF-77", b.Text("txtCustomerRefNo"))
        Assert.Equal("01/20/2026", b.Text("txtDeliveryDate"))
        Assert.Equal("rush", b.Text("txtRemarks"))
    End Sub

    <Fact>
    Public Sub OrderOfAUserUnderApprovalIsSentAsPendingDraft()
        Dim fx As New Fixture({100})
        Dim user As String = Nothing
        Dim b = NewUserBrowser(user)
        ' The approval tables link users by their numeric user ID, not by user code.
        Dim userid = CInt(Db.Scalar("select userid from users where usercd = @p0", user))
        Db.Execute("insert into apptemp (name, objType, isActive) values (@p0, 34, 1)", "Orders of " & user)
        ' The template just inserted is taken to be the one with the highest code.
        Dim wtm = CInt(Db.Scalar("select max(wtmCode) from apptemp"))
        Db.Execute("insert into apptemp1 (UserID, WtmCode) values (@p0, @p1)", userid, wtm)
        ' One stage, S1, which needs one approval and one rejection to decide.
        Db.Execute("insert into apptemp2 (sortID, wstcode, wtmCode, MaxReqr, MaxRejReqr) values (1, 'S1', @p0, 1, 1)", wtm)
        ' The stage's approver is the user whose code is manager, the recipient the notification
        ' assert below looks for.
        Db.Execute("insert into apptemp3 (wtmCode, wstCode, UserID) values (@p0, 'S1', (select userid from users where usercd = 'manager'))", wtm)

        NewDocumentWithItems(b, "Sales/SalesOrderListForm.aspx", fx, "1")
        b.Click("btnPost")
        ' Instead of posting, the page renders the script that opens the approval pop-up.
        Assert.Contains("ShowForApproval();", b.Html)
        b.Click("btnForApproval", Fields("txtApprovalRemarks", "please approve"))
        Dim draft = Value("select draftNo from salesorderh where customercode = @p0", fx.Customer)
        Assert.Equal("Draft", Value("select status from salesorderh where draftNo = @p0", draft))
        ' The order stays a draft, with its approval status set to 1.
        Assert.Equal("1", Value("select approvalStat from salesorderh where draftNo = @p0", draft))
        ' The remarks typed in the pop-up become the text of the manager's notification for the
        ' draft.
        Assert.Equal("please approve", Value("select UserText from alertnotification where transNo = @p0 and toUserCd = 'manager'", draft))
    End Sub
#End Region

#Region "Sales order tagging"
    <Fact>
    Public Sub TaggedOrderIsMarkedForPickingAndApproversAreNotified()
        Dim fx As New Fixture({100})
        Dim b = NewUserBrowser()
        Dim so = PostedOrder(b, fx)
        Dim notified As String = Nothing
        ' Only the user row is needed, so the returned browser is discarded. The next insert links
        ' that user to template code 0.
        NewUserBrowser(notified)
        Db.Execute("insert into apptemp1 (UserID, WtmCode) select userid, 0 from users where usercd = @p0", notified)

        b.Get("Sales/SalesOrderTaggingListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", so))
        Dim pick = GridFields(b, "gvList", "cboPick")
        Assert.Single(pick)
        ' Setting the order's pick choice to Y and updating marks it for picking.
        b.Click("btnUpdate", Fields(pick(0), "Y"))
        Assert.Contains("Record(s) successfully updated", Alert(b))
        Assert.Equal("Y", Value("select U_ForPicking from salesorderh where transNo = @p0", so))
        ' The notification text is the order number followed by " - Cleared for Delivery".
        Assert.Equal(so & " - Cleared for Delivery", Value("select UserText from alertnotification where transNo = @p0 and toUserCd = @p1", so, notified))

        ' FieldName gives the posted name of the number link. A postback with an empty argument
        ' follows it to the order's form.
        b.PostBack(b.FieldName("lnkTransno"), "")
        Assert.Contains("SalesOrderForm.aspx?id=" & so, b.Html)
    End Sub

    <Fact>
    Public Sub TaggedDraftOrderIsMarkedForPicking()
        Dim fx As New Fixture({100})
        Dim b = NewUserBrowser()
        NewDocumentWithItems(b, "Sales/SalesOrderListForm.aspx", fx, "1")
        b.Click("btnSaveAsDraft")
        Dim draft = Value("select draftNo from salesorderh where customercode = @p0", fx.Customer)
        b.Get("Sales/SalesOrderTaggingListForm.aspx")
        ' A draft is searched by its draft number, and the flag below is stored on the draft's own
        ' header row.
        b.Click("btnSearch", Fields("txtSearch", draft))
        Dim pick = GridFields(b, "gvList", "cboPick")
        Assert.Single(pick)
        b.Click("btnUpdate", Fields(pick(0), "Y"))
        Assert.Equal("Y", Value("select U_ForPicking from salesorderh where draftNo = @p0", draft))
    End Sub
#End Region

#Region "Delivery"
    <Fact>
    Public Sub DeliveryCopiedFromOrderIsPostedStockFallsAndTheOrderCloses()
        Dim fx As New Fixture({100, 50})
        Dim b = NewUserBrowser()
        Dim so = PostedOrder(b, fx)
        ' one of the three of the second item is delivered already, so the delivery takes the other two, at 2 x 50 with their tax
        Db.Execute("update salesorderl set openQty = 2 where transno = @p0 and itemcd = @p1", so, fx.Items(1))
        ' Stock mirrors the one unit already delivered: 50 − 1 = 49 on hand and 2 still committed.
        Db.Execute("update itembranch set onHand = 49, isComitted = 2 where itemcode = @p0 and warehouse = 'WHSEMAIN'", fx.Items(1))

        NewDocument(b, "Sales/DeliveryListForm.aspx", fx.Customer)
        b.Click("btnCopyFrom")
        Assert.Contains(so, b.Html)
        b.PostBack("gvCopyFrom", "Select$0")
        Assert.Equal(2, GridFields(b, "gvList", "txtItemQty").Count)
        ' 3 × 100 + 2 × 50 = 400, the VAT-inclusive total of what remains open.
        Assert.Equal("400.00", b.Text("txtTotalPaymentDue"))
        ' The copied quantities are applied as they came, so no fields are posted.
        b.Click("btnApplyChanges")
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alert(b))

        Dim del = Value("select transNo from deliveryh where customercode = @p0", fx.Customer)
        Assert.StartsWith("DEL-000-", del)
        ' 400 with its VAT: 357.14 before it
        Assert.Equal("357.140000", Value("select totalBeforeDiscount from deliveryh where transNo = @p0", del))
        For Each item In fx.Items
            ' First item: 50 − 3 = 47 on hand. Second item: 49 − 2 = 47. Committed quantities fall
            ' from 3 and 2 to zero.
            Assert.Equal("47.000000", Value("select onHand from itembranch where itemcode = @p0 and warehouse = 'WHSEMAIN'", item))
            Assert.Equal("0.000000", Value("select isComitted from itembranch where itemcode = @p0 and warehouse = 'WHSEMAIN'", item))
        Next
        ' Every open quantity was delivered, so the order closes.
        Assert.Equal("Closed", Value("select status from salesorderh where transNo = @p0", so))

        b.Get("Sales/DeliveryListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", del))
        b.PostBack("gvList", "Select$0")
        Assert.Equal(del, b.Text("txtTransNo"))
        Assert.Matches("PrintReportForm\.aspx\?m=35&(amp;)?l=\d+&(amp;)?t=" & del, b.Html)
        ' only the named managers may close a delivery
        b.Click("btnClose")
        ' The test's new user is not one of the named managers, so closing is refused.
        Assert.Contains("You are not authorized to cancel this document.", Alert(b))
    End Sub

    <Fact>
    Public Sub DeliveryOfPickedItemsIsPostedAndClosedByTheManager()
        Dim fx As New Fixture({100, 50})
        ' a date and a text custom field of deliveries
        Dim shipped = Code("D"), note = Code("T")
        ' Two custom columns are added to the delivery header, named U_ plus a generated code: a
        ' datetime and a varchar(50).
        Db.Execute("alter table deliveryh add column U_" & shipped & " datetime null, add column U_" & note & " varchar(50) null")
        ' The oudf rows register the columns, one as a date and one as a 50-character text, with
        ' consecutive field IDs starting from a random number. The form renders registered columns
        ' as txtU_ fields.
        Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, notNull, isActive) values " &
                   "('deliveryh', @p1, @p0, 'Shipped', 'D', 'D', '10', 'N', 'N', 1), ('deliveryh', @p1 + 1, @p2, 'Note', 'T', 'R', '50', 'N', 'N', 1)",
                   shipped, New Random().Next(1000, 99999), note)
        ' Finally removes the registrations and drops both columns even when an assert fails, so
        ' later tests see the table unchanged.
        Try
            Dim b As New Browser
            ' The manager user is used because closing a delivery is refused for others, as the
            ' previous test shows.
            b.Login("manager", "manager")
            NewDocument(b, "Sales/DeliveryListForm.aspx", fx.Customer)
            b.Click("btnSearchItem", Fields("txtSearchItem", fx.Customer))
            Dim f As New Dictionary(Of String, String)
            For Each n In GridFields(b, "gvItemList", "chkRow")
                f(n) = "on"
            Next
            b.Click("btnSelect", f)
            b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "2"))
            ' The custom fields are posted under their txtU_ names together with the post.
            b.Click("btnPost", Fields("txtU_" & shipped, "2027-03-01", "txtU_" & note, "north wing"))
            Assert.Contains("Record Successfully Saved!", Alert(b))
            Dim del = Value("select transNo from deliveryh where customercode = @p0", fx.Customer)
            ' 50 − 2 = 48 on hand for the first item, with no order behind the delivery.
            Assert.Equal("48.000000", Value("select onHand from itembranch where itemcode = @p0", fx.Items(0)))
            Assert.Equal(New Date(2027, 3, 1), CDate(Db.Scalar("select U_" & shipped & " from deliveryh where transNo = @p0", del)))
            Assert.Equal("north wing", Value("select U_" & note & " from deliveryh where transNo = @p0", del))

            ' The manager may close the posted delivery.
            b.Click("btnClose")
            Assert.Contains("Delivery closed Successfully!", Alert(b))
            Assert.Equal("Closed", Value("select status from deliveryh where transNo = @p0", del))

            ' a second one kept as a draft keeps them too
            NewDocument(b, "Sales/DeliveryListForm.aspx", fx.Customer)
            b.Click("btnSearchItem", Fields("txtSearchItem", fx.Customer))
            ' The checkbox names are reused from the first search, which relies on the grid
            ' rendering the same rows again.
            b.Click("btnSelect", f)
            b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "1"))
            b.Click("btnSaveAsDraft", Fields("txtU_" & shipped, "2027-03-02", "txtU_" & note, "south wing"))
            Assert.Equal(New Date(2027, 3, 2), CDate(Db.Scalar("select U_" & shipped & " from deliveryh where customercode = @p0 and status = 'Draft'", fx.Customer)))
            Assert.Equal("south wing", Value("select U_" & note & " from deliveryh where customercode = @p0 and status = 'Draft'", fx.Customer))
        Finally
            Db.Execute("delete from oudf where aliasID in (@p0, @p1)", shipped, note)
            Db.Execute("alter table deliveryh drop column U_" & shipped & ", drop column U_" & note)
        End Try
    End Sub

    <Fact>
    Public Sub DeliveryCopiedFromAPaidReserveInvoiceClosesIt()
        Dim fx As New Fixture({100, 50})
        Dim inv = Code("ARR-")
        ' The reserve invoice is inserted already Paid. Its header totals 401.79 net + 48.21 tax =
        ' 450.
        Db.Execute("insert into invoiceh (transNo, brcode, customerCode, status, invType, transDate, deliveryDate, documentDate, paymentTerms, currencyCode, exchangeRate, " &
                   "docType, customerRefNo, totalBeforeDiscount, discount, freight, tax, totalPaymentDue, dtAdded) " &
                   "values (@p0, '000', @p1, 'Paid', 'A/R Reserve Invoice', curdate(), curdate(), curdate(), @p2, 'PHP', 1, 'Item', 'R1', 401.79, 0, 0, 48.21, 450, now())",
                   inv, fx.Customer, "NOW7")
        For i = 0 To 1
            ' For i = 0 the line is 3 × 100 = 300; for i = 1 it is 3 × 50 = 150. Each line has all
            ' 3 still open.
            Db.Execute("insert into invoicel (transNo, brcode, itemcd, itemnm, qty, openqty, unitprice, currencyCode, exchangeRate, wrhse, UoMCode, ItemsPerUnit, " &
                       "taxCode, taxAmount, lineTotalLocal, lineCurrency, vatinc, dtAdded) values (@p0, '000', @p1, @p1, 3, 3, @p2, 'PHP', 1, 'WHSEMAIN', 'PC', 1, 'OV12', 0, @p3, 'PHP', 'Y', now())",
                       inv, fx.Items(i), 100 / (i + 1), 300 / (i + 1))
        Next
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/DeliveryListForm.aspx", fx.Customer)
        ' Reserve invoices are copied through their own button and grid, not the order Copy From.
        b.Click("btnCopyFromARReserve")
        Assert.Contains(inv, b.Html)
        b.PostBack("gvCopyFromAR", "Select$0")
        Assert.Equal("Based From A/R Invoice: " & inv, b.Text("txtRemarks"))
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "3"))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alert(b))
        ' Delivering every open line closes the reserve invoice.
        Assert.Equal("Closed", Value("select status from invoiceh where transNo = @p0", inv))
        Assert.Equal("2", Value("select count(*) from deliveryl where basedTransNo = @p0 and basedFrom = 'A/R Reserve'", inv))
        ' 50 − 3 = 47 for the second item.
        Assert.Equal("47.000000", Value("select onHand from itembranch where itemcode = @p0", fx.Items(1)))
    End Sub

    <Fact>
    Public Sub DeliveryOfASerialItemNeedsItsSerialsChosen()
        Dim fx As New Fixture({100}, "Serial")
        Dim item = fx.Items(0)
        ' Three serials of the item are stored as available in WHSEMAIN, one unit each.
        Db.Execute("insert into osri (itemcode, serialNo, status, remqty, warehouseCode, brcode, dtAdded) values " &
                   "(@p0, @p1, '0', 1, 'WHSEMAIN', '000', now()), (@p0, @p2, '0', 1, 'WHSEMAIN', '000', now()), (@p0, @p3, '0', 1, 'WHSEMAIN', '000', now())",
                   item, "SN1" & item, "SN2" & item, "SN3" & item)
        Dim b = NewUserBrowser()
        PostedOrder(b, fx)
        NewDocument(b, "Sales/DeliveryListForm.aspx", fx.Customer)
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")
        ' Only 2 of the 3 ordered units are delivered.
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "2"))
        b.Click("btnPost")
        ' A serial-managed item is refused until its serials are chosen.
        Assert.Contains("Please enter a serial/batch no", Alert(b))

        ' Selecting the line opens the serial pop-up, listing the three available serials.
        b.PostBack("gvList", "Select$0")
        Dim boxes = GridFields(b, "gvSerial", "chkRow")
        Assert.Equal(3, boxes.Count)
        b.Click("btnAddSerialNoPop", Fields(boxes(0), "on"))
        ' One serial chosen for a quantity of 2 does not match, so the pop-up says so and adds
        ' nothing.
        Assert.Equal("Selected Qty not Equal to the qty required!", b.Text("lblSerialPopStat"))
        b.Click("btnAddSerialNoPop", Fields(boxes(0), "on", boxes(1), "on"))
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alert(b))
        Dim del = Value("select transNo from deliveryh where customercode = @p0", fx.Customer)
        ' Two serial movements are recorded against the delivery, one per chosen serial.
        Assert.Equal("2", Value("select count(*) from serialtrans where transNo = @p0 and fromModule = 'DEL' and itemCode = @p1", del, item))
        ' 50 − 2 = 48 on hand.
        Assert.Equal("48.000000", Value("select onHand from itembranch where itemcode = @p0", item))
    End Sub

    <Fact>
    Public Sub DeliveryOfOneItemOnTwoLinesBeyondItsStockIsRefused()
        Dim fx As New Fixture({100})
        Dim b = NewUserBrowser()
        NewDocument(b, "Sales/DeliveryListForm.aspx", fx.Customer)
        ' The same item is searched and added twice, giving two lines for it.
        For i = 1 To 2
            b.Click("btnSearchItem", Fields("txtSearchItem", fx.Customer))
            b.Click("btnSelect", Fields(GridFields(b, "gvItemList", "chkRow")(0), "on"))
        Next
        ' 30 + 30 of the 50 in stock: each line fits, the two together do not
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "30"))
        b.Click("btnPost")
        Assert.Contains("Posting will create a negative quantity", Alert(b))
        ' The refused post saves no header and leaves stock untouched.
        Assert.Equal("0", Value("select count(*) from deliveryh where customercode = @p0", fx.Customer))
        Assert.Equal("50.000000", Value("select onHand from itembranch where itemcode = @p0", fx.Items(0)))
    End Sub
#End Region

#Region "Dispatch"
    <Fact>
    Public Sub DispatchOfADeliveryIsPostedAndListed()
        Dim fx As New Fixture({100})
        Dim b = NewUserBrowser()
        Dim del = NewDispatchOfADelivery(b, fx)
        ' The dispatch holds one line, for the one delivery added.
        Assert.Single(GridFields(b, "gvList", "txtAmountCollected"))
        ' The amount collected is applied to that line before posting.
        b.Click("btnApplyChanges", Fields(GridFields(b, "gvList", "txtAmountCollected")(0), "336"))
        ' the plate number is required
        b.Click("btnPost", Fields("txtDriver", "Juan"))
        Assert.Contains("Please enter the plate number.", Alert(b))
        b.Click("btnPost", Fields("txtDriver", "Juan", "txtPlate", "ABC-123"))
        Assert.Contains("Record Successfully Saved!", Alert(b))

        ' Dispatch lines carry the delivery number, which leads to the dispatch's own number.
        Dim dispatch = Value("select transNo from dispatchl where deltransno = @p0", del)
        Assert.StartsWith("DIS-000-", dispatch)
        Assert.Equal("336.000000", Value("select amountCollected from dispatchl where deltransno = @p0", del))
        Assert.Equal("Open", Value("select status from dispatchh where transNo = @p0", dispatch))
        b.Get("Sales/DispatchListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", dispatch))
        Assert.Contains("ABC-123", b.Html)
    End Sub

    <Fact>
    Public Sub DispatchDraftIsPostedWithItsLines()
        Dim fx As New Fixture({100})
        Dim b = NewUserBrowser()
        Dim del = NewDispatchOfADelivery(b, fx)
        b.Click("btnApplyChanges", Fields(GridFields(b, "gvList", "txtAmountCollected")(0), "336"))
        b.Click("btnSaveAsDraft", Fields("txtDriver", "Juan", "txtPlate", "ABC-123"))
        ' Until it is posted, the dispatch line holds the draft number in transNo.
        Dim draft = Value("select transNo from dispatchl where deltransno = @p0", del)
        Assert.StartsWith("DRAFT-DIS-", draft)

        b.Get("Sales/DispatchForm.aspx?id=" & draft)
        ' The draft is opened by its number and posted without further changes.
        b.Click("btnPost")
        Assert.Contains("Record Successfully Saved!", Alert(b))
        Dim dispatch = Value("select transNo from dispatchl where deltransno = @p0", del)
        Assert.StartsWith("DIS-000-", dispatch)
        ' The posted header keeps its draft number beside the new document number.
        Assert.Equal("Open", Value("select status from dispatchh where draftNo = @p0 and transNo = @p1", draft, dispatch))
    End Sub

    ''' <summary>A delivery of 3 copied from a posted order, added to a new dispatch; returns the delivery's number.</summary>
    Private Shared Function NewDispatchOfADelivery(b As Browser, fx As Fixture) As String
        ' The fixture's items are ordered at 3 each.
        PostedOrder(b, fx)
        NewDocument(b, "Sales/DeliveryListForm.aspx", fx.Customer)
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")
        ' All 3 are delivered, so the dispatch gets a line of the full delivery.
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "3"))
        b.Click("btnPost")
        Dim del = Value("select transNo from deliveryh where customercode = @p0", fx.Customer)

        b.Get("Sales/DispatchListForm.aspx")
        b.Click("btnNewBranch")
        ' The delivery is added to the new dispatch by typing its number.
        b.Click("btnAddItemByDrNo", Fields("txtDrNo", del))
        Return del
    End Function
#End Region

#Region "Pick and pack"
    <Fact>
    Public Sub PickListIsBuiltFromOrderLinesPickedAndReleasedToADelivery()
        Dim fx As New Fixture({100, 50})
        Dim b = NewUserBrowser()
        Dim so = PostedOrder(b, fx)

        b.Get("Sales/PickNPackForm.aspx")
        ' The order is loaded into the pick grid by its number.
        b.Click("btnOK", Fields("txtSoNO", so))
        Dim other = NewUserBrowser()
        other.Get("Sales/PickNPackForm.aspx")
        ' A second user loads the same order before anything is released. That grid is the stale
        ' one used below.
        other.Click("btnOK", Fields("txtSoNO", so))
        Dim lines = GridFields(b, "gvSO", "chkItem")
        Assert.Equal(2, lines.Count)
        ' more than ordered is refused
        Dim release = GridFields(b, "gvSO", "txtReleaseQty")
        ' A release of 9 against 3 ordered is refused with a message in the page.
        b.Click("btnRelease", Fields(lines(0), "on", release(0), "9"))
        Assert.Contains("is greater than the ordered qty.", b.Html)
        ' The second line is ticked without a quantity, yet it is still released at 3, as the
        ' count below shows.
        b.Click("btnRelease", Fields(lines(0), "on", release(0), "3", lines(1), "on"))
        ' The pick list just made is taken as the highest parent ID among the order's pick lines.
        Dim id = Value("select max(parentID) from picklistl where transNo = @p0", so)
        Assert.Equal("2", Value("select count(*) from picklistl where parentID = @p0 and releasedQty = 3", id))
        ' the same line released again from a grid loaded before is not picked twice
        other.Click("btnRelease", Fields(lines(0), "on", release(0), "3"))
        Assert.Equal("1", Value("select count(*) from picklistl where transNo = @p0 and itemcode = @p1", so, fx.Items(0)))
        Assert.Equal("3.000000", Value("select pickedQty from salesorderl where transNo = @p0 and itemcd = @p1", so, fx.Items(0)))
        ' The item's quantity set aside for picking is 3, not 6.
        Assert.Equal(3.0, CDbl(Value("select forPick from itembranch where itemcode = @p0", fx.Items(0))))

        b.Get("Sales/PicklistListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", so))
        b.PostBack("gvList", "Select$0")
        Assert.Equal(id, b.Text("lblID"))
        Assert.Matches("PrintReportForm\.aspx\?m=63&(amp;)?l=\d+&(amp;)?t=" & id, b.Html)
        b.Click("btnClearAll")
        b.Click("btnPickAll")
        ' Clearing and then picking all lines marks every line picked, and Done sets the pick list
        ' to Picked.
        b.Click("btnDone")
        Assert.Equal("Picked", Value("select stat from picklisth where id = @p0", id))
        ' Releasing a picked list creates a draft delivery and closes the pick list.
        b.Click("btnRelease")
        Assert.Contains("Draft Delivery Document Successfully Created!", b.Html)
        Assert.Equal("Closed", Value("select stat from picklisth where id = @p0", id))
        Dim draft = Value("select draftNo from deliveryh where customercode = @p0 and status = 'Draft'", fx.Customer)
        Assert.StartsWith("DRAFT-DEL-", draft)
        ' Both picked lines become delivery lines.
        Assert.Equal("2", Value("select count(*) from deliveryl where transNo = @p0", draft))
    End Sub
#End Region

#Region "Return"
    <Fact>
    Public Sub ReturnCopiedFromADeliveryIsPostedAndTheStockComesBack()
        Dim fx As New Fixture({100})
        Dim b = NewUserBrowser()
        ' The delivery of 3 is made directly, without an order behind it.
        NewDocumentWithItems(b, "Sales/DeliveryListForm.aspx", fx, "3")
        b.Click("btnPost")
        Dim del = Value("select transNo from deliveryh where customercode = @p0", fx.Customer)

        NewDocument(b, "Sales/newreturnlistForm.aspx", fx.Customer)
        b.Click("btnCopyFrom")
        Assert.Contains(del, b.Html)
        b.PostBack("gvCopyFrom", "Select$0")
        Assert.Single(GridFields(b, "gvList", "txtItemQty"))
        ' 2 of the 3 delivered are returned.
        b.Click("btnApplyChanges", LineFields(b, "txtItemQty", "2"))
        ' a remark may end in a backslash
        b.Click("btnPost", Fields("cboReturnType", "Return", "txtRemarks", "Shelf A\"))
        Assert.Contains("Record Successfully Saved!", Alert(b))
        Assert.Equal("Shelf A\", Value("select remarks from returnh where customercode = @p0 and transNo like 'RET-000-%'", fx.Customer))
        ' 50 − 3 + 2 = 49 on hand.
        Assert.Equal("49.000000", Value("select onHand from itembranch where itemcode = @p0", fx.Items(0)))
        ' 3 − 2 = 1 of the delivery line is still open.
        Assert.Equal("1.000000", Value("select openQty from deliveryl where transNo = @p0", del))
    End Sub
#End Region

#Region "Sales opportunity"
    <Fact>
    Public Sub OpportunityWithAStageIsPostedAndListed()
        Dim fx As New Fixture({100})
        Dim b = NewUserBrowser()
        b.Get("Sales/SalesOpportunityListForm.aspx")
        b.Click("btnNewBranch")
        ' A name alone, without a customer, is refused with a message in the page.
        b.Click("btnPost", Fields("txtOppotunityName", "Deal"))
        Assert.Contains("Please select a customer.", b.Html)

        ' Here the customer is searched by name, not by code.
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", "Customer " & fx.Customer))
        b.PostBack("gvCustomerList", "Select$0")
        ' The predicted closing is a count and a unit, 2 Months, added to the start date to give
        ' the date checked below.
        b.Click("btnPost", Fields("txtOppotunityName", "Deal " & fx.Customer, "txtStartDate", "01/10/2026", "txtProdictedClosing", "2",
                                  "cboProdictedClosing", "Months", "txtPotentialAmount", "5000", "cboSalesEmployee", "SALES7"))
        Assert.Contains("Record Successfully Saved!", b.Html)
        Dim id = Value("select OpprId from salesopprtunity where bpCode = @p0", fx.Customer)
        Assert.Equal("03/10/2026", Value("select date_format(predictedClosingDate, '%m/%d/%Y') from salesopprtunity where OpprId = @p0", id))

        ' The stage row is given stage 1 with a 40% closing percentage and the same potential
        ' amount.
        b.Click("btnSaveEdit", Fields("txtStageStart", "01/11/2026", "cboStageSalesEmployee", "SALES7", "cboStageStage", "1",
                                      "txtStageClosingPercentage", "40", "txtStagePotentialAmount", "5000"))
        ' The page shows Lead, the name stage 1 is displayed under.
        Assert.Contains("Lead", b.Html)
        ' The stage's closing percentage is copied to the opportunity header.
        Assert.Equal("40.000000", Value("select CloPrcnt from salesopprtunity where OpprId = @p0", id))

        b.Get("Sales/SalesOpportunityListForm.aspx")
        Assert.Contains("Deal " & fx.Customer, b.Html)
    End Sub

    <Fact>
    Public Sub OpportunityWithoutAPredictedClosingIsSavedAndCanBeEdited()
        Dim fx As New Fixture({})
        Dim b = NewUserBrowser()
        b.Get("Sales/SalesOpportunityListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", "Customer " & fx.Customer))
        b.PostBack("gvCustomerList", "Select$0")
        ' No predicted closing is posted, only a name and a start date.
        b.Click("btnPost", Fields("txtOppotunityName", "Deal " & fx.Customer, "txtStartDate", "01/10/2026"))
        Assert.Contains("Record Successfully Saved!", b.Html)
        ' The closing date stays null, which ifnull turns into an empty string.
        Assert.Equal("", Value("select ifnull(predictedClosingDate, '') from salesopprtunity where bpCode = @p0", fx.Customer))
        ' The saved opportunity renders its Edit button.
        Assert.Matches("name=""[^""]*\$btnEdit""", b.Html)
    End Sub
#End Region

End Class
