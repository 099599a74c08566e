Imports System.Collections.Generic
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Purchasing documents from the menu's list pages: purchase request, purchase quotation, the
''' quotation comparison, purchase order, goods receipt PO (with serials), goods return and the
''' suggested order. Upstream documents a job copies from are fixture rows of the test's own SQL.
''' </summary>
Public Class PurchasingTests

#Region "Helpers"
    ''' <summary>A fixture document's number: it ends in letters, so the forms' next numbers (the last six
    ''' characters read as a number) are not pushed on by it.</summary>
    Private Shared Function FixtureNo(prefix As String) As String
        ' The prefix names the document type, so FixtureNo("PR-") gives a number that starts with
        ' Code's result for "PR-" and ends in "-FIXTR". Code is called afresh on each use, so a
        ' test that needs two fixtures of one type calls this twice.
        Return Code(prefix) & "-FIXTR"
    End Function

    ''' <summary>A new head-office user of role 1, logged in: the lines it stages are its own.</summary>
    Private Shared Function NewUserBrowser() As Browser
        ' The lower-cased value serves three times: as the login name, as usercd in the insert,
        ' and inside the display name "User " & user.
        Dim user = Code("p").ToLower()
        ' Branch '000', department 'ADMIN' and warehouse 'WHSEMAIN' are the values the tests later
        ' post in forms and query in itembranch. admin is 0, so this is an ordinary role-1 user.
        ' The password goes in through MySQL's aes_encrypt, and the plain "pw1" is what Login
        ' sends below.
        Db.Execute("insert into users (usercd, usernm, brcode, departmentCode, roleID, inactive, admin, pswrd, defaultWarehouse) " &
                   "values (@p0, @p1, '000', 'ADMIN', 1, 0, 0, aes_encrypt('pw1', 'YOUR_ENCRYPTION_KEY'), 'WHSEMAIN')", user, "User " & user)
        Dim b As New Browser
        ' Logging in before returning means every caller gets a session that can open the
        ' Purchasing pages with no further step.
        b.Login(user, "pw1")
        Return b
    End Function

    ''' <summary>A vendor paying in PHP on its own 30-day payment terms.</summary>
    Private Shared Function NewVendor() As String
        ' The payment term's code is "T" & vendor, so each vendor has a term of its own: 30
        ' StartDays from the posting date, in one installment. Fixture headers pass the same "T" &
        ' vendor as their paymentTerms.
        Dim vendor = Code("V")
        Db.Execute("insert into paymentterms (paymentTypeCode, DueDateBasedOn, StartDays, StartMonths, NoOfInstallments, isactive) values (@p0, 'Posting Date', 30, 0, 1, 1)", "T" & vendor)
        ' ECVatGroup and VatStatus start empty. The VAT-inclusive test fills both afterwards to
        ' give this vendor a tax group and a price list.
        Db.Execute("insert into vendor (code, vendorname, paymentTerms, currencyCode, isActive, ECVatGroup, VatStatus) values (@p0, @p1, @p2, 'PHP', 1, '', '')",
                   vendor, "Vendor " & vendor, "T" & vendor)
        Return vendor
    End Function

    ''' <summary>A purchasable stock item in pieces, bought from the vendor.</summary>
    Private Shared Function NewItem(vendor As String, Optional manageBy As String = "None", Optional price As Double = 10) As String
        ' The item code is also the grid text that RowField and SelectRow search for. The item
        ' name "Item <code>" is what the item search boxes are given.
        Dim item = Code("PI")
        ' purchaseItem, salesItem and invntitem are all 1, and numinbuy is 1, so one purchasing
        ' unit is one piece of stock. unitprice and lastPurchasedPrice both take price. onHand,
        ' isComitted and onOrder start at 0, so stock asserts see only what the test itself posts.
        Db.Execute("insert into item (itmcode, itmnme, itemnm, purchaseItem, salesItem, invntitem, isActive, itemType, manageItemBy, purchasingUoM, inventoryUoM, salesUOM, " &
                   "numinbuy, bomID, unitprice, lastPurchasedPrice, onHand, isComitted, onOrder, PrefVendor, dtadded) " &
                   "values (@p0, @p1, @p1, 1, 1, 1, 1, 'Items', @p2, 'PC', 'PC', 'PC', 1, 0, @p3, @p3, 0, 0, 0, @p4, now())", item, "Item " & item, manageBy, price, vendor)
        Return item
    End Function

    ''' <summary>
    ''' Each call adds a tax group of its own at rate 12. With that rate, a 100 line that is not
    ''' VAT-inclusive gives 12 of tax and a 112 total.
    ''' </summary>
    Private Shared Function NewTaxCode() As String
        Dim tax = Code("TX")
        Db.Execute("insert into taxgroup (code, name, rate, category, isactive) values (@p0, @p0, 12, 'I', 1)", tax)
        Return tax
    End Function

    Private Shared Function OnHand(item As String) As Double
        ' Sums every itembranch row of the item in WHSEMAIN. ifnull turns the empty case into 0,
        ' for example an item with no receipt yet.
        Return CDbl(Db.Scalar("select ifnull(sum(onHand),0) from itembranch where itemcode=@p0 and warehouse='WHSEMAIN'", item))
    End Function

    ''' <summary>The full field names of a control in every data row of a grid, in the rows' order.</summary>
    Private Shared Function RowFields(b As Browser, grid As String, control As String) As List(Of String)
        ' Matches WebForms row names such as "...$gvList$ctl02$txtItemQty". The $ctl<digits>$ part
        ' keeps header and footer controls outside the data rows out of the list.
        Dim names As New List(Of String)
        ' Names are collected in HTML order, so index 0 is the first data row. That is why callers
        ' pair qty(0) with price(0).
        For Each m As Match In Regex.Matches(b.Html, "name=""([^""]*\$" & grid & "\$ctl\d+\$" & control & ")""")
            ' A name found twice in the markup is kept once, so the list holds one entry per row.
            If Not names.Contains(m.Groups(1).Value) Then names.Add(m.Groups(1).Value)
        Next
        Return names
    End Function

    ''' <summary>The field name of a control in the grid row that shows the item code.</summary>
    Private Shared Function RowField(b As Browser, control As String, itemCode As String) As String
        ' Singleline lets a row's markup span lines. The lazy .*? stops each match at the first
        ' </tr> after its <tr.
        For Each row As Match In Regex.Matches(b.Html, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline)
            ' The code must be an element's whole text. ">PI1<" does not match a cell showing
            ' "PI12", so similar item codes don't pick the wrong row.
            If row.Groups(1).Value.Contains(">" & itemCode & "<") Then
                Dim m = Regex.Match(row.Groups(1).Value, "name=""([^""]*\$" & control & ")""")
                ' A row that shows the item but lacks the control is passed over, and the search
                ' goes on to later rows.
                If m.Success Then Return m.Groups(1).Value
            End If
        Next
        ' Failing with the control and the item in the message makes a missing row show up as a
        ' clear test failure, not as an empty field name posted to the page.
        Throw New Exception(control & " of " & itemCode & " not found")
    End Function

    ''' <summary>The messages the page shows through AlertMessage, heading and text together.</summary>
    Private Shared Function Alerts(b As Browser) As String
        Dim sb As New StringBuilder
        ' Each AlertMessage('heading', 'text') call on the page adds "heading | text" on a line of
        ' its own. Callers can then Assert.Contains on either part.
        For Each m As Match In Regex.Matches(b.Html, "AlertMessage\('([^']*)', '([^']*)'\)")
            sb.Append(m.Groups(1).Value).Append(" | ").Append(m.Groups(2).Value).Append(Environment.NewLine)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Clicks the Select link of the grid row that shows the text.</summary>
    Private Shared Sub SelectRow(b As Browser, grid As String, text As String, Optional fields As Dictionary(Of String, String) = Nothing)
        ' The first place where the text is the whole content of an element fixes the row that is
        ' meant.
        Dim i = b.Html.IndexOf(">" & text & "<")
        Assert.True(i >= 0, text & " is not in " & grid)
        ' The postback links are HTML-encoded in the page (&#39; for the quotes). before holds
        ' every Select link of the grid ahead of the text; after is only the first one behind it.
        Dim before = Regex.Matches(b.Html.Substring(0, i), "__doPostBack\(&#39;[^&]*" & grid & "&#39;,&#39;Select\$(\d+)&#39;\)")
        Dim after = Regex.Match(b.Html.Substring(i), "__doPostBack\(&#39;[^&]*" & grid & "&#39;,&#39;Select\$(\d+)&#39;\)")
        ' a row's Select link comes first (list pages) or last (popups) in the row
        Dim rowStart = b.Html.LastIndexOf("<tr", i)
        ' The last earlier link belongs to this row only if it lies after rowStart. Otherwise the
        ' row's own link comes after the text. For a list row "<tr>…Select$3…>PR-…<", this gives
        ' arg "3".
        Dim arg = If(before.Count > 0 AndAlso before(before.Count - 1).Index > rowStart, before(before.Count - 1).Groups(1).Value, after.Groups(1).Value)
        ' The extra fields ride along on the postback, so a form that needs a value such as
        ' cboDepartment keeps it through the selection.
        b.PostBack(grid, "Select$" & arg, fields)
    End Sub

    ''' <summary>Posts the page's form with a file in the FileUpload control, as the Upload button does.</summary>
    Private Shared Sub Upload(b As Browser, button As String, fileControl As String, fileName As String, content As String)
        ' A random boundary keeps the separator from turning up inside the field values or the
        ' uploaded content.
        Dim boundary = "----p9" & Guid.NewGuid().ToString("N")
        Dim body As New IO.MemoryStream
        ' Each string is written to the body as UTF-8 bytes, in the order given, so the parts
        ' reach the server in the order they are written here.
        Dim write = Sub(s As String)
                        Dim bytes = Encoding.UTF8.GetBytes(s)
                        body.Write(bytes, 0, bytes.Length)
                    End Sub
        ' All of the page's current form fields are resent, as a browser would send them, so the
        ' server restores the same page state before it handles the upload.
        For Each kv In b.FormFields()
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & kv.Key & """" & vbCrLf & vbCrLf & kv.Value & vbCrLf)
        Next
        ' Posting the button's name with the value "Upload" makes the server run that button's
        ' click handler.
        write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & b.FieldName(button) & """" & vbCrLf & vbCrLf & "Upload" & vbCrLf)
        ' Every file is sent as text/plain, whatever its extension, including the .html upload in
        ' the purchase request test.
        write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & b.FieldName(fileControl) & """; filename=""" & fileName & """" & vbCrLf &
              "Content-Type: text/plain" & vbCrLf & vbCrLf & content & vbCrLf)
        ' The closing boundary ends in "--", which marks the end of the multipart body.
        write("--" & boundary & "--" & vbCrLf)
        ' The form's action is read from the current page and is HTML-encoded, so it is decoded
        ' before it is resolved against the page's URL.
        Dim action = Regex.Match(b.Html, "<form[^>]*action=""([^""]*)""").Groups(1).Value
        Dim request = CType(WebRequest.Create(New Uri(New Uri(b.Url), WebUtility.HtmlDecode(action))), HttpWebRequest)
        ' Sharing the Browser's cookie container sends the logged-in session with this request,
        ' and any cookies it sets go back to the Browser.
        request.CookieContainer = b.Cookies
        request.Method = "POST"
        request.ContentType = "multipart/form-data; boundary=" & boundary
        Dim data = body.ToArray()
        Using s = request.GetRequestStream()
            s.Write(data, 0, data.Length)
        End Using
        Using response = CType(request.GetResponse(), HttpWebResponse), reader As New IO.StreamReader(response.GetResponseStream())
            ' The response replaces the Browser's page and URL, so later Click, Text and Alerts
            ' calls work on the page the upload returned.
            b.Html = reader.ReadToEnd()
            b.Url = response.ResponseUri.ToString()
        End Using
    End Sub

    ''' <summary>An open purchase request of two lines; returns its number and the lines' IDs.</summary>
    Private Shared Function FixtureRequest(items As String(), qty As Double()) As String
        ' One line is written for each item. serNo and itemcd both take the item code, and openQty
        ' equals qty, so the whole request is open to copy.
        Dim pr = FixtureNo("PR-")
        ' The header is Open, valid for one month, in department ADMIN and added by 'manager'. Its
        ' totals are left at 0.
        Db.Execute("insert into purchaserequesth (transNo, brcode, status, transDate, validUntilDate, documentDate, usercode, doctype, refNo, remarks, " &
                   "totalBeforeDiscount, discount, freight, tax, totalPaymentDue, buyer, department, currencyCode, exchangerate, dtAdded, addedByuser) " &
                   "values (@p0, '000', 'Open', now(), date_add(now(), interval 1 month), now(), 'manager', 'Item', 'REF', '', 0, 0, 0, 0, 0, '', 'ADMIN', 'PHP', 1, now(), 'manager')", pr)
        For i = 0 To items.Length - 1
            Db.Execute("insert into purchaserequestl (transno, brcode, usercd, serNo, itemcd, itemnm, qty, openQty, unitPrice, currencyCode, exchangeRate, lnstatus, wrhse, UoMCode, " &
                       "discount, inventoryUoM, ItemsPerUnit, taxCode, taxAmount, lineTotalLocal, lineCurrency, lineTotalForeign, basedfrom, basedTransno, bomID, bomClass, dtAdded) " &
                       "values (@p0, '000', 'manager', @p1, @p1, @p2, @p3, @p3, 0, 'PHP', 1, 'POSTED', 'WHSEMAIN', 'PC', 0, 'PC', 1, '', 0, 0, 'PHP', 0, '', '', '0', '', now())",
                       pr, items(i), "Item " & items(i), qty(i))
        Next
        Return pr
    End Function

    ''' <summary>An open purchase quotation of the vendor for lines of a purchase request.</summary>
    Private Shared Function FixtureQuotation(vendor As String, pr As String, items As String(), qty As Double(), price As Double) As String
        ' The quotation header uses the vendor's own "T" & vendor payment term, the same one
        ' NewVendor created.
        Dim pq = FixtureNo("PQ-")
        Db.Execute("insert into purchasequotationh (transNo, brcode, status, transDate, deliveryDate, documentDate, vendorcode, doctype, vendorRefNo, remarks, " &
                   "totalBeforeDiscount, discount, freight, tax, totalPaymentDue, buyer, paymentTerms, currencyCode, exchangerate, dtAdded, addedByuser) " &
                   "values (@p0, '000', 'Open', now(), now(), now(), @p1, 'Item', '', '', 0, 0, 0, 0, 0, '', @p2, 'PHP', 1, now(), 'manager')", pq, vendor, "T" & vendor)
        For i = 0 To items.Length - 1
            ' The request line is looked up by item code, so each item should appear once on the
            ' request for the quotation line to link back to the right line.
            Dim prLine = Db.Scalar("select lineID from purchaserequestl where transno=@p0 and itemcd=@p1", pr, items(i))
            ' Each line records basedFrom 'PR', the request number and the request line's ID. Its
            ' line totals are qty × price, for example 10 × 15 = 150 for the first vendor's line
            ' in the comparison test.
            Db.Execute("insert into purchasequotationl (transno, brcode, usercd, serNo, itemcd, itemnm, qty, openQty, unitPrice, currencyCode, exchangeRate, lnstatus, wrhse, UoMCode, " &
                       "discount, inventoryUoM, ItemsPerUnit, taxCode, taxAmount, lineTotalLocal, lineCurrency, lineTotalForeign, basedFrom, basedTransNo, basedLineID, bomID, bomClass, dtAdded) " &
                       "values (@p0, '000', 'manager', @p1, @p1, @p2, @p3, @p3, @p4, 'PHP', 1, 'POSTED', 'WHSEMAIN', 'PC', 0, 'PC', 1, '', 0, @p5, 'PHP', @p5, 'PR', @p6, @p7, '0', '', now())",
                       pq, items(i), "Item " & items(i), qty(i), price, qty(i) * price, pr, prLine)
        Next
        Return pq
    End Function

    ''' <summary>An open purchase order of the vendor, with its lines on order in the main warehouse.</summary>
    Private Shared Function FixtureOrder(vendor As String, items As String(), qty As Double()) As String
        ' Every order line has a fixed unit price of 10 and vatinc 'N'. This fixture does not
        ' write itembranch.
        Dim po = FixtureNo("PO-")
        Db.Execute("insert into purchaseorderh (transNo, brcode, status, transDate, deliveryDate, documentDate, vendorcode, doctype, vendorRefNo, vendorContactPerson, remarks, " &
                   "totalBeforeDiscount, discount, freight, tax, totalPaymentDue, buyer, paymentTerms, currencyCode, exchangerate, PurchaseRequisition, PurchaseOrderReference, dtAdded, addedByUser) " &
                   "values (@p0, '000', 'Open', now(), now(), now(), @p1, 'Item', '', '', '', 0, 0, 0, 0, 0, '', @p2, 'PHP', 1, '', '', now(), 'manager')", po, vendor, "T" & vendor)
        For i = 0 To items.Length - 1
            ' The line totals are qty × 10, for example 4 → 40. That is the totalBeforeDiscount
            ' the totals test then writes into the header.
            Db.Execute("insert into purchaseorderl (transno, brcode, usercd, serNo, itemcd, itemnm, qty, openQty, unitPrice, currencyCode, exchangeRate, lnstatus, wrhse, UoMCode, " &
                       "discount, discountAmount, vatinc, inventoryUoM, ItemsPerUnit, taxCode, taxAmount, lineTotalLocal, lineCurrency, lineTotalForeign, bomID, bomClass, dtAdded) " &
                       "values (@p0, '000', 'manager', @p1, @p1, @p2, @p3, @p3, 10, 'PHP', 1, 'POSTED', 'WHSEMAIN', 'PC', 0, 0, 'N', 'PC', 1, '', 0, @p4, 'PHP', @p4, 0, '', now())",
                       po, items(i), "Item " & items(i), qty(i), qty(i) * 10)
        Next
        Return po
    End Function

    ''' <summary>An open goods receipt PO of the vendor whose lines are in stock in the main warehouse.</summary>
    Private Shared Function FixtureReceipt(vendor As String, items As String(), qty As Double()) As String
        ' The receipt's lines are priced at 10 each, like the order fixture's.
        Dim grpo = FixtureNo("GRPO-")
        Db.Execute("insert into grpoh (transNo, brcode, status, transDate, deliveryDate, documentDate, vendorcode, doctype, vendorRefNo, vendorContactPerson, remarks, " &
                   "totalBeforeDiscount, discount, freight, tax, totalPaymentDue, buyer, paymentTerms, currencyCode, exchangerate, PurchaseRequisition, PurchaseOrderReference, " &
                   "receivingSlip, dtAdded, addedByUser) " &
                   "values (@p0, '000', 'Open', now(), now(), now(), @p1, 'Item', '', '', '', 0, 0, 0, 0, 0, '', @p2, 'PHP', 1, '', '', '', now(), 'manager')", grpo, vendor, "T" & vendor)
        For i = 0 To items.Length - 1
            Db.Execute("insert into grpol (transno, brcode, usercd, serNo, itemcd, itemnm, qty, openQty, unitPrice, currencyCode, exchangeRate, lnstatus, wrhse, UoMCode, " &
                       "discount, vatinc, inventoryUoM, ItemsPerUnit, taxCode, taxAmount, lineTotalLocal, lineCurrency, lineTotalForeign, bomID, bomClass, dtAdded) " &
                       "values (@p0, '000', 'manager', @p1, @p1, @p2, @p3, @p3, 10, 'PHP', 1, 'POSTED', 'WHSEMAIN', 'PC', 0, 'N', 'PC', 1, '', 0, @p4, 'PHP', @p4, 0, '', now())",
                       grpo, items(i), "Item " & items(i), qty(i), qty(i) * 10)
            ' An itembranch row with onHand equal to the received quantity gives the return test
            ' stock to lower. With 5 and 8 received, returns of 2 each leave 3 and 6.
            Db.Execute("insert into itembranch (itemcode, brcode, warehouse, onHand, isComitted, onOrder) values (@p0, '000', 'WHSEMAIN', @p1, 0, 0)", items(i), qty(i))
        Next
        Return grpo
    End Function

    ''' <summary>Picks the vendor in a document form's vendor search pop-up.</summary>
    ''' <summary>The document's entry in the Print dropdown, when the module has a print layout.</summary>
    Private Shared Sub AssertPrintLink(b As Browser, moduleID As Integer, transNo As String)
        ' The smallest layoutID among the module's active layouts of docType 'I' is the one
        ' expected in the link. moduleID is passed as text.
        Dim layout = Db.Scalar("select min(layoutID) from rptlout where moduleID=@p0 and docType='I' and isActive=1", moduleID.ToString())
        ' min over no rows comes back as DBNull, so a module with no layout is not asserted on at
        ' all.
        If layout Is Nothing OrElse IsDBNull(layout) Then Return
        ' The expected entry carries the module, the layout and the document number as the m, l
        ' and t query values.
        Assert.Contains("../Reports/PrintReportForm.aspx?m=" & moduleID & "&l=" & layout.ToString() & "&t=" & transNo, b.Html)
    End Sub

    Private Shared Sub PickVendor(b As Browser, searchBox As String, searchButton As String, grid As String, vendor As String)
        ' The search box gets "Vendor <code>", the name NewVendor stores. The resulting row is
        ' then picked by the vendor code.
        b.Click(searchButton, Fields(searchBox, "Vendor " & vendor))
        SelectRow(b, grid, vendor)
    End Sub

    ''' <summary>A new purchase order of the vendor with one line of the item, added with the VAT-inclusive default given.</summary>
    Private Shared Function NewOrderWithItem(vendor As String, item As String, vatInc As String) As Browser
        ' Each order starts from a fresh user, so the staged lines it leaves are that user's
        ' alone.
        Dim b = NewUserBrowser()
        b.Get("Purchasing/PurchaseOrderListForm.aspx")
        b.Click("btnNewBranch")
        PickVendor(b, "txtSearchCustomer", "btnSearchCustomer", "gvCustomerList", vendor)
        b.Click("btnSearchItem", Fields("txtSearchItem", "Item " & item))
        ' Only the first row's checkbox is ticked, so the item search must list this item first.
        ' cboDefVatInc goes with the Select postback so the new line takes that VAT-inclusive
        ' default.
        b.Click("btnSelect", New Dictionary(Of String, String) From {{RowFields(b, "gvItemList", "chkRow")(0), "on"}, {"cboDefVatInc", vatInc}})
        Return b
    End Function
#End Region

#Region "Purchase request"
    ''' <summary>
    ''' Runs a purchase request from a new form through draft, attachment, posting, printing and
    ''' closing.
    ''' </summary>
    <Fact>
    Public Sub PurchaseRequestIsPostedWithItsAttachmentListedAndClosed()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor), c = NewItem(vendor)
        Dim b = NewUserBrowser()
        b.Get("Purchasing/purchaseRequestListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("PurchaseRequestForm.aspx", b.Url)
        Assert.Equal("New", b.Text("lblStatus"))

        ' items by the search pop-up, then quantities and prices in the grid
        For Each item In {a, c}
            ' cboDepartment is sent on every postback of this form so the department stays ADMIN.
            b.Click("btnSearchItem", Fields("txtSearchItem", "Item " & item, "cboDepartment", "ADMIN"))
            b.Click("btnSelect", New Dictionary(Of String, String) From {{RowField(b, "chkRow", item), "on"}, {"cboDepartment", "ADMIN"}})
        Next
        ' The two lists are in row order, so qty(i) and price(i) belong to the same line.
        Dim qty = RowFields(b, "gvList", "txtItemQty"), price = RowFields(b, "gvList", "txtUnitPrice")
        Assert.Equal(2, qty.Count)
        ' 3 × 10 + 5 × 20 = 130, which the form shows as "130.00".
        b.Click("btnApplyChanges", New Dictionary(Of String, String) From {{qty(0), "3"}, {qty(1), "5"}, {price(0), "10"}, {price(1), "20"}})
        Assert.Equal("130.00", b.Text("txtTotalBeforeDiscount"))

        ' without an attachment the request is kept as a draft
        b.Click("btnPost")
        ' Posting without an attachment still saves the request, under a number beginning
        ' "Draft-PR-000-".
        Dim draft = b.Text("txtTransNo")
        Assert.StartsWith("Draft-PR-000-", draft)
        Assert.Equal("Draft", Db.Scalar("select status from purchaserequesth where transNo=@p0", draft))

        ' Opens the attachment dialog first, so the page the upload posts is the one that holds
        ' the upload controls.
        b.Click("uploadModal")
        Upload(b, "UploadFileAttachment", "FileUploadAttatchement", "quote.txt", "the supplier's quotation")
        Assert.Contains("File Successfully Saved!", Alerts(b))
        ' Exactly one fileattachment row is filed under the draft number after the first upload.
        Assert.Equal(1L, CLng(Db.Scalar("select count(*) from fileattachment where transNo=@p0 and parentModule='PurchaseRequestForm'", draft)))
        ' the attachment opens from its folder; a page stored there opens without running its script
        Upload(b, "UploadFileAttachment", "FileUploadAttatchement", "quote.html", "<p>the supplier's quotation</p>")
        ' Files are kept under branch 000, the form's name and the draft number, so both uploads
        ' sit in one folder.
        Dim folder = Browser.BaseUrl & "Uploads/000/PurchaseRequestForm/" & draft & "/"
        Assert.Equal("the supplier's quotation", New WebClient().DownloadString(folder & "quote.txt"))
        Using page = WebRequest.Create(folder & "quote.html").GetResponse()
            ' The header must be exactly "sandbox".
            Assert.Equal("sandbox", page.Headers("Content-Security-Policy"))
        End Using

        ' With an attachment on file, the second post gives a real number: "PR-" then "000-" then
        ' six digits.
        b.Click("btnPost")
        Dim pr = b.Text("txtTransNo")
        Assert.Matches("^PR-000-\d{6}$", pr)
        Assert.Equal("Open", Db.Scalar("select status from purchaserequesth where transNo=@p0", pr))
        Assert.Equal("ADMIN", Db.Scalar("select department from purchaserequesth where transNo=@p0", pr))
        ' The open quantities add up to the posted 3 + 5 = 8.
        Assert.Equal(8D, CDec(Db.Scalar("select sum(openQty) from purchaserequestl where transno=@p0", pr)))

        b.Get("Purchasing/purchaseRequestListForm.aspx")
        SelectRow(b, "gvList", pr)
        Assert.Equal(pr, b.Text("txtTransNo"))
        ' its Print button prints the request the form shows
        Assert.Contains("../Reports/PrintReportForm.aspx", b.Html)
        ' The print page takes no query string here, so it prints from the session's current
        ' document and forwards to DisplayPrintForm. Its body starts with the PDF signature.
        b.Get("Reports/PrintReportForm.aspx")
        Assert.EndsWith("/Reports/DisplayPrintForm.aspx", b.Url)
        Assert.StartsWith("%PDF", b.Html)

        b.Get("Purchasing/purchaseRequestListForm.aspx")
        SelectRow(b, "gvList", pr)
        ' Closing sets the header to Closed and every line's openQty to 0, and the request drops
        ' out of the list the page shows next.
        b.Click("btnClose")
        Assert.Equal("Closed", Db.Scalar("select status from purchaserequesth where transNo=@p0", pr))
        Assert.Equal(0D, CDec(Db.Scalar("select sum(openQty) from purchaserequestl where transno=@p0", pr)))
        Assert.DoesNotContain(">" & pr & "<", b.Html)
    End Sub

    ''' <summary>
    ''' Copies an approved annual procurement plan into a request and checks that the plan's open
    ''' quantity is used up.
    ''' </summary>
    <Fact>
    Public Sub PurchaseRequestCopiesTheApprovedAnnualPlanAndLowersItsOpenQuantity()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor), c = NewItem(vendor)
        Dim app = FixtureNo("APP")
        ' The plan header is Approved, with budget year 2100 and a total of 110.
        Db.Execute("insert into aprocurementh (transNo, brcode, status, transDate, deliveryDate, documentDate, vendorcode, vendorRefNo, remarks, totalBeforeDiscount, discount, freight, tax, " &
                   "totalPaymentDue, buyer, budgetYear, paymentTerms, currencyCode, exchangerate, dtAdded, addedByuser) " &
                   "values (@p0, '000', 'Approved', now(), now(), now(), '', '', '', 110, 0, 0, 0, 110, '', '2100', '', 'PHP', 1, now(), 'manager')", app)
        ' basedFrom is the plan line's own project plan line; a null one would hide every project plan line from the next plan
        Dim line = "insert into aprocurementl (transno, brcode, usercd, serNo, itemcd, itemnm, qty, openQty, unitPrice, UoMCode, wrhse, departmentCode, bomClass, bomID, basedFrom, lnstatus, dtAdded) " &
                   "values (@p0, '000', 'manager', @p1, @p1, @p1, @p2, @p2, 10, 'PC', 'WHSEMAIN', 'ADMIN', '', 0, '0', 'POSTED', now())"
        ' The plan lines are 4 and 7, at 10 each, which gives the header's 110.
        Db.Execute(line, app, a, 4)
        Db.Execute(line, app, c, 7)

        Dim b = NewUserBrowser()
        b.Get("Purchasing/purchaseRequestListForm.aspx")
        b.Click("btnNewBranch")
        ' cboDepartment is sent on each step of the copy so the department is kept from the copy
        ' button through to posting.
        b.Click("btnCopyFrom", Fields("cboDepartment", "ADMIN"))
        b.Click("btnSearchTransNo", Fields("txtFindTransNo", app, "cboDepartment", "ADMIN"))
        SelectRow(b, "gvCopyFrom", app, Fields("cboDepartment", "ADMIN"))
        Assert.Equal("Based From: " & app, b.Text("txtRemarks"))
        Assert.Equal(2, RowFields(b, "gvList", "txtItemQty").Count)
        b.Click("uploadModal")
        ' The attachment is uploaded before posting, since the first test shows a request without
        ' one stays a draft.
        Upload(b, "UploadFileAttachment", "FileUploadAttatchement", "plan.txt", "the plan's page")
        b.Click("btnApplyChanges", Fields("cboDepartment", "ADMIN"))
        b.Click("btnPost", Fields("cboDepartment", "ADMIN"))
        Dim pr = b.Text("txtTransNo")
        Assert.Matches("^PR-000-\d{6}$", pr)
        ' 4 + 7 = 11 is copied onto the request lines whose basedFrom is 'APPP'.
        Assert.Equal(11D, CDec(Db.Scalar("select sum(openQty) from purchaserequestl where transno=@p0 and basedFrom='APPP'", pr)))
        ' The plan's lines give up all 11, leaving an open quantity of 0.
        Assert.Equal(0D, CDec(Db.Scalar("select sum(openQty) from aprocurementl where transno=@p0", app)))
    End Sub

    <Fact>
    Public Sub PurchaseRequestWithoutItemsIsNotPosted()
        Dim b = NewUserBrowser()
        b.Get("Purchasing/purchaseRequestListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnApplyChanges")
        b.Click("btnPost")
        Assert.Contains("Please add an item first before posting.", Alerts(b))
        ' Counting headers by the new user's own code (txtUserCode) means 0 proves that not even a
        ' draft was saved.
        Assert.Equal(0L, CLng(Db.Scalar("select count(*) from purchaserequesth where addedByuser=@p0", b.Text("txtUserCode"))))
    End Sub
#End Region

#Region "Purchase quotation"
    <Fact>
    Public Sub PurchaseQuotationCopiesTheRequestAndIsPosted()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor), c = NewItem(vendor)
        ' Request lines of 4 and 6 are ready to be copied.
        Dim pr = FixtureRequest({a, c}, {4, 6})
        Dim b = NewUserBrowser()
        b.Get("Purchasing/PurchaseQuotationListForm.aspx")
        b.Click("btnNewBranch")
        PickVendor(b, "txtSearchvendor", "btnSearchvendor", "gvvendorList", vendor)
        Assert.Equal(vendor, b.Text("txtvendorCode"))
        ' The delivery date is expected 30 days from today, in MM/dd/yyyy.
        Assert.Equal(Now.AddDays(30).ToString("MM/dd/yyyy"), b.Text("txtDeliveryDate"))

        b.Click("btnCopyFrom")
        SelectRow(b, "gvCopyFrom", pr)
        Assert.Equal("Based From: " & pr, b.Text("txtRemarks"))
        Dim qty = RowFields(b, "gvList", "txtItemQty"), price = RowFields(b, "gvList", "txtUnitPrice")
        Assert.Equal(2, qty.Count)
        ' 4 × 12 + 6 × 7 = 48 + 42 = 90.
        b.Click("btnApplyChanges", New Dictionary(Of String, String) From {{qty(0), "4"}, {qty(1), "6"}, {price(0), "12"}, {price(1), "7"}})
        Assert.Equal("90.00", b.Text("txtTotalBeforeDiscount"))
        b.Click("btnPost")
        Dim pq = b.Text("txtTransNo")
        Assert.Matches("^PQ-000-\d{6}$", pq)
        Assert.Equal(vendor, Db.Scalar("select vendorcode from purchasequotationh where transNo=@p0 and status='Open'", pq))
        ' Both quotation lines point back to the request with basedFrom 'PR'.
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from purchasequotationl where transno=@p0 and basedFrom='PR' and basedTransNo=@p1", pq, pr)))

        b.Get("Purchasing/PurchaseQuotationListForm.aspx")
        SelectRow(b, "gvList", pq)
        Assert.Contains("../Reports/PrintReportForm.aspx", b.Html)
        b.Get("Reports/PrintReportForm.aspx")
        Assert.StartsWith("%PDF", b.Html)

        b.Get("Purchasing/PurchaseQuotationListForm.aspx")
        SelectRow(b, "gvList", pq)
        b.Click("btnClose")
        Assert.Equal("Closed", Db.Scalar("select status from purchasequotationh where transNo=@p0", pq))
    End Sub

    <Fact>
    Public Sub PurchaseQuotationNeedsAVendor()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor)
        Dim b = NewUserBrowser()
        b.Get("Purchasing/PurchaseQuotationListForm.aspx")
        b.Click("btnNewBranch")
        ' The item is added through its edit pop-up with a quantity of 2 and a price of 9, and no
        ' vendor is ever picked.
        b.Click("btnSearchItem", Fields("txtSearchItem", a))
        SelectRow(b, "gvItemList", a)
        b.Click("btnSaveEdit", Fields("txtQty", "2", "txtPrice", "9"))
        ' A delivery date is supplied, so the only thing left missing at posting is the vendor.
        b.Click("btnApplyChanges", Fields("txtDeliveryDate", Now.ToString("MM/dd/yyyy")))
        b.Click("btnPost")
        Assert.Contains("Please select a vendor.", Alerts(b))
    End Sub
#End Region

#Region "Quotation comparison"
    <Fact>
    Public Sub QuotationComparisonTurnsTheChosenQuotationIntoAnOrder()
        Dim v1 = NewVendor(), v2 = NewVendor()
        Dim a = NewItem(v1), c = NewItem(v1)
        ' Request lines are 10 of a and 3 of c.
        Dim pr = FixtureRequest({a, c}, {10, 3})
        ' the first vendor also quotes a second line, which stays open
        Dim pq1 = FixtureQuotation(v1, pr, {a, c}, {10, 3}, 15)
        Dim pq2 = FixtureQuotation(v2, pr, {a}, {10}, 12)
        Dim b = NewUserBrowser()
        b.Get("Purchasing/PQComparisonForm.aspx")
        b.Click("btnSearchItem", Fields("txtSearchItem", a))
        ' Selecting the request's row in the item pop-up fills txtItemCode with a, and the filter
        ' then lists every quotation of that line.
        SelectRow(b, "gvItemList", pr)
        Assert.Equal(a, b.Text("txtItemCode"))
        b.Click("btnFilter")
        Assert.Contains(">" & pq1 & "<", b.Html)
        Assert.Contains(">" & pq2 & "<", b.Html)

        ' the cheaper quotation of the second vendor is chosen
        Dim i = b.Html.IndexOf(">" & pq2 & "<")
        Dim chk = Regex.Matches(b.Html.Substring(0, i), "name=""([^""]*chkPQ)""")
        b.Click("btnApplyChanges", New Dictionary(Of String, String) From {{chk(chk.Count - 1).Groups(1).Value, "on"}})
        Assert.Contains("PO Successfully Created.", Alerts(b))
        ' The new order's number is the text between "PO TransNo is " and the next period in the
        ' alert.
        Dim po = Regex.Match(Alerts(b), "PO TransNo is ([^.]*)\.").Groups(1).Value
        Assert.Equal(v2, Db.Scalar("select vendorcode from purchaseorderh where transNo=@p0", po))
        ' The order takes the chosen quotation's price of 12, not the first vendor's 15.
        Assert.Equal(12D, CDec(Db.Scalar("select unitPrice from purchaseorderl where transno=@p0 and itemcd=@p1", po, a)))
        Assert.Equal("Closed", Db.Scalar("select status from purchasequotationh where transNo=@p0", pq2))
        ' pq1 stays Open while pq2 is Closed.
        Assert.Equal("Open", Db.Scalar("select status from purchasequotationh where transNo=@p0", pq1))
    End Sub

    <Fact>
    Public Sub QuotationComparisonNeedsOneChoice()
        Dim v1 = NewVendor(), v2 = NewVendor()
        Dim a = NewItem(v1)
        Dim pr = FixtureRequest({a}, {5})
        FixtureQuotation(v1, pr, {a}, {5}, 15)
        FixtureQuotation(v2, pr, {a}, {5}, 12)
        Dim b = NewUserBrowser()
        b.Get("Purchasing/PQComparisonForm.aspx")
        b.Click("btnSearchItem", Fields("txtSearchItem", a))
        SelectRow(b, "gvItemList", pr)
        b.Click("btnFilter")
        b.Click("btnApplyChanges")
        Assert.Contains("Please select a record.", Alerts(b))
        ' Every row's checkbox is ticked, so the second apply has two choices and is refused.
        Dim all As New Dictionary(Of String, String)
        For Each n In RowFields(b, "gvList", "chkPQ")
            all(n) = "on"
        Next
        b.Click("btnApplyChanges", all)
        Assert.Contains("Kindly select only one record.", Alerts(b))
    End Sub
#End Region

#Region "Purchase order"
    <Fact>
    Public Sub PurchaseOrderFromAQuotationIsDraftedPostedPrintedAndClosed()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor), c = NewItem(vendor)
        Dim tax = NewTaxCode()
        ' Request lines are 2 and 3, quoted at 50 each.
        Dim pr = FixtureRequest({a, c}, {2, 3})
        Dim pq = FixtureQuotation(vendor, pr, {a, c}, {2, 3}, 50)
        Dim b = NewUserBrowser()
        b.Get("Purchasing/PurchaseOrderListForm.aspx")
        b.Click("btnNewBranch")
        PickVendor(b, "txtSearchCustomer", "btnSearchCustomer", "gvCustomerList", vendor)
        Assert.Equal(vendor, b.Text("txtVendorCode"))
        b.Click("btnCopyFrom")
        ' cboDefVatInc 'N' goes with the copy postback so the copied lines take that default.
        SelectRow(b, "gvCopyFrom", pq, Fields("cboDefVatInc", "N"))
        Assert.Equal(2, RowFields(b, "gvList", "txtItemQty").Count)

        ' a line duplicated, then every line taxed
        b.Click("btnrowdup", Fields("hiddenItemCode", a))
        Assert.Equal(3, RowFields(b, "gvList", "txtItemQty").Count)
        Dim f As New Dictionary(Of String, String) From {{"cboDefVatInc", "N"}}
        ' The tax code is set on each of the three rows, so the count of taxed lines after posting
        ' is 3.
        For Each n In RowFields(b, "gvList", "cboGvTaxCode")
            f(n) = tax
        Next
        b.Click("btnApplyChanges", f)
        b.Click("btnSaveAsDraft")
        Dim draft = b.Text("txtTransNo")
        ' A saved draft gets a number starting "DRAFT-PO-", which is kept in draftNo rather than
        ' transNo.
        Assert.StartsWith("DRAFT-PO-", draft)
        Assert.Equal("Draft", Db.Scalar("select status from purchaseorderh where draftNo=@p0", draft))

        b.Get("Purchasing/PurchaseOrderListForm.aspx")
        SelectRow(b, "gvList", draft)
        ' Posting the draft picked from the list gives it a real PO number.
        b.Click("btnPost")
        Dim po = b.Text("txtTransNo")
        Assert.Matches("^PO-000-\d{6}$", po)
        Assert.Equal("Open", Db.Scalar("select status from purchaseorderh where transNo=@p0", po))
        Assert.Equal(3L, CLng(Db.Scalar("select count(*) from purchaseorderl where transno=@p0 and taxCode=@p1", po, tax)))
        Assert.Equal("Closed", Db.Scalar("select status from purchasequotationh where transNo=@p0", pq))
        ' c's line was not duplicated, so its onOrder in WHSEMAIN is exactly its 3.
        Assert.Equal(3D, CDec(Db.Scalar("select onOrder from itembranch where itemcode=@p0 and warehouse='WHSEMAIN'", c)))

        b.Get("Purchasing/PurchaseOrderListForm.aspx")
        SelectRow(b, "gvList", po)
        ' 23 is the module passed for the order's print layout.
        AssertPrintLink(b, 23, po)
        b.Click("btnClose")
        Assert.Equal("Closed", Db.Scalar("select status from purchaseorderh where transNo=@p0", po))
        ' Closing the order takes c's 3 back off onOrder, leaving 0.
        Assert.Equal(0D, CDec(Db.Scalar("select onOrder from itembranch where itemcode=@p0 and warehouse='WHSEMAIN'", c)))
    End Sub

    <Fact>
    Public Sub PurchaseOrderLinesNeedATaxCode()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor)
        ' The order is started with VAT-inclusive 'Y' and no tax code on the line.
        Dim b = NewOrderWithItem(vendor, a, "Y")
        b.Click("btnApplyChanges", Fields("cboDefVatInc", "Y"))
        Assert.Contains("invalid Tax Code for item code " & a, Alerts(b))
        ' Posting after a failed Apply Changes is refused with its own alert.
        b.Click("btnPost")
        Assert.Contains("Kindly click the Apply Changes button before posting.", Alerts(b))
    End Sub

    <Fact>
    Public Sub PurchaseOrderDuplicateIsPostedAsANewOrder()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor)
        Dim tax = NewTaxCode()
        Dim po = FixtureOrder(vendor, {a}, {4})
        ' The fixture lines have an empty tax code. Giving them the new code lets the duplicate
        ' pass Apply Changes.
        Db.Execute("update purchaseorderl set taxCode=@p1 where transno=@p0", po, tax)
        Dim b = NewUserBrowser()
        b.Get("Purchasing/PurchaseOrderListForm.aspx")
        SelectRow(b, "gvList", po)
        ' After Duplicate the vendor is picked again before the copy is applied and posted.
        b.Click("btnDuplicate")
        PickVendor(b, "txtSearchCustomer", "btnSearchCustomer", "gvCustomerList", vendor)
        b.Click("btnApplyChanges", Fields("cboDefVatInc", "N"))
        b.Click("btnPost")
        Dim copy = b.Text("txtTransNo")
        Assert.Matches("^PO-000-\d{6}$", copy)
        Assert.Equal(vendor, Db.Scalar("select vendorcode from purchaseorderh where transNo=@p0 and status='Open'", copy))
        ' The copy keeps the source line's quantity of 4 as its open quantity.
        Assert.Equal(4D, CDec(Db.Scalar("select openqty from purchaseorderl where transno=@p0 and itemcd=@p1", copy, a)))
    End Sub

    <Fact>
    Public Sub PurchaseOrderLineNotVatInclusiveAddsTheTax()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor)
        Dim tax = NewTaxCode()
        ' The new price list's number is the largest existing listnum plus 1, or 1 when there are
        ' none.
        Db.Execute("insert into pricelist (listname, listnum, isactive) select @p0, ifnull(max(listnum), 0) + 1, 1 from pricelist", "L" & vendor)
        ' The vendor gets the new tax group, VatStatus 'L' and the new list's number.
        Db.Execute("update vendor set ECVatGroup=@p1, VatStatus='L', listnum=(select listnum from pricelist where listname=@p2) where code=@p0", vendor, tax, "L" & vendor)
        ' The item is priced at 100 on that list for branch 000.
        Db.Execute("insert into prclst (listname, itemcode, brcode, price) values (@p0, @p1, '000', 100)", "L" & vendor, a)
        Dim b = NewOrderWithItem(vendor, a, "N")
        ' The staged line is read back by item under an empty transno, since the order is not yet
        ' saved.
        Dim line = Db.Table("select vatinc, taxAmount, lineTotalLocal from purchaseorderl where transno='' and itemcd=@p0", a).Rows(0)
        Assert.Equal("N", line("vatinc"))
        Assert.Equal(12D, CDec(line("taxAmount")))
        ' With vatinc 'N', 12% is added on top of 100: taxAmount 12 and a line total of 112.
        Assert.Equal(112D, CDec(line("lineTotalLocal")))
    End Sub

    <Fact>
    Public Sub PurchaseOrderDraftIsSavedAfterAFailedSave()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor)
        Dim tax = NewTaxCode()
        Dim b = NewOrderWithItem(vendor, a, "Y")
        ' The tax code is set on the order's only row.
        b.Click("btnApplyChanges", New Dictionary(Of String, String) From {{RowFields(b, "gvList", "cboGvTaxCode")(0), tax}, {"cboDefVatInc", "Y"}})
        ' a mistyped freight fails the first save; the corrected one saves the draft with its line
        b.Click("btnSaveAsDraft", Fields("txtFreight", "x"))
        ' The first save, with freight "x", must report "Not Saved!".
        Assert.Contains("Not Saved!", Alerts(b))
        b.Click("btnSaveAsDraft", Fields("txtFreight", "0"))
        Dim draft = b.Text("txtTransNo")
        Assert.Equal("Draft", Db.Scalar("select status from purchaseorderh where draftNo=@p0", draft))
        ' The retried save keeps the line, filed under the draft number.
        Assert.Equal(1L, CLng(Db.Scalar("select count(*) from purchaseorderl where transno=@p0 and itemcd=@p1", draft, a)))
    End Sub
#End Region

#Region "Goods receipt PO"
    <Fact>
    Public Sub GoodsReceiptFromAnOrderRaisesStockAndLowersTheOpenQuantity()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor), c = NewItem(vendor)
        ' Order lines are 4 of a and 6 of c, at 10 each.
        Dim po = FixtureOrder(vendor, {a, c}, {4, 6})
        ' Only c's line carries a discount of 10.
        Db.Execute("update purchaseorderl set discount=10 where transno=@p0 and itemcd=@p1", po, c)
        Dim b = NewUserBrowser()
        b.Get("Purchasing/GoodsReceiptPurchaseOrderListForm.aspx")
        b.Click("btnNewBranch")
        PickVendor(b, "txtSearchCustomer", "btnSearchCustomer", "gvCustomerList", vendor)
        b.Click("btnCopyFrom")
        SelectRow(b, "gvCopyFrom", po)
        ' StartsWith is used, since the remarks may carry more after the order number.
        Assert.StartsWith("Based From: " & po, b.Text("txtRemarks"))
        Dim qty = RowFields(b, "gvList", "txtItemQty")
        Assert.Equal(2, qty.Count)
        ' the whole of the first line and half of the second
        b.Click("btnApplyChanges", New Dictionary(Of String, String) From {{RowField(b, "txtItemQty", a), "4"}, {RowField(b, "txtItemQty", c), "3"}})
        b.Click("btnPost")
        Dim grpo = b.Text("txtTransNo")
        Assert.Matches("^GRPO-000-\d{6}$", grpo)
        ' 24 is the module passed for the receipt's print layout.
        AssertPrintLink(b, 24, grpo)
        ' Receiving 4 of a and 3 of c raises WHSEMAIN stock to exactly those numbers, because
        ' NewItem starts at 0.
        Assert.Equal(4D, OnHand(a))
        Assert.Equal(3D, OnHand(c))
        ' the changed line keeps its own 10% discount
        Assert.Equal(10D, CDec(Db.Scalar("select discount from grpol where transno=@p0 and itemcd=@p1", grpo, c)))
        ' Open quantities fall to 4 − 4 = 0 and 6 − 3 = 3.
        Assert.Equal(0D, CDec(Db.Scalar("select openQty from purchaseorderl where transno=@p0 and itemcd=@p1", po, a)))
        Assert.Equal(3D, CDec(Db.Scalar("select openQty from purchaseorderl where transno=@p0 and itemcd=@p1", po, c)))
        ' c still has 3 open, so the order stays Open.
        Assert.Equal("Open", Db.Scalar("select status from purchaseorderh where transNo=@p0", po))

        b.Get("Purchasing/GoodsReceiptPurchaseOrderListForm.aspx")
        SelectRow(b, "gvList", grpo)
        Assert.Equal(grpo, b.Text("txtTransNo"))
    End Sub

    <Fact>
    Public Sub GoodsReceiptFromAnOrderKeepsTheOrderTotals()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor)
        Dim po = FixtureOrder(vendor, {a}, {4})
        ' The header is set to 40 + 4.8 = 44.8 while the fixture lines keep a tax of 0. The
        ' receipt must carry the header's 44.80, not a figure worked out from the lines.
        Db.Execute("update purchaseorderh set totalBeforeDiscount=40, tax=4.8, totalPaymentDue=44.8 where transNo=@p0", po)
        Dim b = NewUserBrowser()
        b.Get("Purchasing/GoodsReceiptPurchaseOrderListForm.aspx")
        b.Click("btnNewBranch")
        PickVendor(b, "txtSearchCustomer", "btnSearchCustomer", "gvCustomerList", vendor)
        b.Click("btnCopyFrom")
        SelectRow(b, "gvCopyFrom", po)
        Assert.Equal("44.80", b.Text("txtTotalPaymentDue"))
        b.Click("btnApplyChanges")
        b.Click("btnPost")
        Dim grpo = b.Text("txtTransNo")
        Assert.Equal(44.8D, CDec(Db.Scalar("select totalPaymentDue from grpoh where transNo=@p0", grpo)))
    End Sub

    <Fact>
    Public Sub GoodsReceiptOfASerialItemNeedsItsSerialsAndCreatesThem()
        Dim vendor = NewVendor()
        ' A serial-managed item priced at 50.
        Dim s = NewItem(vendor, "Serial", 50)
        Dim b = NewUserBrowser()
        b.Get("Purchasing/GoodsReceiptPurchaseOrderListForm.aspx")
        b.Click("btnNewBranch")
        PickVendor(b, "txtSearchCustomer", "btnSearchCustomer", "gvCustomerList", vendor)
        b.Click("btnSearchItem", Fields("txtSearchItem", "Item " & s))
        ' WHSEMAIN goes with the selection so the line is received into the warehouse OnHand
        ' reads.
        b.Click("btnSelect", New Dictionary(Of String, String) From {{RowFields(b, "gvItemList", "chkRow")(0), "on"}, {"cboWarehouse", "WHSEMAIN"}})
        b.Click("btnApplyChanges", New Dictionary(Of String, String) From {{RowFields(b, "gvList", "txtItemQty")(0), "2"}})
        ' A delivery date is posted, so the refusal can only come from the missing serials.
        b.Click("btnPost", Fields("txtDeliveryDate", Now.ToString("MM/dd/yyyy")))
        Assert.Contains("Please enter a serial/batch no for item", Alerts(b))

        ' Selecting row 0 of the grid opens the serial pop-up for that line.
        b.PostBack("gvList", "Select$0")
        Assert.Equal(s, b.Text("txtItemCodePop"))
        Dim prefix = "SN" & s & "-"
        ' a serial already entered for this receipt is refused
        b.Click("btnAddSerialNoPop", Fields("txtSerialNoPop", prefix & "001"))
        b.Click("btnAddSerialNoPop", Fields("txtSerialNoPop", prefix & "001"))
        Assert.Contains("Serial number already exists", b.Text("lblSerialPopStat"))
        ' A postback selects the first row of the serial grid before the serials are created
        ' automatically.
        b.PostBack("gvSerial", "Select$0")
        ' Auto-create runs from the prefix and the starting number "001". It brings the selected
        ' total to the line's 2, which gives prefix001 and prefix002.
        b.Click("btnAutoCreate", Fields("txtString", prefix, "txtNumber", "001"))
        Assert.Equal("2.00", b.Text("lblTotalSelected"))
        b.Click("btnSerialPopClose")
        b.Click("btnPost", Fields("txtDeliveryDate", Now.ToString("MM/dd/yyyy")))
        Dim grpo = b.Text("txtTransNo")
        Assert.Matches("^GRPO-000-\d{6}$", grpo)
        Assert.Equal(2D, OnHand(s))
        ' Both serials exist in osri with status 0 once the receipt is posted.
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from osri where itemcode=@p0 and status=0 and serialNo in (@p1, @p2)", s, prefix & "001", prefix & "002")))
    End Sub
#End Region

#Region "Goods return"
    <Fact>
    Public Sub GoodsReturnCopiesTheReceiptAndLowersStock()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor), c = NewItem(vendor)
        ' The receipt leaves 5 of a and 8 of c on hand.
        Dim grpo = FixtureReceipt(vendor, {a, c}, {5, 8})
        Dim b = NewUserBrowser()
        b.Get("Purchasing/GoodsReturnListForm.aspx")
        b.Click("btnNewBranch")
        PickVendor(b, "txtSearchCustomer", "btnSearchCustomer", "gvCustomerList", vendor)
        b.Click("btnCopyFrom")
        SelectRow(b, "gvCopyFrom", grpo)
        Assert.Equal("Based From: " & grpo, b.Text("txtRemarks"))
        Dim qty = RowFields(b, "gvList", "txtItemQty")
        Assert.Equal(2, qty.Count)
        ' Returning 2 of each at 10 gives 40 before the discount, and "5" is posted in
        ' txtDiscount.
        b.Click("btnApplyChanges", New Dictionary(Of String, String) From {{qty(0), "2"}, {qty(1), "2"}, {"txtDiscount", "5"}})
        b.Click("btnPost")
        Dim ret = b.Text("txtTransNo")
        Assert.Matches("^GRET-000-\d{6}$", ret)
        Dim h = Db.Table("select totalBeforeDiscount, totalPaymentDue from goodsreturnh where transNo=@p0", ret).Rows(0)
        Assert.Equal(40D, CDec(h("totalBeforeDiscount")))
        ' The total due of 35 is 5 below the 40.
        Assert.Equal(35D, CDec(h("totalPaymentDue")))
        ' 25 is the module passed for the return's print layout.
        AssertPrintLink(b, 25, ret)
        ' Stock falls to 5 − 2 = 3 and 8 − 2 = 6.
        Assert.Equal(3D, OnHand(a))
        Assert.Equal(6D, OnHand(c))
        ' Both return lines point back to the receipt.
        Assert.Equal(2L, CLng(Db.Scalar("select count(*) from goodsreturnl where transno=@p0 and basedTransNo=@p1", ret, grpo)))
    End Sub

    <Fact>
    Public Sub GoodsReturnNeedsAnItem()
        Dim vendor = NewVendor()
        Dim b = NewUserBrowser()
        b.Get("Purchasing/GoodsReturnListForm.aspx")
        b.Click("btnNewBranch")
        PickVendor(b, "txtSearchCustomer", "btnSearchCustomer", "gvCustomerList", vendor)
        b.Click("btnApplyChanges")
        b.Click("btnPost")
        Assert.Contains("Please add an item first before posting.", Alerts(b))
    End Sub

    <Fact>
    Public Sub GoodsReturnOfASerialItemOnTwoLinesReturnsTheSerialPickedForEachLine()
        Dim vendor = NewVendor()
        Dim s = NewItem(vendor, "Serial")
        ' Two units on hand, each with its own serial whose remqty is 1.
        Db.Execute("insert into itembranch (itemcode, brcode, warehouse, onHand, isComitted, onOrder) values (@p0, '000', 'WHSEMAIN', 2, 0, 0)", s)
        Db.Execute("insert into osri (itemcode, serialNo, status, remqty, qty, warehousecode) values (@p0, @p1, 0, 1, 1, 'WHSEMAIN'), (@p0, @p2, 0, 1, 1, 'WHSEMAIN')", s, s & "-A", s & "-B")
        Dim b = NewUserBrowser()
        b.Get("Purchasing/GoodsReturnListForm.aspx")
        b.Click("btnNewBranch")
        PickVendor(b, "txtSearchCustomer", "btnSearchCustomer", "gvCustomerList", vendor)
        ' each new line opens its serial pop-up with the serials in stock and takes one of them
        For Each serial In {s & "-A", s & "-B"}
            b.Click("btnSearchItem", Fields("txtSearchItem", "Item " & s))
            SelectRow(b, "gvItemList", s)
            ' Each pass stages one line with a quantity of 1.
            b.Click("btnSaveEdit", Fields("txtQty", "1"))
            ' The line IDs are read from the lblLineID labels in grid order, so a list index is
            ' also a row index.
            Dim lineIDs = Regex.Matches(b.Html, "lblLineID[^""]*""[^>]*>(\d+)<").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
            ' The newest staged line of the item is the one with the highest grlID. Its position
            ' in the list gives the Select$ row that opens its serial pop-up.
            b.PostBack("gvList", "Select$" & lineIDs.IndexOf(Db.Scalar("select max(grlID) from goodsreturnl where itemcd=@p0", s).ToString()))
            ' Only the pass's own serial is ticked in the pop-up, so each line takes a different
            ' one.
            b.Click("btnAddSerialNoPop", New Dictionary(Of String, String) From {{RowField(b, "chkRow", serial), "on"}})
        Next
        b.Click("btnPost")
        ' Returning both lines takes on-hand stock from 2 to 0.
        Assert.Equal(0D, OnHand(s))
        ' A sum of 0 means both serials were used, not one serial twice.
        Assert.Equal(0D, CDec(Db.Scalar("select sum(remQty) from osri where itemcode=@p0", s)))
    End Sub
#End Region

#Region "Suggested order"
    <Fact>
    Public Sub SuggestedOrderFromWeeklySalesIsSavedAndSentAsAnOrder()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor), c = NewItem(vendor)
        ' 40 and 80 sold in the last three months: 2.5 and 5 a week, 20 and 40 over 8 weeks of buffer
        Dim so = FixtureNo("SO-")
        Db.Execute("insert into salesorderh (transNo, brcode, status, documentDate, doctype, remarks, totalBeforeDiscount, totalPaymentDue, paymentTerms, currencyCode, discount, freight, tax) " &
                   "values (@p0, '000', 'Open', now(), 'Item', 'weekly sales', 0, 0, '', 'PHP', 0, 0, 0)", so)
        Db.Execute("insert into salesorderl (transNo, serno, itemcd, itemnm, qty, unitPrice, wrhse, UoMCode, currencyCode, exchangeRate, discount, lineTotalLocal, lineCurrency) " &
                   "values (@p0, '1', @p1, @p1, 40, 10, 'WHSEMAIN', 'PC', 'PHP', 1, 0, 400, 'PHP'), (@p0, '2', @p2, @p2, 80, 10, 'WHSEMAIN', 'PC', 'PHP', 1, 0, 800, 'PHP')", so, a, c)
        ' a has 5 on hand, so its suggestion is 20 − 5 = 15. c has no stock and keeps the full 40.
        Db.Execute("insert into itembranch (itemcode, brcode, warehouse, onHand, isComitted, onOrder) values (@p0, '000', 'WHSEMAIN', 5, 0, 0)", a)
        Dim b = NewUserBrowser()
        b.Get("Purchasing/ICO.aspx")
        ' selectType 'Sales Order' goes with the vendor search.
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", "Vendor " & vendor, "selectType", "Sales Order"))
        SelectRow(b, "gvCustomerList", vendor)
        b.Click("btnweeksbuffer", Fields("txtmodalweeksBuffer", "8"))
        ' The modal's 8 weeks is copied into the page's week buffer field.
        Assert.Equal("8", b.Text("txtweekbuffer"))
        b.Click("btnOk")
        Assert.Contains(">" & a & "<", b.Html)
        Assert.Contains(">" & c & "<", b.Html)

        b.Click("btnsave")
        Assert.Contains("Record Successfully Saved!", Alerts(b))
        ' The saved suggestion's number is read from txtPoTransNo. The same field later shows the
        ' PO number.
        Dim ico = b.Text("txtPoTransNo")
        Assert.Equal(vendor, Db.Scalar("select vendorCode from icoh where transNo=@p0", ico))
        Assert.Equal(15D, CDec(Db.Scalar("select suggestedOrderPcs from icol where transNo=@p0 and itemCode=@p1", ico, a)))
        Assert.Equal(40D, CDec(Db.Scalar("select suggestedOrderPcs from icol where transNo=@p0 and itemCode=@p1", ico, c)))

        ' Sending the saved suggestion for approval turns it into a purchase order of the same
        ' vendor.
        b.Click("btnForApproval")
        Dim po = b.Text("txtPoTransNo")
        Assert.Matches("^PO-000-\d{6}$", po)
        Assert.Equal(vendor, Db.Scalar("select vendorcode from purchaseorderh where transNo=@p0", po))
    End Sub

    <Fact>
    Public Sub SuggestedOrderSentAsAnOrderCanBeReceived()
        Dim vendor = NewVendor()
        Dim a = NewItem(vendor)
        Dim so = FixtureNo("SO-")
        Db.Execute("insert into salesorderh (transNo, brcode, status, documentDate, doctype, remarks, totalBeforeDiscount, totalPaymentDue, paymentTerms, currencyCode, discount, freight, tax) " &
                   "values (@p0, '000', 'Open', now(), 'Item', 'weekly sales', 0, 0, '', 'PHP', 0, 0, 0)", so)
        ' 40 sold and no stock gives a suggestion of 20 for 8 weeks of buffer, which becomes the
        ' order line's open quantity.
        Db.Execute("insert into salesorderl (transNo, serno, itemcd, itemnm, qty, unitPrice, wrhse, UoMCode, currencyCode, exchangeRate, discount, lineTotalLocal, lineCurrency) " &
                   "values (@p0, '1', @p1, @p1, 40, 10, 'WHSEMAIN', 'PC', 'PHP', 1, 0, 400, 'PHP')", so, a)
        Dim b = NewUserBrowser()
        b.Get("Purchasing/ICO.aspx")
        b.Click("btnSearchCustomer", Fields("txtSearchCustomer", "Vendor " & vendor, "selectType", "Sales Order"))
        SelectRow(b, "gvCustomerList", vendor)
        b.Click("btnweeksbuffer", Fields("txtmodalweeksBuffer", "8"))
        b.Click("btnOk")
        b.Click("btnsave")
        b.Click("btnForApproval")
        Dim po = b.Text("txtPoTransNo")
        Assert.Matches("^PO-000-\d{6}$", po)

        b.Get("Purchasing/GoodsReceiptPurchaseOrderListForm.aspx")
        b.Click("btnNewBranch")
        PickVendor(b, "txtSearchCustomer", "btnSearchCustomer", "gvCustomerList", vendor)
        b.Click("btnCopyFrom")
        SelectRow(b, "gvCopyFrom", po)
        ' The order from the suggestion copies into the receipt as its single line.
        Assert.Equal(1, RowFields(b, "gvList", "txtItemQty").Count)
        Assert.Equal(20D, CDec(Db.Scalar("select openqty from purchaseorderl where transno=@p0 and itemcd=@p1", po, a)))
    End Sub
#End Region

End Class
