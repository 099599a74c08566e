Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Payables and procurement planning from the menu's list pages: A/P reserve invoice, A/P down payment
''' invoice, A/P invoice, A/P credit memo, the annual procurement plan, the project procurement
''' management plan and the monthly consumption forecast with its "for procurement" list. The
''' purchase orders, goods receipts, paid down payments and invoices a job copies from are fixture rows
''' of the test's own SQL.
''' </summary>
Public Class PayablesTests

#Region "Helpers"
    ''' <summary>A fixture document's number: it ends in letters, so the forms' next numbers (the last six
    ''' characters read as a number) are not pushed on by it.</summary>
    Private Shared Function FixtureNo(prefix As String) As String
        Return Code(prefix) & "-FIXTR"
    End Function

    ''' <summary>A new head-office user of role 1, logged in: the lines it stages are its own.</summary>
    Private Shared Function NewUserBrowser(Optional ByRef user As String = Nothing) As Browser
        ' The login name is the code in lower case, and it goes back through the ByRef parameter
        ' so that a caller, such as the approval test, can key more rows on the same user.
        user = Code("q").ToLower()
        ' The user gets branch '000', department ADMIN and warehouse WHSEMAIN, the same values the
        ' fixture rows and the forms' assertions use. Its password is stored through aes_encrypt
        ' of the same "pw1" that the login below types.
        Db.Execute("insert into users (usercd, usernm, brcode, departmentCode, roleID, inactive, admin, pswrd, defaultWarehouse) " &
                   "values (@p0, @p1, '000', 'ADMIN', 1, 0, 0, aes_encrypt('pw1', 'YOUR_ENCRYPTION_KEY'), 'WHSEMAIN')", user, "User " & user)
        Dim b As New Browser
        ' Logging in at once means each page a test opens runs as this new user, not as the
        ' 'manager' account that the fixture rows name as their author.
        b.Login(user, "pw1")
        Return b
    End Function

    ''' <summary>A vendor on its own payment terms (30 days, or the installments given), with an input
    ''' tax group and, optionally, a withholding tax.</summary>
    Private Shared Function NewVendor(Optional installments As Integer = 1, Optional taxCode As String = "", Optional wtCode As String = "") As String
        Dim vendor = Code("V")
        ' The payment terms code is "T" plus the vendor code. The vendor row below and the fixture
        ' headers use the same code, so copied documents carry the vendor's own terms.
        Db.Execute("insert into paymentterms (paymentTypeCode, DueDateBasedOn, StartDays, StartMonths, NoOfInstallments, isactive) values (@p0, 'Posting Date', 30, 0, @p1, 1)", "T" & vendor, installments)
        ' There is one schedule row per installment, at month i, each with 100 / installments
        ' percent. With 2 installments there are two rows of 50%. The "/" operator gives a Double,
        ' so 3 installments store 33.33… each rather than a truncated 33.
        For i = 1 To installments
            Db.Execute("insert into paymenttermsschedule (paymentTermsCode, months, days, percentage) values (@p0, @p1, 0, @p2)", "T" & vendor, i, 100 / installments)
        Next
        ' The currency is fixed at PHP. The tax group and withholding code come from the optional
        ' arguments, so a vendor made without them stores empty strings in ECVatGroup and wTCode
        ' rather than null.
        Db.Execute("insert into vendor (code, vendorname, paymentTerms, currencyCode, isActive, ECVatGroup, VatStatus, wTCode) values (@p0, @p1, @p2, 'PHP', 1, @p3, '', @p4)",
                   vendor, "Vendor " & vendor, "T" & vendor, taxCode, wtCode)
        Return vendor
    End Function

    ''' <summary>A purchasable stock item named after the vendor, so that a search for the vendor's code
    ''' finds the vendor's items only.</summary>
    Private Shared Function NewItem(vendor As String, suffix As String, Optional group As String = "", Optional mainGroup As String = "") As String
        Dim item = Code("PI")
        ' Every item is purchasable, sellable and stocked, uses PC for all units with 1 per
        ' purchasing unit, and costs 25. The plan tests total from that price: 2 × 25 + 3 × 25 =
        ' 125. It holds 1 on hand, which the for-procurement check compares against. It uses bomID
        ' 0 and the given groups, which stay empty unless the forecast test passes its own.
        Db.Execute("insert into item (itmcode, itmnme, itemnm, purchaseItem, salesItem, invntitem, isActive, itemType, manageItemBy, purchasingUoM, inventoryUoM, salesUOM, " &
                   "numinbuy, bomID, unitprice, lastPurchasedPrice, onHand, isComitted, onOrder, itmsgrpcod, U_MainGroup, dtadded) " &
                   "values (@p0, @p1, @p1, 1, 1, 1, 1, 'Items', 'None', 'PC', 'PC', 'PC', 1, 0, 25, 25, 1, 0, 0, @p2, @p3, now())",
                   item, "Item " & vendor & " " & suffix, group, mainGroup)
        Return item
    End Function

    Private Shared Function NewTaxCode() As String
        Dim tax = Code("TX")
        ' The tax group uses rate 12 and category 'I'. At that rate the A/P invoice lines of 100
        ' and 200 carry 300 × 12% = 36 of tax and a total due of 336.
        Db.Execute("insert into taxgroup (code, name, rate, category, isactive) values (@p0, @p0, 12, 'I', 1)", tax)
        Return tax
    End Function

    ''' <summary>An open purchase order of the vendor: 2 of item A at 100 and 4 of item B at 50.</summary>
    Private Shared Function NewPurchaseOrder(vendor As String, itemA As String, itemB As String) As String
        Dim po = FixtureNo("PO")
        ' The header is Open, so it shows in copy-from lists. Its totals of 400 = 2 × 100 + 4 × 50
        ' match the two lines below, with no discount, freight or tax.
        Db.Execute("insert into purchaseorderh (transNo, brcode, status, transDate, deliveryDate, documentDate, vendorcode, vendorRefNo, totalBeforeDiscount, discount, freight, tax, " &
                   "totalPaymentDue, paymentTerms, doctype, currencyCode, exchangerate, dtAdded, addedByUser) " &
                   "values (@p0, '000', 'Open', now(), now(), now(), @p1, 'REF', 400, 0, 0, 0, 400, @p2, 'Item', 'PHP', 1, now(), 'manager')", po, vendor, "T" & vendor)
        ' One SQL text serves both lines. @p1 fills both serNo and itemcd, and qty and openqty
        ' both take @p3, so the whole quantity is open to copy. The line total @p5 is passed in,
        ' not computed: 2 × 100 = 200 and 4 × 50 = 200.
        Dim line = "insert into purchaseorderl (transno, brcode, usercd, serNo, itemcd, itemnm, qty, openqty, unitprice, UoMCode, wrhse, taxCode, taxAmount, lineTotalLocal, " &
                   "lineCurrency, lineTotalForeign, currencyCode, exchangeRate, discount, vatinc, dtAdded) " &
                   "values (@p0, '000', 'manager', @p1, @p1, @p2, @p3, @p3, @p4, 'PC', 'WHSEMAIN', '', 0, @p5, 'PHP', @p5, 'PHP', 1, 0, 'N', now())"
        Db.Execute(line, po, itemA, "Item A", 2, 100, 200)
        Db.Execute(line, po, itemB, "Item B", 4, 50, 200)
        Return po
    End Function

    ''' <summary>The message of the AlertMessage(message, heading) pop-up the page shows, or "".</summary>
    Private Shared Function Alert(b As Browser) As String
        ' The pattern captures the two single-quoted arguments of the pop-up call, and group 1 is
        ' the message. A page without the call yields "", so an assertion on the expected text
        ' fails by showing the difference.
        Dim m = Regex.Match(b.Html, "AlertMessage\('([^']*)', '([^']*)'\)")
        Return If(m.Success, m.Groups(1).Value, "")
    End Function

    ''' <summary>The full field names of a control in every data row of a grid, in the rows' order.</summary>
    Private Shared Function RowFields(b As Browser, grid As String, control As String) As List(Of String)
        Dim names As New List(Of String)
        ' A GridView names controls in its rows as "…$grid$ctlNN$control". This pattern matches
        ' exactly those names for the given grid and control, in the order they appear in the
        ' page.
        For Each m As Match In Regex.Matches(b.Html, "name=""([^""]*\$" & grid & "\$ctl\d+\$" & control & ")""")
            ' A name can occur more than once in the markup. Keeping it once makes the list's
            ' count equal the number of rows, which the tests assert as 2.
            If Not names.Contains(m.Groups(1).Value) Then names.Add(m.Groups(1).Value)
        Next
        Return names
    End Function

    ''' <summary>Every check box of a grid's rows, checked.</summary>
    Private Shared Function CheckAll(b As Browser, grid As String, control As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each name In RowFields(b, grid, control)
            ' "on" is the value a browser sends for a checked box that has no value attribute.
            ' Boxes left out of the dictionary are posted as unchecked.
            d(name) = "on"
        Next
        Return d
    End Function

    ''' <summary>The index of the data row of a grid that shows the text in a cell of its own.</summary>
    Private Shared Function RowIndex(b As Browser, grid As String, text As String) As Integer
        ' Takes the markup of the table whose id ends in "_" plus the grid name, up to its first
        ' closing tag. Singleline lets "." cross line breaks. If the grid is not on the page, the
        ' text is empty and the loop below finds nothing.
        Dim table = Regex.Match(b.Html, "<table[^>]*id=""[^""]*_" & grid & """.*?</table>", RegexOptions.Singleline).Value
        Dim rows = Regex.Matches(table, "<tr.*?</tr>", RegexOptions.Singleline)
        ' Row 0 is the header row, so data row i gets index i - 1, the index a "Select$" postback
        ' expects. For example, text in the third <tr> returns 1.
        For i = 1 To rows.Count - 1
            ' The text must be the whole content of an element. A document number that is only a
            ' prefix of another number therefore does not match that other row.
            If rows(i).Value.Contains(">" & text & "<") Then Return i - 1
        Next
        Return -1
    End Function

    ''' <summary>Opens a document from its list page as a user clicks its row.</summary>
    Private Shared Sub OpenFromList(b As Browser, list As String, docNo As String)
        ' The list is searched or paged first, so the row index found refers to the page the
        ' browser is showing.
        FindInList(b, list, docNo)
        Dim i = RowIndex(b, "gvList", docNo)
        ' The failure message names the document and the list, so a missing row points to the page
        ' where it was expected.
        Assert.True(i >= 0, docNo & " is not in " & list)
        ' Posting "Select$" with the index is what clicking the row sends, and it opens the
        ' document's form.
        b.PostBack("gvList", "Select$" & i)
    End Sub

    ''' <summary>Shows the list page that holds the document: searched for where the list has a search
    ''' box, else paged through.</summary>
    Private Shared Sub FindInList(b As Browser, list As String, docNo As String)
        b.Get(list)
        ' A search narrows the list to the document. Lists without a search box fall through to
        ' paging.
        If b.Html.Contains("$txtSearch""") Then b.Click("btnSearch", Fields("txtSearch", docNo))
        Dim page = 1
        ' Paging continues only while the row is missing and a link to the next page exists. The
        ' 50-page cap ends the loop when the document never appears, leaving the browser on the
        ' last page reached.
        While RowIndex(b, "gvList", docNo) < 0 AndAlso b.Html.Contains("Page$" & (page + 1)) AndAlso page < 50
            page += 1
            b.PostBack("gvList", "Page$" & page)
        End While
    End Sub

    ''' <summary>Runs the body with only the given dimension active (0: none; other tests may leave one
    ''' required), then puts the dimensions back.</summary>
    Private Shared Sub WithDimensions(active As Integer, body As Action)
        ' Snapshot of every dimension's active flag, taken before anything is changed, so that all
        ' of them can be restored.
        Dim saved = Db.Table("select dimcode, dimActive from dimension")
        ' The comparison "dimcode = @p0" evaluates to 1 for the matching dimension and 0 for each
        ' other one. A single statement therefore turns one dimension on and all the rest off.
        Db.Execute("update dimension set dimActive = (dimcode = @p0)", active)
        Try
            body()
        Finally
            ' Each saved row is written back by its code, restoring the flags exactly as they were
            ' before the body ran.
            For Each r As DataRow In saved.Rows
                Db.Execute("update dimension set dimActive = @p0 where dimcode = @p1", r("dimActive"), r("dimcode"))
            Next
        End Try
    End Sub

    Private Shared Function Num(value As Object) As Double
        ' Values are rounded to two decimals so that database decimals and doubles compare as the
        ' currency figures the assertions state, such as 400.0 or 336.0.
        Return Math.Round(CDbl(value), 2)
    End Function
#End Region

#Region "A/P reserve invoice"
    <Fact>
    Public Sub ReserveInvoice_CopiedFromPurchaseOrder_PostsPrintsAndCloses()
        ' A vendor with one installment and its purchase order of 400, whose two lines the reserve
        ' invoice copies.
        Dim vendor = NewVendor()
        Dim po = NewPurchaseOrder(vendor, NewItem(vendor, "A"), NewItem(vendor, "B"))
        ' The layout ID is 1000 above the highest existing one, so the inserted row cannot collide
        ' with a layout already in the table.
        Dim layout = CInt(Db.Scalar("select ifnull(max(layoutID),0) + 1000 from rptlout"))
        ' Module '53' is the number the print link asserted further down carries as "m=53", next
        ' to this layout's ID.
        Db.Execute("insert into rptlout (layoutID, layoutName, moduleID, docType, isActive, spName) values (@p0, @p1, '53', 'I', 1, 'rpt_APInvoice')", layout, "Layout " & vendor)
        Try
            ' The browser is made inside the Try, so the layout row is deleted whatever the steps
            ' below do.
            Dim b = NewUserBrowser()
            b.Get("Purchasing/APReserveInvoiceListForm.aspx")
            b.Click("btnNewBranch")
            ' A new document starts with the status label "New".
            Assert.Equal("New", b.Text("lblStatus"))
            b.Click("btnSearchCustomer", Fields("txtSearchCustomer", vendor))
            ' The search by the vendor's code lists this vendor, and its row 0 is selected as the
            ' document's vendor.
            b.PostBack("gvCustomerList", "Select$0")
            b.Click("btnCopyFrom")
            ' The copy-from list shows the vendor's open purchase order. It is the vendor's only
            ' one, so row 0 is copied.
            Assert.Contains(po, b.Html)
            b.PostBack("gvCopyFrom", "Select$0")
            ' Copying brings both lines with their 400 total.
            Assert.Equal("400.00", b.Text("txtTotalPaymentDue"))
            b.Click("btnApplyChanges")
            b.Click("btnPost")
            Assert.Equal("Record Successfully Saved!", Alert(b))
            Dim transNo = b.Text("txtTransNo")

            ' The saved header is a reserve invoice whose balance is the full 400, since nothing
            ' has been paid.
            Dim h = Db.Table("select invType, status, totalPaymentDue, amountBalance from apinvoiceh where transNo=@p0", transNo).Rows(0)
            Assert.Equal("A/P Reserve Invoice", h("invType"))
            Assert.Equal(400.0, Num(h("amountBalance")))
            ' Both order lines are carried over, each pointing back to the order through
            ' basedTransNo.
            Assert.Equal(2L, CLng(Db.Scalar("select count(*) from apinvoicel where transno=@p0 and basedTransNo=@p1", transNo, po)))
            ' Copying all of the order's open quantity closes the order.
            Assert.Equal("Closed", Db.Scalar("select status from purchaseorderh where transNo=@p0", po))
            ' One schedule row, because the vendor's terms have a single installment.
            Assert.Equal(1L, CLng(Db.Scalar("select count(*) from apinvoiceschedule where transNo=@p0", transNo)))

            ' Reopened from its list, the form shows the same total and a print link built from
            ' module 53, the layout just inserted and the transaction number.
            OpenFromList(b, "Purchasing/APReserveInvoiceListForm.aspx", transNo)
            Assert.Equal("400.00", b.Text("txtTotalPaymentDue"))
            Assert.Contains("../Reports/PrintReportForm.aspx?m=53&l=" & layout & "&t=" & transNo, b.Html)
            ' Close returns the browser to the list and sets the invoice's status to Closed.
            b.Click("btnClose")
            Assert.EndsWith("APReserveInvoiceListForm.aspx", b.Url)
            Assert.Equal("Closed", Db.Scalar("select status from apinvoiceh where transNo=@p0", transNo))
        Finally
            ' The test's layout row is removed so that later layout lookups for module 53 do not
            ' find it.
            Db.Execute("delete from rptlout where layoutID=@p0", layout)
        End Try
    End Sub
#End Region

#Region "A/P down payment invoice"
    <Fact>
    Public Sub DownPaymentInvoice_CopiedFromPurchaseOrder_PostsHalfInTwoInstallments()
        ' With two installments the down payment is split into two schedule rows.
        Dim vendor = NewVendor(installments:=2)
        Dim po = NewPurchaseOrder(vendor, NewItem(vendor, "A"), NewItem(vendor, "B"))
        Dim b = NewUserBrowser()
        b.Get("Purchasing/APDownpaymentInvoiceListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", vendor))
        b.PostBack("gvCustomerList", "Select$0")
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")
        b.Click("btnApplyChanges")
        ' A down payment of 50% of the 400 copied from the order gives 200 due.
        b.Click("btnApplyDP", Fields("txtDownPaymentPercent", "50"))
        Assert.Equal("200.00", b.Text("txtTotalPaymentDue"))
        ' The delivery date is filled in at post time with today's date in the month/day/year form
        ' the field takes.
        b.Click("btnPost", Fields("txtDeliveryDate", Date.Today.ToString("MM/dd/yyyy")))
        Assert.Equal("Record Successfully Saved!", Alert(b))
        Dim transNo = b.Text("txtTransNo")

        Dim h = Db.Table("select dpm, totalPaymentDue, amountBalance from apdownpaymentinvoiceh where transNo=@p0", transNo).Rows(0)
        ' The header keeps the percentage applied and a balance of the whole 200 down payment.
        Assert.Equal(50.0, Num(h("dpm")))
        Assert.Equal(200.0, Num(h("amountBalance")))
        ' Ordered by their labels, the second installment is "2 of 2", and the 50% of the vendor's
        ' terms gives 200 × 50% = 100.
        Dim sched = Db.Table("select sched, amountDue from apdownpaymentinvoiceschedule where transNo=@p0 order by sched", transNo)
        Assert.Equal(2, sched.Rows.Count)
        Assert.Equal("2 of 2", sched.Rows(1)("sched"))
        Assert.Equal(100.0, Num(sched.Rows(1)("amountDue")))
        ' Both order lines are stored on the down payment invoice.
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from apdownpaymentinvoicel where transno=@p0", transNo)))
        ' The posted down payment invoice can be found in its list.
        FindInList(b, "Purchasing/APDownpaymentInvoiceListForm.aspx", transNo)
        Assert.True(RowIndex(b, "gvList", transNo) >= 0)
    End Sub

    <Fact>
    Public Sub DownPaymentInvoice_RefusesAPercentAboveHundred()
        Dim vendor = NewVendor()
        NewPurchaseOrder(vendor, NewItem(vendor, "A"), NewItem(vendor, "B"))
        Dim b = NewUserBrowser()
        b.Get("Purchasing/APDownpaymentInvoiceListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", vendor))
        b.PostBack("gvCustomerList", "Select$0")
        b.Click("btnCopyFrom")
        b.PostBack("gvCopyFrom", "Select$0")
        b.Click("btnApplyChanges")
        ' A percentage of 150 lies outside 1 to 100 and is refused with an alert.
        b.Click("btnApplyDP", Fields("txtDownPaymentPercent", "150"))
        Assert.Equal("Please enter a value from 1 to 100 for DPM %", Alert(b))
        ' The refused percentage is not applied, so the total stays at the copied 400.
        Assert.Equal("400.00", b.Text("txtTotalPaymentDue"))
    End Sub
#End Region

#Region "A/P invoice"
    ''' <summary>A new A/P invoice with the vendor's two items, priced 100 and 200 and taxed at 12%.</summary>
    Private Shared Function NewItemInvoice(b As Browser, vendor As String) As String
        ' an item line takes the raw materials of its BOM; 0 is "no BOM", and rows that other tests
        ' leave under it would join every line
        Db.Execute("delete from bomrawmaterials where bomID = '0'")
        ' The new A/P invoice form is reached from its list page in the Sales folder.
        b.Get("Sales/APNewInvoiceListForm.aspx")
        b.Click("btnNewBranch")
        ' The vendor is found by its code and its row 0 is selected.
        b.Click("btnSearchVendor", Fields("txtSearchVendor", vendor))
        b.PostBack("gvVendorList", "Select$0")
        ' Items are searched by the vendor code, which their names contain, so this vendor's two
        ' items are listed.
        b.Click("btnSearchItem", Fields("txtSearchItem", vendor))
        ' All listed items are checked and added as lines.
        b.Click("btnSelect", CheckAll(b, "gvItemList", "chkRow"))
        ' One unit price box per line; exactly two lines are expected before the prices are set.
        Dim prices = RowFields(b, "gvList", "txtUnitPrice")
        Assert.Equal(2, prices.Count)
        ' The first line is priced 100 and the second 200, which gives the 300 before tax that the
        ' callers assert.
        b.Click("btnApplyChanges", Fields(prices(0), "100", prices(1), "200"))
        Return b.Text("txtTransNo")
    End Function

    <Fact>
    Public Sub APInvoice_WithItemLines_PostsWithTaxAndOpensFromBothLists()
        ' Only dimension 1 is active in this test, so each line must get a cost center of that
        ' dimension before the invoice can post.
        WithDimensions(1,
            Sub()
                Dim vendor = NewVendor(taxCode:=NewTaxCode())
                NewItem(vendor, "A")
                NewItem(vendor, "B")
                Dim center = Code("CC")
                ' An active cost center under dimension 1, which the dimension search below finds
                ' by its code.
                Db.Execute("insert into costcenter (prcCode, prcName, dimcode, isActive) values (@p0, @p1, '1', 1)", center, "Center " & center)
                Dim b = NewUserBrowser()
                NewItemInvoice(b, vendor)
                ' Dimension 1 is required: each line gets a cost center from the dimension search
                Assert.Equal("Kindly choose an entry for Dimension 1.", Alert(b))
                For row = 0 To 1
                    ' txtRow picks the line and txtDimCode the dimension, and the search text is
                    ' the cost center. Selecting row 0 of the result assigns it to that line.
                    b.Click("btnSearchDimension", Fields("txtRow", row.ToString(), "txtDimCode", "1", "txtSearchDimension", center))
                    b.PostBack("gvDimensionList", "Select$0")
                Next
                ' Applying the changes with both lines coded leaves no dimension alert and
                ' computes the totals.
                b.Click("btnApplyChanges")
                ' 12% of 300 is 36, and 300 + 36 = 336 is due.
                Assert.Equal("36.00", b.Text("txtTax"))
                Assert.Equal("336.00", b.Text("txtTotalPaymentDue"))
                b.Click("btnPost")
                Assert.Equal("Record Successfully Saved!", Alert(b))
                Dim transNo = b.Text("txtTransNo")

                ' The saved header is an Open A/P invoice with 336 still owed and 300 before
                ' discount.
                Dim h = Db.Table("select invType, status, tax, totalPaymentDue, amountBalance, totalBeforeDiscount from apinvoiceh where transNo=@p0", transNo).Rows(0)
                Assert.Equal("A/P Invoice", h("invType"))
                Assert.Equal("Open", h("status"))
                Assert.Equal(336.0, Num(h("amountBalance")))
                Assert.Equal(300.0, Num(h("totalBeforeDiscount")))
                ' Both lines carry the cost center in ocrCode.
                Assert.Equal(2L, CLng(Db.Scalar("select count(*) from apinvoicel where transno=@p0 and ocrCode=@p1", transNo, center)))
                ' However the vendor's terms split it, the schedule adds up to the 336 due.
                Assert.Equal(336.0, Num(Db.Scalar("select sum(amountDue) from apinvoiceschedule where transNo=@p0", transNo)))

                ' The invoice opens from its own list with the same total.
                OpenFromList(b, "Sales/APNewInvoiceListForm.aspx", transNo)
                Assert.Equal("336.00", b.Text("txtTotalPaymentDue"))
                ' the older list opens the same form
                OpenFromList(b, "Sales/APInvoiceListForm.aspx", transNo)
                ' The other list opens the new invoice form, with the same transaction number
                ' loaded.
                Assert.EndsWith("Sales/APNewInvoiceForm.aspx", b.Url)
                Assert.Equal(transNo, b.Text("txtTransNo"))

                ' a second one, with a date, a text and a number custom field of A/P invoices
                Dim due = Code("D"), note = Code("T"), units = Code("N")
                ' Three columns named "U_" plus a code are added to the invoice header, and each
                ' of them backs one custom field.
                Db.Execute("alter table apinvoiceh add column U_" & due & " datetime null, add column U_" & note & " varchar(50) null, add column U_" & units & " decimal(18,6) null")
                ' The field definitions have data types 'D', 'T' and 'N'. Their field IDs are a
                ' random base, base + 1 and base + 2, so the three rows differ from one another.
                Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values " &
                           "('apinvoiceh', @p1, @p0, 'Due', 'D', 'D', '10', 'N', 1), ('apinvoiceh', @p1 + 1, @p2, 'Note', 'T', 'R', '50', 'N', 1), " &
                           "('apinvoiceh', @p1 + 2, @p3, 'Units', 'N', 'R', '10', 'N', 1)", due, New Random().Next(1000, 99999), note, units)
                Try
                    ' A second invoice for the same vendor, set up like the first and coded to the
                    ' same cost center.
                    NewItemInvoice(b, vendor)
                    For row = 0 To 1
                        b.Click("btnSearchDimension", Fields("txtRow", row.ToString(), "txtDimCode", "1", "txtSearchDimension", center))
                        b.PostBack("gvDimensionList", "Select$0")
                    Next
                    b.Click("btnApplyChanges")
                    ' the number left empty stops the post, and nothing is saved
                    b.Click("btnPost", Fields("txtU_" & due, "2027-03-01", "txtU_" & note, "north wing"))
                    Assert.Equal("Please enter a valid numeric value for Units", Alert(b))
                    ' The vendor still has only the first invoice, so the refused post wrote no
                    ' header.
                    Assert.Equal(1L, CLng(Db.Scalar("select count(*) from apinvoiceh where vendorcode=@p0", vendor)))
                    ' Posting again with units set to 3 saves the invoice.
                    b.Click("btnPost", Fields("txtU_" & due, "2027-03-01", "txtU_" & note, "north wing", "txtU_" & units, "3"))
                    Assert.Equal("Record Successfully Saved!", Alert(b))
                    ' The three custom columns are read back under short aliases from the invoice
                    ' just saved.
                    Dim u = Db.Table("select U_" & due & " as due, U_" & note & " as note, U_" & units & " as units from apinvoiceh where transNo=@p0", b.Text("txtTransNo")).Rows(0)
                    Assert.Equal(New Date(2027, 3, 1), CDate(u("due")))
                    Assert.Equal("north wing", u("note"))
                    Assert.Equal(3.0, Num(u("units")))
                Finally
                    ' The definitions and columns are removed even when an assertion fails, so
                    ' they do not outlive the test.
                    Db.Execute("delete from oudf where aliasID in (@p0, @p1, @p2)", due, note, units)
                    Db.Execute("alter table apinvoiceh drop column U_" & due & ", drop column U_" & note & ", drop column U_" & units)
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub APInvoice_CopiedFromGoodsReceipt_AppliesAPaidDownPayment()
        ' All dimensions are turned off here, so the lines need no cost center.
        WithDimensions(0,
            Sub()
                Dim tax = NewTaxCode()
                Dim vendor = NewVendor(taxCode:=tax)
                Dim itemA = NewItem(vendor, "A"), itemB = NewItem(vendor, "B")
                Dim grpo = FixtureNo("GR")
                ' The goods receipt header totals 500 before tax, 60 of tax and 560 due.
                Db.Execute("insert into grpoh (transNo, brcode, status, transDate, deliveryDate, documentDate, vendorcode, vendorRefNo, totalBeforeDiscount, discount, freight, tax, " &
                           "totalPaymentDue, paymentTerms, doctype, currencyCode, exchangeRate, dtAdded, addedByuser) " &
                           "values (@p0, '000', 'Open', now(), now(), now(), @p1, 'DR', 500, 0, 0, 60, 560, @p2, 'Item', 'PHP', 1, now(), 'manager')", grpo, vendor, "T" & vendor)
                ' @p1 fills serNo, itemcd and itemnm alike, and qty and openQty both start at @p2,
                ' so the whole quantity is open.
                Dim line = "insert into grpol (transno, brcode, usercd, serNo, itemcd, itemnm, qty, openQty, unitPrice, UoMCode, wrhse, taxCode, taxAmount, lineTotalLocal, " &
                           "lineCurrency, lineTotalForeign, currencyCode, exchangeRate, discount, vatinc, inventoryUOM, ItemsPerUnit, dtAdded) " &
                           "values (@p0, '000', 'manager', @p1, @p1, @p1, @p2, @p2, @p3, 'PC', 'WHSEMAIN', @p4, @p5, @p6, 'PHP', @p6, 'PHP', 1, 0, 'N', 'PC', 1, now())"
                ' 3 × 100 = 300 plus 36 of tax gives 336. Below, 4 × 50 = 200 plus 24 gives 224.
                ' Together they make the header's 560.
                Db.Execute(line, grpo, itemA, 3, 100, tax, 36, 336)
                Db.Execute(line, grpo, itemB, 4, 50, tax, 24, 224)
                Dim dp = FixtureNo("APDP")
                ' The down payment is Closed: paid 100 with a balance of 0, but with remainingDP
                ' 100 still left to be applied to an invoice.
                Db.Execute("insert into apdownpaymentinvoiceh (transNo, brcode, status, invType, transDate, deliveryDate, documentDate, vendorcode, totalPaymentDue, " &
                           "amountPaid, amountBalance, remainingDP, dtAdded, addedByuser) values (@p0, '000', 'Closed', 'Invoice', now(), now(), now(), @p1, 100, 100, 0, 100, now(), 'manager')", dp, vendor)

                Dim b = NewUserBrowser()
                b.Get("Sales/APNewInvoiceListForm.aspx")
                b.Click("btnNewBranch")
                b.Click("btnSearchVendor", Fields("txtSearchVendor", vendor))
                b.PostBack("gvVendorList", "Select$0")
                ' Selecting the vendor lists its down payments, among them this one.
                Assert.Contains(dp, b.Html)
                b.Click("btnCopyFrom")
                ' The goods receipt's row is located by its number in the copy-from list.
                b.PostBack("gvCopyFrom", "Select$" & RowIndex(b, "gvCopyFrom", grpo))
                ' Copying writes the source number into the remarks.
                Assert.Equal("Based From: " & grpo, b.Text("txtRemarks"))
                b.Click("btnApplyChanges")
                Assert.Equal("560.00", b.Text("txtTotalPaymentDue"))
                ' The first down payment row is ticked and given an amount of 100, so the total
                ' due becomes 560 − 100 = 460.
                b.Click("btnApplyDp", Fields(RowFields(b, "gridDP", "chkDPRow")(0), "on", RowFields(b, "gridDP", "txtDPPrice")(0), "100"))
                Assert.Equal("100.00", b.Text("txtDownPayment"))
                Assert.Equal("460.00", b.Text("txtTotalPaymentDue"))
                b.Click("btnPost")
                Assert.Equal("Record Successfully Saved!", Alert(b))
                Dim transNo = b.Text("txtTransNo")

                ' The invoice's balance is the reduced 460.
                Assert.Equal(460.0, Num(Db.Scalar("select amountBalance from apinvoiceh where transNo=@p0", transNo)))
                ' The down payment's remaining amount is used up.
                Assert.Equal(0.0, Num(Db.Scalar("select remainingDP from apdownpaymentinvoiceh where transNo=@p0", dp)))
                ' Invoicing the whole receipt closes it and leaves none of its quantity open.
                Assert.Equal("Closed", Db.Scalar("select status from grpoh where transNo=@p0", grpo))
                Assert.Equal(0.0, Num(Db.Scalar("select sum(openQty) from grpol where transno=@p0", grpo)))
            End Sub)
    End Sub

    <Fact>
    Public Sub APInvoice_WithServiceLines_IsSavedAsDraftThenPostedFromTheList()
        WithDimensions(0,
            Sub()
                ' Two postable accounts share the name "Expense " plus the vendor code, so one
                ' search lists both as service lines.
                Dim vendor = NewVendor(taxCode:=NewTaxCode())
                For Each acct In {Code("6"), Code("7")}
                    Db.Execute("insert into oact (acctCode, acctName, Finanse, Postable, validFor) values (@p0, @p1, 'N', 'Y', 'N')", acct, "Expense " & vendor)
                Next
                Dim b = NewUserBrowser()
                b.Get("Sales/APNewInvoiceListForm.aspx")
                b.Click("btnNewBranch")
                b.Click("btnSearchVendor", Fields("txtSearchVendor", vendor))
                b.PostBack("gvVendorList", "Select$0")
                ' Switching the document type to Service makes the search return accounts, matched
                ' by that shared name.
                b.Click("btnSearchItem", Fields("cboDocType", "Service", "txtSearchItem", "Expense " & vendor))
                b.Click("btnSelect", CheckAll(b, "gvItemList", "chkRow"))
                Dim prices = RowFields(b, "gvList", "txtUnitPrice")
                Assert.Equal(2, prices.Count)
                ' 1000 + 2000 = 3000, plus 12% tax of 360, gives 3,360.00 as the page formats it.
                b.Click("btnApplyChanges", Fields(prices(0), "1000", prices(1), "2000"))
                Assert.Equal("3,360.00", b.Text("txtTotalPaymentDue"))
                ' another branch's draft already holds the next number of this branch's drafts
                Dim taken = "DRAFT-AP-" & (CLng(Db.Scalar("select ifnull(max(cast(right(draftNo,6) as unsigned)),0) from apinvoiceh where brcode='000'")) + 1).ToString().PadLeft(6, "0"c)
                ' A header of branch '999' takes that number first, so the draft saved below has
                ' to avoid it.
                Db.Execute("insert into apinvoiceh (transNo, draftNo, brcode, status, dtAdded) values (@p0, @p0, '999', 'Draft', now())", taken)
                b.Click("btnSaveAsDraft")
                Assert.Equal("Record Successfully Saved!", Alert(b))
                Dim draftNo = b.Text("txtTransNo")
                Assert.StartsWith("DRAFT-AP-", draftNo)
                ' Exactly one header carries the saved draft's number, so it did not reuse the
                ' taken one.
                Assert.Equal(1L, CLng(Db.Scalar("select count(*) from apinvoiceh where draftNo=@p0", draftNo)))
                Assert.Equal("Draft", Db.Scalar("select status from apinvoiceh where draftNo=@p0", draftNo))
                ' The draft stores the 3000 before tax.
                Assert.Equal(3000.0, Num(Db.Scalar("select totalBeforeDiscount from apinvoiceh where draftNo=@p0", draftNo)))

                ' a number custom field of A/P invoices, left empty, stops the draft's post
                Dim units = Code("N")
                ' One number custom field is added to the invoice header.
                Db.Execute("alter table apinvoiceh add column U_" & units & " decimal(18,6) null")
                Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values ('apinvoiceh', @p1, @p0, 'Units', 'N', 'R', '10', 'N', 1)",
                           units, New Random().Next(1000, 99999))
                Try
                    ' The draft reopens from the list with its 3,360.00 total.
                    OpenFromList(b, "Sales/APNewInvoiceListForm.aspx", draftNo)
                    Assert.Equal("3,360.00", b.Text("txtTotalPaymentDue"))
                    ' Posting without the number field is refused, and the document stays a draft.
                    b.Click("btnPost")
                    Assert.Equal("Please enter a valid numeric value for Units", Alert(b))
                    Assert.Equal("Draft", Db.Scalar("select status from apinvoiceh where draftNo=@p0", draftNo))
                    ' With units set to 2 the post succeeds and stores the value on the same
                    ' header.
                    b.Click("btnPost", Fields("txtU_" & units, "2"))
                    Assert.Equal("Record Successfully Saved!", Alert(b))
                    Assert.Equal(2.0, Num(Db.Scalar("select U_" & units & " from apinvoiceh where draftNo=@p0", draftNo)))
                Finally
                    Db.Execute("delete from oudf where aliasID = @p0", units)
                    Db.Execute("alter table apinvoiceh drop column U_" & units)
                End Try
                ' Looked up by its draft number, the posted header is Open, of type Service, and
                ' has a transaction number of branch '000'.
                Dim h = Db.Table("select transNo, status, docType, totalPaymentDue from apinvoiceh where draftNo=@p0", draftNo).Rows(0)
                Assert.Equal("Open", h("status"))
                Assert.Equal("Service", h("docType"))
                Assert.StartsWith("AP-000-", CStr(h("transNo")))
                ' Both service lines are stored under the new transaction number.
                Assert.Equal(2L, CLng(Db.Scalar("select count(*) from apinvoicel where transno=@p0", h("transNo"))))
            End Sub)
    End Sub

    <Fact>
    Public Sub APInvoice_OfAWithholdingVendor_WithholdsTwoPercentOfTheNetAmount()
        WithDimensions(0,
            Sub()
                Dim wt = Code("W")
                ' A withholding code at rate 2 with base type 'N', which the vendor row and the
                ' bptax row both name.
                Db.Execute("insert into withholdingtax (wtcode, WtName, Rate, BaseType, category, account, effecDate, isActive) values (@p0, 'EWT 2%', 2, 'N', 'I', '20500', '2020-01-01', 1)", wt)
                Dim vendor = NewVendor(taxCode:=NewTaxCode(), wtCode:=wt)
                ' bptax links the vendor, as type 'S', to the withholding code.
                Db.Execute("insert into bptax (bpType, code, wtCode) values ('S', @p0, @p1)", vendor, wt)
                NewItem(vendor, "A")
                NewItem(vendor, "B")
                Dim b = NewUserBrowser()
                NewItemInvoice(b, vendor)
                ' 2% of the 300 before tax is 6, and 336 − 6 = 330 is due.
                Assert.Equal("6.00", b.Text("txtWtaxAmount"))
                Assert.Equal("330.00", b.Text("txtTotalPaymentDue"))
                b.Click("btnPost")
                Assert.Equal("Record Successfully Saved!", Alert(b))
                Dim transNo = b.Text("txtTransNo")
                ' The header stores the 6 withheld.
                Assert.Equal(6.0, Num(Db.Scalar("select wtaxamount from apinvoiceh where transNo=@p0", transNo)))
                ' A row per withholding code records the code and the 300 it was taken from, the
                ' amount before the 36 of tax.
                Dim w = Db.Table("select wtcode, TaxbleAmnt, WTAmnt from apinvoicewtax where transNo=@p0", transNo).Rows(0)
                Assert.Equal(wt, w("wtcode"))
                Assert.Equal(300.0, Num(w("TaxbleAmnt")))
            End Sub)
    End Sub

    <Fact>
    Public Sub APInvoice_NeedingApproval_IsPostedOnlyOnceApproved()
        WithDimensions(0,
            Sub()
                Dim vendor = NewVendor(taxCode:=NewTaxCode())
                NewItem(vendor, "A")
                NewItem(vendor, "B")
                ' The new user's code is captured so that the approval rows can name this user.
                Dim user As String = Nothing
                Dim b = NewUserBrowser(user)
                ' an approval template for the user's A/P invoices (module 40), approved by the manager
                Db.Execute("insert into apptemp (name, objType, isActive) values (@p0, 40, 1)", "Approval " & user)
                ' The template's code is read back by its name, since the insert leaves it to the
                ' database.
                Dim wtm = Db.Scalar("select wtmCode from apptemp where name=@p0", "Approval " & user)
                ' apptemp1 links the template to the new user, apptemp2 adds stage 'S1' with one
                ' approval and one rejection required, and apptemp3 makes the manager the approver
                ' of that stage.
                Db.Execute("insert into apptemp1 (UserID, WtmCode) values ((select userid from users where usercd=@p0), @p1)", user, wtm)
                Db.Execute("insert into apptemp2 (sortID, wstcode, wtmCode, MaxReqr, MaxRejReqr) values (1, 'S1', @p0, 1, 1)", wtm)
                Db.Execute("insert into apptemp3 (wtmCode, wstCode, UserID) values (@p0, 'S1', (select userid from users where usercd='manager'))", wtm)

                NewItemInvoice(b, vendor)
                ' Under an active template the post does not save the invoice. Instead the page
                ' calls ShowForApproval().
                b.Click("btnPost")
                Assert.Contains("ShowForApproval();", b.Html)
                ' Sending the request with remarks marks the document Pending.
                b.Click("btnForApproval", Fields("txtApprovalRemarks", "Please approve"))
                Assert.Equal("Pending", b.Text("lblApprovalStatus"))
                Dim draftNo = b.Text("txtTransNo")
                ' The header holds approvalStat 1 under the draft number, and an appstatus row
                ' with status 'P' waits for the decision.
                Assert.Equal(1, CInt(Db.Scalar("select approvalStat from apinvoiceh where draftNo=@p0", draftNo)))
                Assert.Equal(1L, CLng(Db.Scalar("select count(*) from appstatus where transNo=@p0 and objType=40 and status='P'", draftNo)))

                ' the manager's decision, made in the approval pop-up of the master page
                Db.Execute("update apinvoiceh set approvalStat = 2 where draftNo=@p0", draftNo)
                ' Reopened after approvalStat is set to 2, the form shows Approved.
                OpenFromList(b, "Sales/APNewInvoiceListForm.aspx", draftNo)
                Assert.Equal("Approved", b.Text("lblApprovalStatus"))
                ' The approved draft now posts and gets a transaction number of branch '000' with
                ' status Open.
                b.Click("btnPost")
                Assert.Equal("Record Successfully Saved!", Alert(b))
                Dim h = Db.Table("select transNo, status from apinvoiceh where draftNo=@p0", draftNo).Rows(0)
                Assert.Equal("Open", h("status"))
                Assert.StartsWith("AP-000-", CStr(h("transNo")))
            End Sub)
    End Sub
#End Region

#Region "A/P credit memo"
    <Fact>
    Public Sub CreditMemo_CopiedFromAPInvoice_PostsAndSettlesTheInvoice()
        WithDimensions(0,
            Sub()
                Dim tax = NewTaxCode()
                Dim vendor = NewVendor(taxCode:=tax)
                Dim itemA = NewItem(vendor, "A"), itemB = NewItem(vendor, "B")
                Dim inv = FixtureNo("AP")
                ' The invoice being credited is unpaid: 300 before discount plus 36 tax gives 336
                ' due, with a balance of 336.
                Db.Execute("insert into apinvoiceh (transNo, brcode, status, invType, transDate, deliveryDate, documentDate, vendorcode, VendorRefNo, totalBeforeDiscount, discount, " &
                           "freight, tax, downpayment, wtaxamount, totalPaymentDue, amountpaid, amountBalance, paymentTerms, docType, currencyCode, exchangeRate, dtAdded, addedByUser) " &
                           "values (@p0, '000', 'Open', 'A/P Invoice', now(), now(), now(), @p1, 'SI', 300, 0, 0, 36, 0, 0, 336, 0, 336, @p2, 'Item', 'PHP', 1, now(), 'manager')", inv, vendor, "T" & vendor)
                ' Each line has a quantity of 1, fully open, with its tax given. The lines are 100
                ' + 12 = 112 and 200 + 24 = 224.
                Dim line = "insert into apinvoicel (transno, brcode, usercd, serno, itemcd, itemnm, qty, openqty, unitprice, UoMCode, wrhse, taxCode, taxAmount, lineTotalLocal, " &
                           "lineCurrency, lineTotalForeign, currencyCode, exchangeRate, discount, vatinc, inventoryUOM, ItemsPerUnit, lnstatus, dtAdded) " &
                           "values (@p0, '000', 'manager', @p1, @p1, @p1, 1, 1, @p2, 'PC', 'WHSEMAIN', @p3, @p4, @p5, 'PHP', @p5, 'PHP', 1, 0, 'N', 'PC', 1, '', now())"
                Db.Execute(line, inv, itemA, 100, tax, 12, 112)
                Db.Execute(line, inv, itemB, 200, tax, 24, 224)

                Dim b = NewUserBrowser()
                b.Get("Purchasing/apcreditMemoListForm.aspx")
                b.Click("btnNewBranch")
                b.Click("btnSearchVendor", Fields("txtSearchVendor", vendor))
                b.PostBack("gvVendorList", "Select$0")
                b.Click("btnCopyFrom")
                ' The invoice's row is located by its number in the copy-from list.
                b.PostBack("gvCopyFrom", "Select$" & RowIndex(b, "gvCopyFrom", inv))
                ' Both invoice lines are copied into the credit memo.
                Assert.Equal(2, RowFields(b, "gvList", "txtItemQty").Count)
                b.Click("btnApplyChanges")
                b.Click("btnPost")
                Assert.Equal("Record Successfully Saved!", Alert(b))
                Dim transNo = b.Text("txtTransNo")

                Dim h = Db.Table("select invType, status, totalBeforeDiscount from apcreditmemoh where transNo=@p0", transNo).Rows(0)
                Assert.Equal("A/P Credit Memo", h("invType"))
                ' the total before discount the page shows, not the total payment due
                Assert.Equal(Num(b.Text("txtTotalBeforeDiscount")), Num(h("totalBeforeDiscount")))
                ' With these figures the two totals differ, 300 against 336, so the check tells
                ' the two apart.
                Assert.NotEqual(Num(b.Text("txtTotalPaymentDue")), Num(h("totalBeforeDiscount")))
                ' Both credit memo lines point back to the invoice.
                Assert.Equal(2L, CLng(Db.Scalar("select count(*) from apcreditmemol where transno=@p0 and basedTransNo=@p1", transNo, inv)))
                ' The credit memo settles the invoice: it is Closed, with a balance of 0 and the
                ' whole 336 counted as paid.
                Dim invoice = Db.Table("select status, amountBalance, amountPaid from apinvoiceh where transNo=@p0", inv).Rows(0)
                Assert.Equal("Closed", invoice("status"))
                Assert.Equal(0.0, Num(invoice("amountBalance")))
                Assert.Equal(336.0, Num(invoice("amountPaid")))
                ' The posted credit memo can be found in its list.
                FindInList(b, "Purchasing/apcreditMemoListForm.aspx", transNo)
                Assert.True(RowIndex(b, "gvList", transNo) >= 0)
            End Sub)
    End Sub

    <Fact>
    Public Sub CreditMemo_CopiedFromGoodsReturn_TakesTheReturnedLines()
        WithDimensions(0,
            Sub()
                Dim vendor = NewVendor()
                Dim itemA = NewItem(vendor, "A"), itemB = NewItem(vendor, "B")
                Dim ret = FixtureNo("GRT")
                ' The goods return header totals 150 and has no tax.
                Db.Execute("insert into goodsreturnh (transNo, brcode, status, transDate, deliveryDate, documentDate, vendorcode, vendorRefNo, totalBeforeDiscount, discount, freight, tax, " &
                           "totalPaymentDue, paymentTerms, docType, dtAdded, addedByUser) values (@p0, '000', 'Open', now(), now(), now(), @p1, 'RT', 150, 0, 0, 0, 150, @p2, 'Item', now(), 'manager')", ret, vendor, "T" & vendor)
                ' Each return line has a quantity of 1, fully open. The line total is left out
                ' here, but the credit memo's lines carry it; see the check of staged lines below.
                Dim line = "insert into goodsreturnl (transno, brcode, usercd, serNo, itemcd, itemnm, qty, openQty, unitPrice, UoMCode, wrhse, itemsperunit, lnstatus, dtAdded) " &
                           "values (@p0, '000', 'manager', @p1, @p1, @p1, 1, 1, @p2, 'PC', 'WHSEMAIN', 1, '', now())"
                Db.Execute(line, ret, itemA, 100)
                Db.Execute(line, ret, itemB, 50)

                Dim b = NewUserBrowser()
                b.Get("Purchasing/apcreditMemoListForm.aspx")
                b.Click("btnNewBranch")
                b.Click("btnSearchVendor", Fields("txtSearchVendor", vendor))
                b.PostBack("gvVendorList", "Select$0")
                ' The copy-from-return list is a separate button and grid from the invoice copy.
                b.Click("btnCopyFromReturn")
                b.PostBack("gvCopyFromReturn", "Select$" & RowIndex(b, "gvCopyFromReturn", ret))
                ' Copying writes the return's number into the remarks.
                Assert.Equal("Based From: " & ret, b.Text("txtRemarks"))
                ' Before the post, the copied lines sit with an empty transno, and their totals
                ' add up to 100 + 50 = 150.
                Assert.Equal(150.0, Num(Db.Scalar("select sum(lineTotalLocal) from apcreditmemol where transno = '' and basedTransNo = @p0", ret)))
                ' a date and a text custom field of A/P credit memos
                Dim due = Code("D"), note = Code("T")
                ' A date and a text column are added to the credit memo header, and defined below
                ' as custom fields.
                Db.Execute("alter table apcreditmemoh add column U_" & due & " datetime null, add column U_" & note & " varchar(50) null")
                Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values " &
                           "('apcreditmemoh', @p1, @p0, 'Due', 'D', 'D', '10', 'N', 1), ('apcreditmemoh', @p1 + 1, @p2, 'Note', 'T', 'R', '50', 'N', 1)",
                           due, New Random().Next(1000, 99999), note)
                Try
                    ' Applying the changes gives the 150 total with no tax.
                    b.Click("btnApplyChanges")
                    Assert.Equal("150.00", b.Text("txtTotalPaymentDue"))
                    ' The custom fields are filled in at post time.
                    b.Click("btnPost", Fields("txtU_" & due, "2027-03-01", "txtU_" & note, "north wing"))
                    Assert.Equal("Record Successfully Saved!", Alert(b))
                    ' The two lines now carry the new transaction number and point back to the
                    ' return.
                    Assert.Equal(2L, CLng(Db.Scalar("select count(*) from apcreditmemol where transno=@p0 and basedTransNo=@p1", b.Text("txtTransNo"), ret)))
                    Assert.Equal(New Date(2027, 3, 1), CDate(Db.Scalar("select U_" & due & " from apcreditmemoh where transNo=@p0", b.Text("txtTransNo"))))
                    Assert.Equal("north wing", CStr(Db.Scalar("select U_" & note & " from apcreditmemoh where transNo=@p0", b.Text("txtTransNo"))))
                Finally
                    ' The definitions and columns are removed even when an assertion fails.
                    Db.Execute("delete from oudf where aliasID in (@p0, @p1)", due, note)
                    Db.Execute("alter table apcreditmemoh drop column U_" & due & ", drop column U_" & note)
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub CreditMemo_SavedAsDraftAndEdited_KeepsItsTextsAsTyped()
        WithDimensions(0,
            Sub()
                Dim vendor = NewVendor()
                Dim item = NewItem(vendor, "A")
                Dim ret = FixtureNo("GRT")
                ' A return of one item at 100.
                Db.Execute("insert into goodsreturnh (transNo, brcode, status, transDate, deliveryDate, documentDate, vendorcode, vendorRefNo, totalBeforeDiscount, discount, freight, tax, " &
                           "totalPaymentDue, paymentTerms, docType, dtAdded, addedByUser) values (@p0, '000', 'Open', now(), now(), now(), @p1, 'RT', 100, 0, 0, 0, 100, @p2, 'Item', now(), 'manager')", ret, vendor, "T" & vendor)
                Db.Execute("insert into goodsreturnl (transno, brcode, usercd, serNo, itemcd, itemnm, qty, openQty, unitPrice, UoMCode, wrhse, itemsperunit, lnstatus, dtAdded) " &
                           "values (@p0, '000', 'manager', @p1, @p1, @p1, 1, 1, 100, 'PC', 'WHSEMAIN', 1, '', now())", ret, item)

                Dim b = NewUserBrowser()
                b.Get("Purchasing/apcreditMemoListForm.aspx")
                b.Click("btnNewBranch")
                b.Click("btnSearchVendor", Fields("txtSearchVendor", vendor))
                b.PostBack("gvVendorList", "Select$0")
                b.Click("btnCopyFromReturn")
                b.PostBack("gvCopyFromReturn", "Select$" & RowIndex(b, "gvCopyFromReturn", ret))
                ' a date and a text custom field of A/P credit memos
                Dim due = Code("D"), note = Code("T")
                Db.Execute("alter table apcreditmemoh add column U_" & due & " datetime null, add column U_" & note & " varchar(50) null")
                Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values " &
                           "('apcreditmemoh', @p1, @p0, 'Due', 'D', 'D', '10', 'N', 1), ('apcreditmemoh', @p1 + 1, @p2, 'Note', 'T', 'R', '50', 'N', 1)",
                           due, New Random().Next(1000, 99999), note)
                Try
                    b.Click("btnApplyChanges")
                    ' The draft is saved with a backslash in the vendor reference and with both
                    ' custom fields filled.
                    b.Click("btnSaveAsDraft", Fields("txtVendorRefNo", "SI\2024", "txtU_" & due, "2027-03-01", "txtU_" & note, "north wing"))
                    Assert.Equal("Record Successfully Saved!", Alert(b))
                    ' The vendor has this one credit memo, so lookups by vendor code read the
                    ' draft. The backslash comes back as typed.
                    Assert.Equal("SI\2024", CStr(Db.Scalar("select vendorRefNo from apcreditmemoh where vendorcode=@p0", vendor)))
                    Assert.Equal(New Date(2027, 3, 1), CDate(Db.Scalar("select U_" & due & " from apcreditmemoh where vendorcode=@p0", vendor)))
                    Assert.Equal("north wing", CStr(Db.Scalar("select U_" & note & " from apcreditmemoh where vendorcode=@p0", vendor)))
                    ' Edit reopens the saved draft, and saving it again reports an update instead
                    ' of a new record.
                    b.Click("btnEdit")
                    b.Click("btnApplyChanges")
                    b.Click("btnSaveAsDraft", Fields("txtRemarks", "see C:\boms"))
                    Assert.Equal("Record Successfully Updated!", Alert(b))
                    ' The remarks keep their backslash as typed.
                    Assert.Equal("see C:\boms", CStr(Db.Scalar("select remarks from apcreditmemoh where vendorcode=@p0", vendor)))
                    ' The date saved in the first draft is still stored after an update that
                    ' posted only the remarks.
                    Assert.Equal(New Date(2027, 3, 1), CDate(Db.Scalar("select U_" & due & " from apcreditmemoh where vendorcode=@p0", vendor)))
                Finally
                    Db.Execute("delete from oudf where aliasID in (@p0, @p1)", due, note)
                    Db.Execute("alter table apcreditmemoh drop column U_" & due & ", drop column U_" & note)
                End Try
            End Sub)
    End Sub
#End Region

#Region "Procurement plans"
    ''' <summary>A new project procurement plan of the vendor's two items, 2 and 3 of each at 25.</summary>
    Private Shared Sub NewProcurementPlan(b As Browser, vendor As String)
        ' Project plans start from their list page.
        b.Get("Purchasing/ProcurementPlanlistForm.aspx")
        b.Click("btnNewBranch")
        ' The party is searched by the vendor's name rather than its code.
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", "Vendor " & vendor))
        b.PostBack("gvCustomerList", "Select$0")
        ' Items are searched by the vendor code, which their names contain.
        b.Click("btnSearchItem", Fields("txtSearchItem", vendor))
        b.Click("btnSelect", CheckAll(b, "gvItemList", "chkRow"))
        Dim qty = RowFields(b, "gvList", "txtItemQty")
        Assert.Equal(2, qty.Count)
        ' Quantities of 2 and 3 at the items' price of 25 give 125, and the freight of 10 makes
        ' 135.
        b.Click("btnApplyChanges", Fields(qty(0), "2", qty(1), "3", "cboDepartment", "ADMIN", "txtFreight", "10"))
        Assert.Equal(135.0, Num(b.Text("txtTotalPaymentDue")))
    End Sub

    <Fact>
    Public Sub ProcurementPlan_OfADepartment_IsPostedForApprovalAndApproved()
        Dim vendor = NewVendor()
        NewItem(vendor, "A")
        NewItem(vendor, "B")
        Dim b = NewUserBrowser()
        NewProcurementPlan(b, vendor)
        ' A plan posted with a department goes to For Approval rather than Open.
        b.Click("btnPost", Fields("cboDepartment", "ADMIN"))
        Assert.Equal("Record Successfully Saved!", Alert(b))
        Assert.Equal("For Approval", b.Text("lblStatus"))
        Dim transNo = b.Text("txtTransNo")
        ' its Print button prints the plan the form shows
        Assert.Contains("../Reports/PrintReportForm.aspx", b.Html)
        ' The report page returns PDF content, which holds the report's name.
        b.Get("Reports/PrintReportForm.aspx")
        Assert.StartsWith("%PDF", b.Html)
        Assert.Contains("PPMPReport", b.Html)
        ' Back on the plan form, Approved sets the status and ends on a page whose list holds the
        ' plan.
        b.Get("Purchasing/ProcurementPlanForm.aspx")
        b.Click("btnApproved")
        ' The header keeps the department, 125 before freight and 135 due.
        Dim h = Db.Table("select status, departmentCode, totalBeforeDiscount, totalPaymentDue from procurementh where transNo=@p0", transNo).Rows(0)
        Assert.Equal("Approved", h("status"))
        Assert.Equal("ADMIN", h("departmentCode"))
        Assert.Equal(125.0, Num(h("totalBeforeDiscount")))
        Assert.Equal(135.0, Num(h("totalPaymentDue")))
        ' 2 + 3 = 5 units are stored on the lines.
        Assert.Equal(5.0, Num(Db.Scalar("select sum(qty) from procurementl where transno=@p0", transNo)))
        Assert.True(RowIndex(b, "gvList", transNo) >= 0)
    End Sub

    <Fact>
    Public Sub ProcurementPlan_NeedsADepartment_AndADraftCanBeClosed()
        Dim vendor = NewVendor()
        NewItem(vendor, "A")
        NewItem(vendor, "B")
        Dim b = NewUserBrowser()
        NewProcurementPlan(b, vendor)
        ' Posting with the department cleared is refused.
        b.Click("btnPost", Fields("cboDepartment", ""))
        Assert.Equal("Please select a department.", Alert(b))
        ' Saved as a draft with the department set, the plan stores 125 before freight.
        b.Click("btnSaveAsDraft", Fields("cboDepartment", "ADMIN"))
        Dim draftNo = b.Text("txtTransNo")
        Assert.Equal("Draft", Db.Scalar("select status from procurementh where draftNo=@p0", draftNo))
        Assert.Equal(125.0, Num(Db.Scalar("select totalBeforeDiscount from procurementh where draftNo=@p0", draftNo)))
        ' Closing the draft from its form marks it Closed and drops it from the list the browser
        ' is left on.
        OpenFromList(b, "Purchasing/ProcurementPlanlistForm.aspx", draftNo)
        b.Click("btnClose")
        Assert.Equal("Closed", Db.Scalar("select status from procurementh where draftNo=@p0", draftNo))
        Assert.Equal(-1, RowIndex(b, "gvList", draftNo))
        ' a draft posted keeps its total before discount
        NewProcurementPlan(b, vendor)
        ' The department set while building the plan is kept, so the draft saves without sending
        ' it again.
        b.Click("btnSaveAsDraft")
        draftNo = b.Text("txtTransNo")
        ' Edit, apply and post turn the draft into a plan awaiting approval.
        b.Click("btnEdit")
        b.Click("btnApplyChanges")
        b.Click("btnPost")
        Assert.Equal("For Approval", b.Text("lblStatus"))
        Assert.Equal(125.0, Num(Db.Scalar("select totalBeforeDiscount from procurementh where draftNo=@p0", draftNo)))
    End Sub

    <Fact>
    Public Sub AnnualProcurementPlan_GathersTheApprovedPlansOfItsBudgetYear()
        Dim vendor = NewVendor()
        Dim itemA = NewItem(vendor, "A"), itemB = NewItem(vendor, "B")
        ' A random year from 2100 to 2899 keeps other tests' approved plans out of this budget
        ' year.
        Dim year = (2100 + New Random().Next(0, 800)).ToString()
        Dim ppmp = FixtureNo("PPMP")
        ' An approved department plan for that year, which the annual plan gathers its lines from.
        Db.Execute("insert into procurementh (transNo, brcode, status, transDate, deliveryDate, documentDate, vendorcode, departmentCode, budgetYear, totalPaymentDue, dtAdded, addedByuser) " &
                   "values (@p0, '000', 'Approved', now(), now(), now(), @p1, 'ADMIN', @p2, 125, now(), 'manager')", ppmp, vendor, year)
        ' The lines are 2 × 25 = 50 and 3 × 25 = 75, the 125 of the header.
        Dim line = "insert into procurementl (transno, brcode, usercd, serNo, itemcd, itemnm, qty, unitPrice, UoMCode, wrhse, taxCode, taxAmount, lineTotalLocal, lineCurrency, " &
                   "lineTotalForeign, currencyCode, exchangeRate, discount, inventoryUoM, ItemsPerUnit, lnstatus, dtAdded) " &
                   "values (@p0, '000', 'manager', @p1, @p1, @p1, @p2, 25, 'PC', 'WHSEMAIN', '', 0, @p3, 'PHP', @p3, 'PHP', 1, 0, 'PC', 1, '', now())"
        Db.Execute(line, ppmp, itemA, 2, 50)
        Db.Execute(line, ppmp, itemB, 3, 75)

        Dim b = NewUserBrowser()
        b.Get("Purchasing/AnnualProcurementPlanlistForm.aspx")
        b.Click("btnNewBranch")
        ' Getting items for the year lists both of the plan's lines.
        b.Click("btnGetItem", Fields("cboBudgetYear", year))
        Dim qty = RowFields(b, "gvList", "txtItemQty")
        Assert.Equal(2, qty.Count)
        ' Raising the quantities to 4 and 6 gives (4 + 6) × 25 = 250, and the freight of 10 makes
        ' 260.
        b.Click("btnApplyChanges", Fields(qty(0), "4", qty(1), "6", "cboBudgetYear", year, "txtFreight", "10"))
        ' The budget year is sent again with the post.
        b.Click("btnPost", Fields("cboBudgetYear", year))
        Assert.Equal("Record Successfully Saved!", Alert(b))
        Assert.Equal("For Approval", b.Text("lblStatus"))
        Dim transNo = b.Text("txtTransNo")
        ' its Print button prints the plan the form shows
        Assert.Contains("../Reports/PrintReportForm.aspx", b.Html)
        b.Get("Reports/PrintReportForm.aspx")
        Assert.StartsWith("%PDF", b.Html)
        Assert.Contains("APPReport", b.Html)
        ' Back on the annual plan form, Approved sets the status, and the list shown afterwards
        ' holds the plan.
        b.Get("Purchasing/AnnualProcurementPlanForm.aspx")
        b.Click("btnApproved")
        Dim h = Db.Table("select status, budgetYear, totalBeforeDiscount, totalPaymentDue from aprocurementh where transNo=@p0", transNo).Rows(0)
        Assert.Equal("Approved", h("status"))
        Assert.Equal(250.0, Num(h("totalBeforeDiscount")))
        Assert.Equal(260.0, Num(h("totalPaymentDue")))
        ' Each annual line points through basedFrom to the lineID of a department plan line and
        ' keeps that plan's department.
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from aprocurementl l join procurementl p on p.lineID = l.basedFrom where l.transno=@p0 and p.transno=@p1 and l.departmentCode='ADMIN'", transNo, ppmp)))
        Assert.True(RowIndex(b, "gvList", transNo) >= 0)
    End Sub
#End Region

#Region "Consumption forecast and for procurement"
    <Fact>
    Public Sub ConsumptionForecast_ListsItemsForProcurement_PrintsAndIsDeactivated()
        Dim mainGroup = Code("M"), group = Code("G")
        ' A main group, and an item group with lead time 2 and order interval 3.
        Db.Execute("insert into q_maingroup (code, name) values (@p0, @p1)", mainGroup, "Main " & mainGroup)
        Db.Execute("insert into itemgroup (code, shortName, description, isActive, U_leadtime, U_orderinterval) values (@p0, @p1, @p1, 1, 2, 3)", group, "Group " & group)
        Dim vendor = NewVendor()
        ' Both items of the vendor belong to these groups, so the forecast filter lists exactly
        ' them.
        Dim itemA = NewItem(vendor, "A", group, mainGroup), itemB = NewItem(vendor, "B", group, mainGroup)
        ' item groups that other tests' fixtures leave without a short name would stop the filter's list
        Db.Execute("update itemgroup set shortName = code where shortName is null")

        Dim b = NewUserBrowser()
        b.Get("Purchasing/MonthlyConsumptionForecastListForm.aspx")
        b.Click("btnNewBranch")
        ' Searching by both groups lists one forecast box per item.
        b.Click("btnSearch", Fields("cboMainGroup", mainGroup, "cboItemGroup", group))
        Dim forecast = RowFields(b, "gvList", "txtForecast")
        Assert.Equal(2, forecast.Count)
        ' Forecasts of 10 and 20 are saved under the header shown in txtId, and they sum to 30.
        b.Click("btnSave", Fields(forecast(0), "10", forecast(1), "20"))
        Dim id = b.Text("txtId")
        Assert.Equal(30.0, Num(Db.Scalar("select sum(forecast) from q_mcl where mch_id=@p0", id)))

        ' one forecast per main group and item group a day
        Dim listed = mainGroup & ", Main " & mainGroup
        ' The list shows a forecast as the main group's code followed by its name.
        FindInList(b, "Purchasing/MonthlyConsumptionForecastListForm.aspx", listed)
        Assert.True(RowIndex(b, "gvList", listed) >= 0)
        ' A second forecast for the same groups on the same day is refused with a warning.
        b.Click("btnNewBranch")
        b.Click("btnSearch", Fields("cboMainGroup", mainGroup, "cboItemGroup", group))
        b.Click("btnSave")
        Assert.Equal("Warning:Record for maingroup and itemgroup is already existing for the current day", Alert(b))

        ' reorder point 10 x 2 lead time = 20 >= 1 on hand: both items are for procurement
        b.Get("Purchasing/MonthlyConsumptionForecastListForm.aspx")
        ' The for-procurement page filters by the same two groups.
        b.Click("btnProcurement")
        b.Click("btnsearchPopulate", Fields("cboMainGroup", mainGroup, "cboItemGroup", group))
        Assert.Contains(">" & itemA & "<", b.Html)
        Assert.Contains(">" & itemB & "<", b.Html)
        ' Print places a link to the report form, and that report returns PDF content.
        b.Click("btnPrint", Fields("cboMainGroup", mainGroup, "cboItemGroup", group))
        Assert.Contains("ForProcurementReportForm.aspx", b.Html)
        Assert.StartsWith("%PDF", b.Get("Reports/ForProcurementReportForm.aspx"))

        ' The forecast reopens from its list under the same ID.
        OpenFromList(b, "Purchasing/MonthlyConsumptionForecastListForm.aspx", listed)
        Assert.Equal(id, b.Text("txtId"))
        ' Delete and its confirmation mark the header inactive instead of removing it, and the
        ' list no longer shows it.
        b.Click("btnDelete")
        b.Click("btnConfirmDelete")
        Assert.Equal(1L, CLng(Db.Scalar("select inactive from q_mch where id=@p0", id)))
        FindInList(b, "Purchasing/MonthlyConsumptionForecastListForm.aspx", listed)
        Assert.Equal(-1, RowIndex(b, "gvList", listed))
    End Sub
#End Region

End Class
