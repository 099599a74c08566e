Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Inventory and production documents, each from the menu's list page to posting: goods issue and
''' receipt, inventory and branch transfers, inventory count, barcode set-up, bills of materials,
''' production orders, issue and receipt for production, parent production orders.
''' </summary>
Public Class InventoryTests

#Region "Helpers"
    ''' <summary>A new head-office user of role 1 (all modules), logged in: staged lines of other tests are not theirs.</summary>
    Private Shared Function NewUserBrowser() As Browser
        ' The user code is lower-cased before it is stored and before the login uses it, so both
        ' see the same spelling. A new user per test means the per-user staged lines of other
        ' tests never show up in this user's grids.
        Dim user = Code("u").ToLower()
        ' Branch '000', role 1 and default warehouse WHSEMAIN match the head-office documents the
        ' tests open. The password goes through aes_encrypt in the same statement, so the later
        ' login with 'pw1' meets the value this row stores.
        Db.Execute("insert into users (usercd, usernm, brcode, departmentCode, roleID, inactive, admin, pswrd, defaultWarehouse) " &
                   "values (@p0, @p1, '000', 'ADMIN', 1, 0, 0, aes_encrypt('pw1', 'YOUR_ENCRYPTION_KEY'), 'WHSEMAIN')", user, "User " & user)
        Dim b As New Browser
        ' Every form below is opened through this logged-in session, so the caller gets a browser
        ' that needs no further set-up.
        b.Login(user, "pw1")
        Return b
    End Function

    ''' <summary>An inventory item of head office with stock in a warehouse, and serials or batches in OSRI.</summary>
    Friend Shared Function NewItem(manageBy As String, onHand As Double, Optional warehouse As String = "WHSEMAIN", Optional serials As String() = Nothing, Optional price As Double = 10) As String
        ' The code is the key of every row made here: the item, its stock row and its serials. The
        ' tests later find grid rows and database rows by this text.
        Dim item = Code("IT")
        ' Item group '100', unit 'PC', and both the purchase and sales flags are set, so the item
        ' shows up in the item searches of the issue, receipt, transfer and production forms. The
        ' barcode is the item code prefixed with "BC".
        Db.Execute("insert into item (itmcode, itmnme, itemnm, invntItem, invntlItem, isActive, manageItemBy, inventoryUoM, unitprice, barcode, itmsgrpcod, onHand, dtadded, purchaseItem, salesItem, itemType) " &
                   "values (@p0, @p1, @p1, 1, 1, 1, @p2, 'PC', @p3, @p4, '100', @p5, now(), 1, 1, 'Items')", item, "Item " & item, manageBy, price, "BC" & item, onHand)
        ' A stock row is written only for a non-zero quantity. Items made with 0, such as receipt
        ' targets and BOM products, start with no itembranch row, and OnHand reads them as 0
        ' through ifnull.
        If onHand <> 0 Then
            Db.Execute("insert into itembranch (itemcode, brcode, warehouse, onHand, isComitted, onOrder) values (@p0, '000', @p1, @p2, 0, 0)", item, warehouse, onHand)
        End If
        ' Passing Nothing for serials gives an empty loop. Each serial is inserted as one free
        ' unit (status 0, qty and remqty 1) in the same warehouse as the stock. The count of
        ' serials is not tied to onHand: NewItem("Serial", 2) with two serials is consistent only
        ' because the caller passes two.
        For Each s In If(serials, New String() {})
            Db.Execute("insert into osri (itemcode, serialNo, sysserial, status, brcode, dtAdded, isLayAway, qty, remqty, warehousecode) " &
                       "values (@p0, @p1, @p1, 0, '000', now(), 0, 1, 1, @p2)", item, s, warehouse)
        Next
        Return item
    End Function

    Friend Shared Function NewWarehouse() As String
        ' A second, non-main, non-clearing warehouse that transfers can send stock to. It starts
        ' with no stock rows, so OnHand of any item there is 0 until a transfer posts.
        Dim wh = Code("W")
        Db.Execute("insert into warehouse (warehouseCode, warehouseName, isactive, isMain, clearingWhse, dtAdded, addedByUser) values (@p0, @p1, 1, 0, 'N', now(), 'manager')", wh, "Warehouse " & wh)
        Return wh
    End Function

    Private Shared Function OnHand(item As String, Optional warehouse As String = "WHSEMAIN") As Double
        ' Sums every itembranch row of the item and warehouse. The SQL ifnull covers the case of
        ' no rows, and the outer If covers a Nothing scalar, so an item never stocked there reads
        ' as 0.0 instead of failing in CDbl.
        Return CDbl(If(Db.Scalar("select ifnull(sum(onHand),0) from itembranch where itemcode=@p0 and warehouse=@p1", item, warehouse), 0))
    End Function

    ''' <summary>The full field names of a control in every data row of a grid, in the rows' order.</summary>
    Private Shared Function RowNames(b As Browser, grid As String, id As String) As List(Of String)
        Dim names As New List(Of String)
        ' ASP.NET names a grid control as "...$grid$ctlNN$id". This pattern collects the full name
        ' of the given control in each data row. For example,
        ' "ctl00$MainContent$gvList$ctl02$txtItemQty" is the first row's quantity box.
        For Each m As Match In Regex.Matches(b.Html, "name=""([^""]*\$" & grid & "\$ctl\d+\$" & id & ")""")
            ' A name can occur more than once in the markup. Keeping only its first occurrence
            ' makes index i of the list the i-th data row, the same numbering that RowOf returns.
            If Not names.Contains(m.Groups(1).Value) Then names.Add(m.Groups(1).Value)
        Next
        Return names
    End Function

    ''' <summary>The postback targets of a link button in every data row of a grid, in the rows' order.</summary>
    Private Shared Function RowLinks(b As Browser, grid As String, id As String) As List(Of String)
        Dim names As New List(Of String)
        ' The postback target can appear with HTML-encoded quotes (&#39;) or with plain single
        ' quotes. The two alternatives capture into group 1 or group 2, and only one of them
        ' succeeds per match.
        For Each m As Match In Regex.Matches(b.Html, "__doPostBack\(&#39;([^&]*\$" & grid & "\$ctl\d+\$" & id & ")&#39;|__doPostBack\('([^']*\$" & grid & "\$ctl\d+\$" & id & ")'")
            Dim n = If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)
            ' As in RowNames, duplicates are dropped so the list index lines up with RowOf's
            ' data-row index.
            If Not names.Contains(n) Then names.Add(n)
        Next
        Return names
    End Function

    ''' <summary>A dimension code for each line of a grid, for the dimensions that other tests may have made required.</summary>
    Private Shared Function Dimensions(b As Browser, grid As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' All five dimension boxes of every row get "D1", so a dimension made mandatory elsewhere
        ' cannot block the apply or post. Callers then overwrite the quantity entries in the same
        ' dictionary before sending it.
        For Each id In {"txtOcrCode", "txtOcrCode2", "txtOcrCode3", "txtOcrCode4", "txtOcrCode5"}
            For Each n In RowNames(b, grid, id)
                d(n) = "D1"
            Next
        Next
        Return d
    End Function

    ''' <summary>The index of the first data row of a grid whose text holds <paramref name="text"/>, or -1.</summary>
    Private Shared Function RowOf(b As Browser, grid As String, text As String) As Integer
        ' Finds the grid's table by an id ending in "_" plus the grid name, with a lazy match up
        ' to the first closing table tag. If the grid is not on the page, the result is -1.
        Dim m = Regex.Match(b.Html, "<table[^>]*id=""[^""]*_" & grid & """.*?</table>", RegexOptions.Singleline)
        If Not m.Success Then Return -1
        Dim rows = Regex.Matches(m.Value, "<tr.*?</tr>", RegexOptions.Singleline)
        Dim i = -1
        For Each r As Match In rows
            ' Header rows hold th cells and are not counted. Index 0 is therefore the first data
            ' row, matching the ctl order that RowNames and RowLinks list.
            If r.Value.Contains("<th") Then Continue For
            i += 1
            ' A plain substring test, so "IT5" would also hit a row holding "IT50". Callers append
            ' "<" (serial & "<") or wrap the text in ">"…"<" when the text must end or begin at a
            ' tag.
            If r.Value.Contains(text) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The document's status label (its audit-trail attribute holds markup, which Browser.Text stops at).</summary>
    Private Shared Function Status(b As Browser) As String
        ' Reads the text that follows the span's opening tag up to the closing span. This skips
        ' the markup-laden attribute that Browser.Text stops at, and trims the result; the result
        ' is Nothing when the label is absent.
        Dim m = Regex.Match(b.Html, "id=""[^""]*_lblStatus"".*?>([^<>]*)</span>", RegexOptions.Singleline)
        Return If(m.Success, m.Groups(1).Value.Trim(), Nothing)
    End Function

    ''' <summary>Opens the form's first print layout of the module and checks that it prints the document;
    ''' given spName, every layout the Print dropdown lists is one of the module's, of that procedure.</summary>
    Private Shared Sub Print(b As Browser, moduleID As Integer, transNo As String, Optional spName As String = Nothing)
        ' The ampersands in the page can be plain or written as "&amp;", hence the optional "amp;"
        ' groups. Group 2 captures the layout ID of the first print link for this module and
        ' document number.
        Dim link = Regex.Match(b.Html, "Reports/PrintReportForm\.aspx\?m=" & moduleID & "&(amp;)?l=(\d+)&(amp;)?t=" & Regex.Escape(transNo))
        Assert.True(link.Success, "no print layout of module " & moduleID)
        For Each listed As Match In Regex.Matches(b.Html, "Reports/PrintReportForm\.aspx\?m=(\d+)&(amp;)?l=(\d+)")
            ' Each listed layout is checked as the pair "module spName", so a layout of another
            ' module or of another procedure fails with both values visible in the assertion
            ' message.
            If spName IsNot Nothing Then Assert.Equal(moduleID & " " & spName, listed.Groups(1).Value & " " & CStr(Db.Scalar("select spName from rptlout where layoutID=@p0", listed.Groups(3).Value)))
        Next
        ' The GET is rebuilt with plain ampersands from the captured layout ID. A successful
        ' render is recognised by the "%PDF" header of the returned content.
        Dim pdf = b.Get("Reports/PrintReportForm.aspx?m=" & moduleID & "&l=" & link.Groups(2).Value & "&t=" & transNo)
        Assert.StartsWith("%PDF", pdf)
    End Sub

    ''' <summary>The message the page shows through AlertMessage, heading and text.</summary>
    Private Shared Function Alert(b As Browser) As String
        ' Captures the arguments passed to AlertMessage, from the first quote up to the first
        ' ");". Heading and text come back as one string, which the tests search with
        ' Assert.Contains. With no alert the result is "", so a Contains assertion fails cleanly.
        Dim m = Regex.Match(b.Html, "AlertMessage\(('.*?)\);")
        Return If(m.Success, m.Groups(1).Value, "")
    End Function
#End Region

#Region "Goods issue"
    ''' <summary>The goods issue type that db/seed.sql ships.</summary>
    Private Const IssueType = "ADJ"

    ''' <summary>Opens a new goods issue from the list and adds the items through the item search.</summary>
    Private Shared Sub NewGoodsIssue(b As Browser, type As String, ParamArray items() As String)
        ' Each goods issue starts from the list page's new-document button, as the users of the
        ' menu would. The URL check right after confirms the redirect to the form.
        b.Get("Inventory/GoodsIssueListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("GoodsIssueForm.aspx", b.Url)
        For Each item In items
            ' Warehouse and type are sent with each search, so every added line comes from
            ' WHSEMAIN. The search text is the item code, which makes the wanted item the first
            ' result row.
            b.Click("btnSearchItem", Fields("cboFromWarehouse", "WHSEMAIN", "cboType", type, "txtSearchItem", item))
            ' Ticks the first row of the search result. That row is the searched item because the
            ' code is unique to this test.
            b.Click("btnSelect", Fields(RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Next
    End Sub

    <Fact>
    Public Sub GoodsIssueIsPostedWithASerialAndTakesTheStockOut()
        ' Worked numbers: plain starts at 10 and issues 3, leaving 7; managed starts at 2 with two
        ' serials and issues 1, leaving 1. The header total is 3 + 1 = 4.
        Dim plain = NewItem("None", 10)
        Dim serial = Code("SN")
        Dim managed = NewItem("Serial", 2, serials:={serial, serial & "B"})
        Dim b = NewUserBrowser()
        NewGoodsIssue(b, IssueType, plain, managed)
        Dim qty = RowNames(b, "gvList", "txtItemQty")
        Assert.Equal(2, qty.Count)
        Dim lines = Dimensions(b, "gvList")
        ' Quantities are keyed by the row that holds each item, not by insertion order, so the
        ' test does not depend on how the grid sorts its lines.
        lines(qty(RowOf(b, "gvList", plain))) = "3"
        lines(qty(RowOf(b, "gvList", managed))) = "1"
        b.Click("btnApplyChanges", lines)

        ' The serial link of the managed line opens the serial pop-up; ShowSerialPop in the page
        ' confirms it opened.
        b.PostBack(RowLinks(b, "gvList", "lnkSerial")(RowOf(b, "gvList", managed)), "")
        Assert.Contains("ShowSerialPop", b.Html)
        ' Appending "<" picks the row whose text ends with the first serial, not the row of serial
        ' & "B". Ticking one serial selects a total of 1, matching the line quantity.
        b.Click("btnAddSerialNoPop", Fields(RowNames(b, "gvSerial", "chkRow")(RowOf(b, "gvSerial", serial & "<")), "on"))
        Assert.Equal("1.000000", b.Text("lblTotalSelected"))

        ' Type and reference are sent again at post time; the reference test below shows that an
        ' empty reference stops the post.
        b.Click("btnPost", Fields("cboType", IssueType, "txtDocReference", "REF1"))
        Assert.Equal("Posted", Status(b))
        Dim transNo = b.Text("txtTransNo")
        Assert.StartsWith("GI-000-", transNo)
        Assert.Equal(7.0, OnHand(plain))
        Assert.Equal(1.0, OnHand(managed))
        ' Status 1 marks the issued serial as out; the "B" serial is not checked here and stays
        ' free.
        Assert.Equal("1", CStr(Db.Scalar("select status from osri where itemcode=@p0 and serialNo=@p1", managed, serial)))
        Assert.Equal(4.0, CDbl(Db.Scalar("select ttlqty from gissueh where transno=@p0", transNo)))
        ' The goods issue's layouts must all be of rpt_GoodsIssue.
        Print(b, 31, transNo, "rpt_GoodsIssue")

        ' Reopening from the list checks that the posted document reloads with its number, status
        ' and both lines.
        b.Get("Inventory/GoodsIssueListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", transNo))
        Dim row = RowOf(b, "gvList", transNo)
        Assert.True(row >= 0)
        ' "Select$" plus the data-row index is the grid's select command; RowOf gives that index.
        b.PostBack("gvList", "Select$" & row)
        Assert.Equal(transNo, b.Text("txtTransNo"))
        Assert.Equal("Posted", Status(b))
        Assert.Equal(2, RowNames(b, "gvList", "txtItemQty").Count)
    End Sub

    <Fact>
    Public Sub GoodsIssueOfOneItemOnTwoLinesRecordsTheStockLeftAfterEach()
        Dim item = NewItem("None", 10)
        Dim b = NewUserBrowser()
        NewGoodsIssue(b, IssueType, item, item)
        Dim qty = RowNames(b, "gvList", "txtItemQty")
        Dim lines = Dimensions(b, "gvList")
        lines(qty(0)) = "3"
        lines(qty(1)) = "2"
        b.Click("btnApplyChanges", lines)
        b.Click("btnPost", Fields("cboType", IssueType, "txtDocReference", "REF2"))
        Assert.Equal("Posted", Status(b))
        Assert.Equal(5.0, OnHand(item))
        ' The lowest begin and end quantities over the two movements of this document.
        Dim moves = Db.Table("select min(beginQty) as b, min(endQty) as e from inventorymovement where itemcode=@p0 and transno=@p1", item, b.Text("txtTransNo")).Rows(0)
        ' The lowest end quantity is the stock after both lines: 10 − 3 − 2 = 5.
        Assert.Equal(5.0, CDbl(moves("e")))
        ' If each line began from the original 10, the lowest beginQty would be 10. Posting in
        ' sequence makes the second line begin at 7, which is below 10.
        Assert.True(CDbl(moves("b")) < 10.0, "the second line begins with the stock the first left")
    End Sub
    ''' <summary>An approval template of one stage for the module, asked of the user, approved by manager.</summary>
    Private Shared Sub NeedsApproval(user As String, moduleID As Integer)
        ' The template is tied to the module through objType; 31 is the module ID that the goods
        ' issue uses in its print link.
        Db.Execute("insert into apptemp (name, objType, isActive) values (@p0, @p1, 1)", "Approval " & user, moduleID)
        ' The highest wtmCode is taken as the new template's code, and the next three inserts hang
        ' off it.
        Dim wtm = CInt(Db.Scalar("select max(wtmCode) from apptemp"))
        ' The user is linked to the template by their userid, looked up from usercd.
        Db.Execute("insert into apptemp1 (UserID, WtmCode) select userid, @p0 from users where usercd=@p1", wtm, user)
        ' A single stage 'S1' with sortID 1, needing one approval (MaxReqr) and one rejection
        ' (MaxRejReqr).
        Db.Execute("insert into apptemp2 (sortID, wstcode, wtmCode, MaxReqr, MaxRejReqr) values (1, 'S1', @p0, 1, 1)", wtm)
        ' The stage's approver is the 'manager' user, again linked by userid.
        Db.Execute("insert into apptemp3 (wtmCode, wstCode, UserID) select @p0, 'S1', userid from users where usercd='manager'", wtm)
    End Sub

    Private Shared Function UserOf(b As Browser) As String
        ' The logged-in user's name from lblName is "User " & code, as NewUserBrowser stores it.
        ' The usercd is found through that name.
        Return CStr(Db.Scalar("select usercd from users where usernm=@p0", b.Text("lblName")))
    End Function

    <Fact>
    Public Sub GoodsIssueDraftGoesForApprovalAndIsPostedOnceApproved()
        ' Both items start at 5 and each line keeps its default quantity of 1, so posting leaves 4
        ' of each.
        Dim item1 = NewItem("None", 5)
        Dim item2 = NewItem("None", 5)
        Dim b = NewUserBrowser()
        NeedsApproval(UserOf(b), 31)
        NewGoodsIssue(b, IssueType, item1, item2)
        ' Only dimensions are sent, so the line quantities stay as the form set them.
        b.Click("btnApplyChanges", Dimensions(b, "gvList"))
        b.Click("btnPost", Fields("cboType", IssueType, "txtDocReference", "APP1"))
        ' With a template in place, Post opens the approval prompt instead of posting. The remarks
        ' are sent with the request for approval.
        Assert.Contains("ShowForApproval();", b.Html)
        b.Click("btnForApproval", Fields("txtApprovalRemarks", "please approve"))
        Dim draftNo = b.Text("txtTransNo")
        Assert.StartsWith("DRAFT-GI-", draftNo)
        Assert.Equal("Pending", b.Text("lblApprovalStatus"))
        ' approvalStat 1 is what the form shows as Pending; stock is untouched while the draft
        ' waits.
        Assert.Equal(1, CInt(Db.Scalar("select approvalStat from gissueh where draftNo=@p0", draftNo)))
        Assert.Equal(5.0, OnHand(item1))

        ' opened again from the list, a pending draft offers no Post
        b.Get("Inventory/GoodsIssueListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", draftNo))
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", draftNo))
        Assert.Equal("Draft", Status(b))
        Assert.Equal("Pending", b.Text("lblApprovalStatus"))
        ' The pattern ends with a quote so it matches only the post button's own id attribute, not
        ' another control whose id starts the same way.
        Assert.DoesNotContain("_btnPost""", b.Html)

        ' Setting approvalStat to 2 in the database stands for the manager's approval, which the
        ' reopened form shows as Approved.
        Db.Execute("update gissueh set approvalStat=2 where draftNo=@p0", draftNo)
        b.Get("Inventory/GoodsIssueListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", draftNo))
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", draftNo))
        Assert.Equal("Approved", b.Text("lblApprovalStatus"))
        ' The approved draft posts under a new GI number. It takes 1 from each item and writes its
        ' two lines under that number.
        b.Click("btnPost")
        Assert.Equal("Posted", Status(b))
        Assert.StartsWith("GI-000-", b.Text("txtTransNo"))
        Assert.Equal(4.0, OnHand(item1))
        Assert.Equal(4.0, OnHand(item2))
        Assert.Equal(2, CInt(Db.Scalar("select count(*) from gissuel where transno=@p0", b.Text("txtTransNo"))))
    End Sub

    <Fact>
    Public Sub GoodsIssueAsksForAReferenceAndRefusesMoreThanTheStock()
        Dim item = NewItem("None", 2)
        Dim b = NewUserBrowser()
        NewGoodsIssue(b, IssueType, item)
        Dim lines = Dimensions(b, "gvList")
        ' Asks for 3 of an item with 2 on hand.
        lines(RowNames(b, "gvList", "txtItemQty")(0)) = "3"
        b.Click("btnApplyChanges", lines)
        ' The line keeps its previous quantity of 1; the refused change is not stored.
        Assert.Contains("negative inventory", Alert(b))
        Assert.Equal(1.0, CDbl(Db.Scalar("select qty from gissuel where itemcd=@p0", item)))

        ' An empty reference is refused.
        b.Click("btnPost", Fields("cboType", IssueType, "txtDocReference", ""))
        Assert.Contains("Please enter a reference no.", Alert(b))
        ' The staged line's transno stays "" and the stock stays at 2, so nothing was posted.
        Assert.Equal("", CStr(Db.Scalar("select transno from gissuel where itemcd=@p0", item)))
        Assert.Equal(2.0, OnHand(item))
    End Sub
    <Fact>
    Public Sub GoodsIssueKeepsItsUserDefinedField()
        ' The column is added only if it is missing. Re-runs therefore reuse it; only the oudf
        ' registration is removed in Finally.
        Db.Execute("alter table gissueh add column if not exists U_GINOTE varchar(50) null")
        ' Any registration left behind by a failed earlier run is removed first, so the insert
        ' below does not duplicate it.
        Db.Execute("delete from oudf where tableID='gissueh' and aliasID='GINOTE'")
        ' Registers GINOTE as an alphanumeric field of 50 on gissueh. The form then names its box
        ' txtU_GINOTE and its column U_GINOTE, as the asserts below use.
        Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values ('gissueh', 0, 'GINOTE', 'Issue Note', 'A', 'R', '50', 'N', 1)")
        Try
            Dim item = NewItem("None", 4)
            Dim b = NewUserBrowser()
            NewGoodsIssue(b, IssueType, item)
            b.Click("btnApplyChanges", Dimensions(b, "gvList"))
            b.Click("btnPost", Fields("cboType", IssueType, "txtDocReference", "UDF1", "txtU_GINOTE", "for the kitchen"))
            Assert.Equal("Posted", Status(b))
            Dim transNo = b.Text("txtTransNo")
            Assert.Equal("for the kitchen", CStr(Db.Scalar("select U_GINOTE from gissueh where transno=@p0", transNo)))
            ' The value must be both stored on the header and shown again on the reloaded form.
            Assert.Equal("for the kitchen", b.Text("txtU_GINOTE"))
        Finally
            Db.Execute("delete from oudf where tableID='gissueh' and aliasID='GINOTE'")
        End Try
    End Sub
#End Region

#Region "Goods receipt"
    ''' <summary>The goods receipt type that db/seed.sql ships.</summary>
    Private Const ReceiptType = "ADJ"

    ''' <summary>A new goods receipt, from the list, of two pieces of an item into the main warehouse.</summary>
    Private Shared Function NewReceiptOfTwo(type As String, item As String) As Browser
        ' Each receipt gets a fresh user, so no staged lines of an earlier receipt in the same
        ' test carry over.
        Dim b = NewUserBrowser()
        b.Get("Inventory/GoodsReceiptListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSearchItem", Fields("cboToWarehouse", "WHSEMAIN", "cboType", type, "txtSearchItem", item))
        b.Click("btnSelect", Fields(RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Dim lines = Dimensions(b, "gvList")
        ' The single line's quantity is set to 2, so a serial item needs exactly two serials
        ' before it can be posted.
        lines(RowNames(b, "gvList", "txtItemQty")(0)) = "2"
        b.Click("btnApplyChanges", lines)
        Return b
    End Function

    <Fact>
    Public Sub GoodsReceiptCreatesItsSerialsAndPutsTheStockIn()
        ' Both items start with no stock row; 3 and 2 are received into WHSEMAIN.
        Dim plain = NewItem("None", 0)
        Dim managed = NewItem("Serial", 0)
        Dim b = NewUserBrowser()
        b.Get("Inventory/GoodsReceiptListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("GoodsReceiptForm.aspx", b.Url)
        For Each item In {plain, managed}
            b.Click("btnSearchItem", Fields("cboToWarehouse", "WHSEMAIN", "cboType", ReceiptType, "txtSearchItem", item))
            b.Click("btnSelect", Fields(RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Next
        Dim qty = RowNames(b, "gvList", "txtItemQty")
        Dim lines = Dimensions(b, "gvList")
        lines(qty(RowOf(b, "gvList", plain))) = "3"
        lines(qty(RowOf(b, "gvList", managed))) = "2"
        b.Click("btnApplyChanges", lines)

        b.PostBack(RowLinks(b, "gvList", "lnkSerial")(RowOf(b, "gvList", managed)), "")
        ' Prefix from Code keeps the generated serials apart from every other test's.
        Dim prefix = Code("S") & "-"
        ' Auto-create starts numbering at "001" with the prefix and fills the line's quantity. Two
        ' serials come out, prefix-001 and prefix-002, hence the 2 selected and the row for prefix
        ' & "002".
        b.Click("btnAutoCreate", Fields("txtString", prefix, "txtNumber", "001"))
        Assert.Equal("2.000000", b.Text("lblTotalSelected"))
        Assert.True(RowOf(b, "gvSerial", prefix & "002") >= 0)
        b.Click("btnSerialPopClose")

        b.Click("btnPost", Fields("cboType", ReceiptType, "txtDocReference", "GR1"))
        Assert.Equal("Posted", Status(b))
        Dim transNo = b.Text("txtTransNo")
        Assert.StartsWith("GR-", transNo)
        Assert.Equal(3.0, OnHand(plain))
        Assert.Equal(2.0, OnHand(managed))
        ' A received serial is a free unit (status 0, remqty 1) in the receiving warehouse; both
        ' serials made above must be so.
        Assert.Equal(2, CInt(Db.Scalar("select count(*) from osri where itemcode=@p0 and status=0 and remqty=1 and warehousecode='WHSEMAIN'", managed)))
        ' Only the presence of a module-32 layout for this receipt is checked here, not which
        ' procedure each layout uses.
        Print(b, 32, transNo)

        b.Get("Inventory/GoodsReceiptListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", transNo))
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", transNo))
        Assert.Equal(transNo, b.Text("txtTransNo"))
        Assert.Equal(2, RowNames(b, "gvList", "txtItemQty").Count)
    End Sub

    <Fact>
    Public Sub GoodsReceiptWantsAllItsSerialsBeforeItIsPostedOrSaved()
        Dim managed = NewItem("Serial", 0)
        Dim b = NewReceiptOfTwo(ReceiptType, managed)

        ' one serial of two, typed by hand; an existing serial is refused
        Dim taken = Code("SN")
        ' A free serial of the same item is put in place beforehand, so typing it by hand must be
        ' refused as already existing.
        Db.Execute("insert into osri (itemcode, serialNo, status, remqty, qty, warehousecode) values (@p0, @p1, 0, 1, 1, 'WHSEMAIN')", managed, taken)
        b.PostBack(RowLinks(b, "gvList", "lnkSerial")(0), "")
        b.Click("btnAddSerialNoPop", Fields("txtSerialNoPop", taken, "txtQtyPop", "1"))
        Assert.Contains("already exists", b.Text("lblSerialPopStat"))
        ' The serial with "X" appended is new and is taken, giving 1 of the 2 needed.
        b.Click("btnAddSerialNoPop", Fields("txtSerialNoPop", taken & "X", "txtQtyPop", "1"))
        Assert.Equal("1.000000", b.Text("lblTotalSelected"))
        b.Click("btnSerialPopClose")
        ' Closing the pop-up with 1 of 2 serials leaves a status message that the counts differ.
        Assert.Contains("does not match", b.Text("lblSerialPopStat"))

        ' A fresh GET of the form still shows the staged line. Saving it as a draft must then be
        ' refused for the missing serial.
        b.Get("Inventory/GoodsReceiptForm.aspx")
        b.Click("btnSaveAsDraft", Fields("cboType", ReceiptType, "txtDocReference", "GR2"))
        Assert.Contains("serial", Alert(b))
        Assert.Equal(0.0, OnHand(managed))
        ' The staged line's transno stays "" and no stock arrived, so the refused save wrote
        ' nothing.
        Assert.Equal("", CStr(Db.Scalar("select transno from greceiptl where itemcd=@p0", managed)))
    End Sub

    <Fact>
    Public Sub GoodsReceiptPostedFromADraftMovesTheStockUnderItsOwnNumber()
        Dim managed = NewItem("Serial", 0)
        Dim b = NewReceiptOfTwo(ReceiptType, managed)
        b.PostBack(RowLinks(b, "gvList", "lnkSerial")(0), "")
        ' Two serials are auto-created, which matches the line quantity of 2, so the draft save is
        ' accepted.
        b.Click("btnAutoCreate", Fields("txtString", Code("S") & "-", "txtNumber", "001"))
        b.Click("btnSerialPopClose")
        b.Click("btnSaveAsDraft", Fields("cboType", ReceiptType, "txtDocReference", "GR3"))
        Assert.Equal("Draft", Status(b))

        ' Edit reopens the saved draft so it can be posted.
        b.Click("btnEdit")
        b.Click("btnPost", Fields("cboType", ReceiptType, "txtDocReference", "GR3"))
        Assert.Equal("Posted", Status(b))
        Dim transNo = b.Text("txtTransNo")
        Assert.StartsWith("GR-", transNo)
        ' The movement carries the posted GR number, not the draft's number.
        Assert.Equal(transNo, CStr(Db.Scalar("select transno from inventorymovement where itemcode=@p0", managed)))
        ' One serial movement row per serial, 2 in all, under the same GR number.
        Assert.Equal(2, CInt(Db.Scalar("select count(*) from serialbatchinventorymovement where itemcode=@p0 and transno=@p1", managed, transNo)))
        Assert.Equal(2, CInt(Db.Scalar("select count(*) from osri where itemcode=@p0 and remqty=1", managed)))
    End Sub

    <Fact>
    Public Sub GoodsReceiptKeepsItsUserDefinedFieldAsTyped()
        ' Four fields cover the four data types registered below: alphanumeric, date, text and
        ' numeric. Each column is added only when missing.
        Db.Execute("alter table greceipth add column if not exists U_GRBIN varchar(50) null, add column if not exists U_GRDAY datetime null, " &
                   "add column if not exists U_GRNOTE varchar(50) null, add column if not exists U_GRBOXES decimal(18,6) null")
        Db.Execute("delete from oudf where tableID='greceipth' and aliasID in ('GRBIN', 'GRDAY', 'GRNOTE', 'GRBOXES')")
        Db.Execute("insert into oudf (tableID, fieldID, aliasID, descr, datatype, structureType, typeSize, validationType, isActive) values ('greceipth', 0, 'GRBIN', 'Bin', 'A', 'R', '50', 'N', 1), " &
                   "('greceipth', 0, 'GRDAY', 'Counted', 'D', 'D', '10', 'N', 1), ('greceipth', 0, 'GRNOTE', 'Note', 'T', 'R', '50', 'N', 1), ('greceipth', 0, 'GRBOXES', 'Boxes', 'N', 'R', '10', 'N', 1)")
        Try
            ' posted at once, and posted from a draft (the draft's row is updated)
            Dim b = NewReceiptOfTwo(ReceiptType, NewItem("None", 0))
            ' The backslash in "Rack 4\12" must come back unchanged. The date is compared as
            ' yyyy-MM-dd and the decimal through "0.##", so 3.000000 reads "3".
            b.Click("btnPost", Fields("cboType", ReceiptType, "txtDocReference", "GR4", "txtU_GRBIN", "Rack 4\12", "txtU_GRDAY", "2027-03-01", "txtU_GRNOTE", "north wing", "txtU_GRBOXES", "3"))
            Assert.Equal("Posted", Status(b))
            Dim h = Db.Table("select U_GRBIN, U_GRDAY, U_GRNOTE, U_GRBOXES from greceipth where transno=@p0", b.Text("txtTransNo")).Rows(0)
            Assert.Equal({"Rack 4\12", "2027-03-01", "north wing", "3"}, {CStr(h("U_GRBIN")), CDate(h("U_GRDAY")).ToString("yyyy-MM-dd"), CStr(h("U_GRNOTE")), CDec(h("U_GRBOXES")).ToString("0.##")})
            ' The second receipt runs the same fields through the draft-then-post path, where the
            ' draft's header row is updated instead of inserted.
            b = NewReceiptOfTwo(ReceiptType, NewItem("None", 0))
            b.Click("btnSaveAsDraft", Fields("cboType", ReceiptType, "txtDocReference", "GR5"))
            Dim draft = b.Text("txtTransNo")
            b.Click("btnEdit")
            ' the number emptied stops the post: the draft stays a draft
            b.Click("btnPost", Fields("cboType", ReceiptType, "txtDocReference", "GR5", "txtU_GRBIN", "Rack 5\13", "txtU_GRBOXES", ""))
            Assert.Contains("Please enter a valid numeric value for Boxes", Alert(b))
            ' After the refused post the draft's header status is still Draft.
            Assert.Equal("Draft", CStr(Db.Scalar("select status from greceipth where draftNo=@p0", draft)))
            ' The second post fills every field and succeeds.
            b.Click("btnPost", Fields("cboType", ReceiptType, "txtDocReference", "GR5", "txtU_GRBIN", "Rack 5\13", "txtU_GRDAY", "2027-03-02", "txtU_GRNOTE", "south wing", "txtU_GRBOXES", "5"))
            Assert.Equal("Posted", Status(b))
            h = Db.Table("select U_GRBIN, U_GRDAY, U_GRNOTE, U_GRBOXES from greceipth where transno=@p0", b.Text("txtTransNo")).Rows(0)
            ' The draft's row now holds the values of the second post, including the other
            ' backslash path.
            Assert.Equal({"Rack 5\13", "2027-03-02", "south wing", "5"}, {CStr(h("U_GRBIN")), CDate(h("U_GRDAY")).ToString("yyyy-MM-dd"), CStr(h("U_GRNOTE")), CDec(h("U_GRBOXES")).ToString("0.##")})
        Finally
            Db.Execute("delete from oudf where tableID='greceipth' and aliasID in ('GRBIN', 'GRDAY', 'GRNOTE', 'GRBOXES')")
        End Try
    End Sub
#End Region

#Region "Inventory transfer"
    <Fact>
    Public Sub InventoryTransferMovesStockAndSerialsToTheOtherWarehouse()
        ' Worked numbers: plain has 5 and sends 2, leaving 3 in WHSEMAIN and 2 in the new
        ' warehouse. Managed has 2 serials and sends 1, leaving 1 in each warehouse.
        Dim toWarehouse = NewWarehouse()
        Dim plain = NewItem("None", 5)
        Dim serial = Code("SN")
        Dim managed = NewItem("Serial", 2, serials:={serial, serial & "B"})
        Dim b = NewUserBrowser()
        b.Get("Inventory/InventoryTransferListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("InventoryTransferForm.aspx", b.Url)
        For Each item In {plain, managed}
            ' From and to warehouses are sent with each search, so both lines are set up for
            ' WHSEMAIN to the new warehouse.
            b.Click("btnSearchItem", Fields("cboFromWarehouse", "WHSEMAIN", "cboToWarehouse", toWarehouse, "txtSearchItem", item))
            b.Click("btnSelect", Fields(RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Next
        Dim qty = RowNames(b, "gvList", "txtItemQty")
        b.Click("btnApplyChanges", Fields(qty(RowOf(b, "gvList", plain)), "2", qty(RowOf(b, "gvList", managed)), "1"))
        b.PostBack(RowLinks(b, "gvList", "lnkSerial")(RowOf(b, "gvList", managed)), "")
        ' The first serial is picked with the "<" suffix so the row of serial & "B" is not taken.
        b.Click("btnAddSerialNoPop", Fields(RowNames(b, "gvSerial", "chkRow")(RowOf(b, "gvSerial", serial & "<")), "on"))

        b.Click("btnPost", Fields("txtRemarks", "to the shop", "txtPrfNo", "PRF1"))
        Assert.Equal("Posted", Status(b))
        Dim transNo = b.Text("txtTransNo")
        Assert.Equal(3.0, OnHand(plain))
        Assert.Equal(2.0, OnHand(plain, toWarehouse))
        Assert.Equal(1.0, OnHand(managed))
        Assert.Equal(1.0, OnHand(managed, toWarehouse))
        ' The moved serial's free unit is now recorded in the receiving warehouse.
        Assert.Equal(1.0, CDbl(Db.Scalar("select remqty from osri where itemcode=@p0 and serialNo=@p1 and warehousecode=@p2", managed, serial, toWarehouse)))
        Print(b, 66, transNo)

        b.Get("Inventory/InventoryTransferListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", transNo))
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", transNo))
        Assert.Equal(transNo, b.Text("txtTransNo"))
        Assert.Equal(2, RowNames(b, "gvList", "txtItemQty").Count)
    End Sub
#End Region

#Region "Branch transfer out and in"
    ''' <summary>The clearing (in-transit) warehouse the transfer forms use: the first active one, made when there is none.</summary>
    Private Shared Function ClearingWarehouse() As String
        ' The insert runs only when no active clearing warehouse exists, so repeated calls and
        ' other tests share one. isactive is compared as '1', as the form's lookup on the next
        ' line does.
        Db.Execute("insert into warehouse (warehouseCode, warehouseName, isactive, isMain, clearingWhse, dtAdded, addedByUser) " &
                   "select 'WHSETRANSIT', 'In Transit', 1, 0, 'Y', now(), 'manager' from dual " &
                   "where not exists (select 1 from warehouse where clearingWhse='Y' and isactive='1')")
        ' Returns the first active clearing warehouse found; the transfer-out tests check stock
        ' against it.
        Return CStr(Db.Scalar("SELECT warehouseCode FROM warehouse where clearingWhse='Y' and isactive='1'"))
    End Function

    ''' <summary>A transfer-out of the items, each with its quantity and its first serial when it has serials; returns its number.</summary>
    Private Shared Function PostTransferOut(b As Browser, toWarehouse As String, items As String(), qtys As String(), Optional serials As String() = Nothing) As String
        b.Get("Inventory/TransferOutListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("TransferOutForm.aspx", b.Url)
        For Each item In items
            b.Click("btnSearchItem", Fields("cboFromWarehouse", "WHSEMAIN", "cboToWarehouse", toWarehouse, "txtSearchItem", item))
            b.Click("btnSelect", Fields(RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Next
        Dim qty = RowNames(b, "gvList", "txtItemQty")
        Dim lines As New Dictionary(Of String, String)
        ' qtys(i) belongs to items(i). The quantity box is found through the row that holds each
        ' item, so grid order does not matter.
        For i = 0 To items.Length - 1
            lines(qty(RowOf(b, "gvList", items(i)))) = qtys(i)
        Next
        b.Click("btnApplyChanges", lines)
        For i = 0 To items.Length - 1
            ' serials is optional and may hold Nothing for plain items, as in {Nothing, serial}.
            ' Those lines skip the serial pop-up.
            If serials Is Nothing OrElse serials(i) Is Nothing Then Continue For
            b.PostBack(RowLinks(b, "gvList", "lnkSerial")(RowOf(b, "gvList", items(i))), "")
            ' The serial row is picked with a "<" suffix so a longer serial that starts with the
            ' same text is not taken.
            b.Click("btnAddSerialNoPop", Fields(RowNames(b, "gvSerial", "chkRow")(RowOf(b, "gvSerial", serials(i) & "<")), "on"))
        Next
        ' The number of boxes, 2, is stored on the transfer header as nobox, which the first
        ' transfer-out test reads back.
        b.Click("btnPost", Fields("txtRemarks", "to the branch", "txtPrfNo", "PRF9", "txtNoofBox", "2"))
        Assert.Equal("Posted", Status(b))
        Return b.Text("txtTransNo")
    End Function

    <Fact>
    Public Sub TransferOutSendsTheGoodsToTheClearingWarehouseAndPrintsItsSlip()
        Dim clearing = ClearingWarehouse()
        Dim toWarehouse = NewWarehouse()
        Dim plain = NewItem("None", 5)
        Dim serial = Code("SN")
        Dim managed = NewItem("Serial", 1, serials:={serial})
        Dim b = NewUserBrowser()
        ' Plain sends 4 of 5 and managed sends 1 of 1. Both go to the clearing warehouse, not yet
        ' to toWarehouse: 1 and 0 stay in WHSEMAIN, 4 and 1 wait in clearing.
        Dim transNo = PostTransferOut(b, toWarehouse, {plain, managed}, {"4", "1"}, {Nothing, serial})
        Assert.Equal(1.0, OnHand(plain))
        Assert.Equal(4.0, OnHand(plain, clearing))
        Assert.Equal(0.0, OnHand(managed))
        Assert.Equal(1.0, OnHand(managed, clearing))
        Assert.Equal(2.0, CDbl(Db.Scalar("select nobox from trout where transno=@p0", transNo)))
        Print(b, 30, transNo, "rpt_TransferOut")

        ' The printable slip page; its total is the sum of the line quantities, 4 + 1 = 5. The
        ' decimal part of the label is cut off before comparing.
        b.Get("Transactions/Printpage.aspx?m=to&id=" & transNo)
        Assert.Equal(transNo, b.Text("lblTransOutNo"))
        Assert.Equal("5", b.Text("lblTransOutTotal").Split("."c)(0))
        Assert.Contains(plain, b.Html)

        b.Get("Inventory/TransferOutListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", transNo))
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", transNo))
        Assert.Equal(transNo, b.Text("txtTransNo"))
        Assert.Equal(2, RowNames(b, "gvList", "txtItemQty").Count)
    End Sub

    <Fact>
    Public Sub TransferOutLeftByBackKeepsTheSerialsOfThePostedTransfer()
        ClearingWarehouse()
        Dim serial = Code("SN")
        Dim managed = NewItem("Serial", 1, serials:={serial})
        Dim b = NewUserBrowser()
        Dim transNo = PostTransferOut(b, NewWarehouse(), {managed}, {"1"}, {serial})
        ' Leaving the posted transfer by Back returns to the list. The serial record of the posted
        ' transfer must survive that exit.
        b.Click("btnBack")
        Assert.Contains("TransferOutListForm.aspx", b.Url)
        ' Exactly one serial record stays, with fromModule 'TO' and this number.
        Assert.Equal(1, CInt(Db.Scalar("select count(*) from serialtrans where fromModule='TO' and transno=@p0", transNo)))
    End Sub

    <Fact>
    Public Sub TransferInReceivesATransferOutIntoItsWarehouse()
        Dim clearing = ClearingWarehouse()
        Dim toWarehouse = NewWarehouse()
        Dim plain = NewItem("None", 5)
        Dim serial = Code("SN")
        Dim managed = NewItem("Serial", 1, serials:={serial})
        Dim b = NewUserBrowser()
        ' Plain sends 3 of 5 and managed sends 1. The transfer-in then moves both from clearing
        ' into toWarehouse.
        Dim transferOut = PostTransferOut(b, toWarehouse, {plain, managed}, {"3", "1"}, {Nothing, serial})

        b.Get("Inventory/TransferInListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("TransferInForm.aspx", b.Url)
        For Each item In {plain, managed}
            b.Click("btnSearchItem", Fields("cboFromWarehouse", "WHSEMAIN", "cboToWarehouse", toWarehouse, "txtSearchItem", item))
            ' The item search of the transfer-in lists pending transfer-outs; this one must be
            ' among the results for each item.
            Assert.True(RowOf(b, "gvItemList", transferOut) >= 0)
            b.Click("btnSelect", Fields(RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Next
        ' The first line of the transfer-in grid shows the transfer-out it receives.
        Assert.Equal(0, RowOf(b, "gvList", transferOut))
        b.PostBack(RowLinks(b, "gvList", "lnkSerial")(RowOf(b, "gvList", managed)), "")
        b.Click("btnAddSerialNoPop", Fields(RowNames(b, "gvSerial", "chkRow")(RowOf(b, "gvSerial", serial & "<")), "on"))
        b.Click("btnPost", Fields("txtRemarks", "received"))
        Assert.Equal("Posted", Status(b))
        Dim transNo = b.Text("txtTransNo")
        Assert.Equal(3.0, OnHand(plain, toWarehouse))
        ' Receiving empties the clearing warehouse for plain: 3 in, 3 out.
        Assert.Equal(0.0, OnHand(plain, clearing))
        Assert.Equal(1.0, OnHand(managed, toWarehouse))
        ' The transfer-out's own line is marked Received once the transfer-in posts.
        Assert.Equal("Received", CStr(Db.Scalar("select lnstatus from troutln where transno=@p0 and itemcd=@p1", transferOut, plain)))
        Print(b, 28, transNo)

        b.Get("Inventory/TransferInListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", transNo))
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", transNo))
        Assert.Equal(transNo, b.Text("txtTransNo"))
    End Sub
#End Region

#Region "Inventory count"
    <Fact>
    Public Sub InventoryCountReportsTheVarianceExportsItAndIsPosted()
        Dim branch = Code("B")
        ' A fresh branch has no inventory count yet, so the form starts from "No Inventory Count".
        ' The serials below belong to this branch.
        Db.Execute("insert into branch (brCode, brnme, Type) values (@p0, @p1, 'Branch')", branch, "Branch " & branch)
        Dim counted = NewItem("Serial", 0)
        Dim missing = NewItem("Serial", 0)
        For Each s In {"A", "B"}
            ' counted has two serials in the system (A and B). missing has one, and extra has none
            ' and no stock row.
            Db.Execute("insert into osri (itemcode, serialNo, sysserial, status, brcode, qty, remqty, warehousecode) values (@p0, @p1, @p1, 0, @p2, 1, 1, 'WHSEMAIN')", counted, counted & s, branch)
        Next
        Db.Execute("insert into osri (itemcode, serialNo, sysserial, status, brcode, qty, remqty, warehousecode) values (@p0, @p1, @p1, 0, @p2, 1, 1, 'WHSEMAIN')", missing, missing & "A", branch)
        Dim extra = NewItem("None", 0)

        Dim b = NewUserBrowser()
        b.Get("Inventory/InventoryCountListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("InventoryCountForm.aspx", b.Url)
        ' Choosing the branch is a postback of cboBranch; the form then shows that branch's count
        ' status.
        b.PostBack("cboBranch", "", Fields("cboBranch", branch))
        Assert.Contains("No Inventory Count", b.Text("lblStatus"))
        ' Adding a count starts it ON-GOING, under an IC number that carries the branch code.
        b.Click("btnAddNew", Fields("cboBranch", branch))
        Assert.Equal("ON-GOING", b.Text("lblStatus"))
        Dim transNo = CStr(Db.Scalar("select transNo from invcount where brcode=@p0", branch))
        Assert.StartsWith("IC-" & branch & "-", transNo)

        b.Click("btnAddItem", Fields("cboBranch", branch))
        Assert.Contains("InventoryCountDetailsForm.aspx", b.Url)
        Assert.Equal(transNo, b.Text("txtTransNo"))
        For Each item In {counted, extra}
            ' Each scan adds one: counted once and extra once, 2 in total. missing is never
            ' scanned.
            b.Click("btnAddItem", Fields("txtSerialNo", item, "txtDescription", "Item " & item))
        Next
        Assert.Equal("2", b.Text("lblTotalQty"))
        b.Click("btnPost")
        Assert.Contains("InventoryCountForm.aspx", b.Url)

        b.PostBack("cboBranch", "", Fields("cboBranch", branch))
        ' Posting from the count form opens the initial report rather than posting at once.
        b.Click("btnPost", Fields("cboBranch", branch))
        Assert.Contains("InventoryCountInitialReportForm.aspx", b.Url)
        Dim report = b.Text("tblInventoryBalanceReport")
        ' Columns read: code, name, system quantity, counted quantity, variance. counted has 2 in
        ' the system and 1 counted, a variance of (1) with the negative shown in parentheses.
        ' missing has 1 and 0, also (1). extra has 0 and 1, a variance of 1.
        Assert.Matches(counted & "\s*Item " & counted & "\s*2\s*1\s*\(1\)", report)
        Assert.Matches(missing & "\s*Item " & missing & "\s*1\s*0\s*\(1\)", report)
        Assert.Matches(extra & "\s*Item " & extra & "\s*0\s*1\s*1", report)

        ' The export's content must carry the report title and the item codes.
        Dim xls = b.Click("btnExport")
        Assert.Contains("Inventory Count Initial Report", xls)
        Assert.Contains(counted, xls)

        b.Get("Inventory/InventoryCountInitialReportForm.aspx")
        ' Posting from the report closes the count: the header becomes POSTED and a line with a
        ' difference is marked VARIANCE.
        b.Click("btnPost")
        Assert.Equal("POSTED", CStr(Db.Scalar("select status from invcount where transNo=@p0", transNo)))
        Assert.Equal("VARIANCE", CStr(Db.Scalar("select stat from invcountln where transNo=@p0 and itemcd=@p1", transNo, missing)))
        b.PostBack("cboBranch", "", Fields("cboBranch", branch))
        ' The branch's status then reads POSTED followed by more text in parentheses.
        Assert.StartsWith("POSTED (", b.Text("lblStatus"))

        b.Get("Inventory/InventoryCountListForm.aspx")
        Assert.True(RowOf(b, "gvList", transNo) >= 0)
    End Sub
#End Region

#Region "Bill of materials"
    ''' <summary>Opens the bill of materials form from its list and picks the product through its search.</summary>
    Private Shared Sub OpenProduct(b As Browser, product As String)
        b.Get("Production/BillOfMaterialsListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("BillofMaterialsForm.aspx", b.Url)
        ' The product is searched by code and then chosen through its grid row's select command.
        b.Click("btnSearchProduct", Fields("txtSearchProduct", product))
        b.PostBack("ctl00$MainContent$gvProductList", "Select$" & RowOf(b, "gvProductList", product))
    End Sub

    <Fact>
    Public Sub BillOfMaterialsIsSavedWithItsRawMaterialsAndByProduct()
        Dim product = NewItem("None", 0)
        Dim raw1 = NewItem("None", 0)
        Dim raw2 = NewItem("None", 0)
        Dim byProduct = NewItem("None", 0)
        Dim bomName = Code("BOM")
        Dim b = NewUserBrowser()
        OpenProduct(b, product)
        Assert.Equal("Item " & product, b.Text("lblProductName"))
        b.Click("btnAddNew")
        For Each raw In {raw1, raw2}
            b.Click("btnSearchItem", Fields("txtBoMName", bomName, "txtSearchItem", raw))
            ' The BOM name is sent again with each select, so the typed name survives the
            ' postbacks of the item search.
            b.Click("btnSelect", Fields("txtBoMName", bomName, RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Next
        Assert.Equal(bomName, b.Text("txtBoMName"))
        Dim qty = RowNames(b, "gvList", "txtItemQty")
        ' raw1 is given quantity 2 and unit price 7.5; raw2 keeps its defaults and is deleted
        ' next.
        b.Click("btnApplyChanges", Fields(qty(RowOf(b, "gvList", raw1)), "2", RowNames(b, "gvList", "txtUnitPrice")(RowOf(b, "gvList", raw1)), "7.5"))
        ' Delete links appear only in edit-list mode, hence btnEditList before the delete
        ' postback.
        b.Click("btnEditList")
        b.PostBack(RowLinks(b, "gvList", "lnkDelete")(RowOf(b, "gvList", raw2)), "")
        Assert.Equal(-1, RowOf(b, "gvList", raw2))

        ' The by-product is searched by its name, not by its code.
        b.Click("btnSearchByProduct", Fields("txtSearchByProduct", "Item " & byProduct))
        b.PostBack("ctl00$MainContent$gvByProductList", "Select$" & RowOf(b, "gvByProductList", byProduct))
        Assert.Equal(byProduct, b.Text("txtByProductNo"))
        ' The BOM is saved with xQty 1 and a planned average production size of 10.
        b.Click("btnPost", Fields("txtXQty", "1", "txtPlannedAverageProductionSize", "10"))

        Dim bom = Db.Table("select bomID, bomName, byProductNo, bomType from bomproduct where productNo=@p0", product)
        ' One BOM for the product holds only raw1, with quantity 2 and price 7.5, so the deleted
        ' line was not saved.
        Assert.Equal(1, bom.Rows.Count)
        Assert.Equal(bomName, bom.Rows(0)("bomName"))
        Assert.Equal(byProduct, bom.Rows(0)("byProductNo"))
        Dim lines = Db.Table("select itemcode, qty, unitPrice from bomrawmaterials where bomID=@p0", bom.Rows(0)("bomID").ToString())
        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal(raw1, lines.Rows(0)("itemcode"))
        Assert.Equal(2D, CDec(lines.Rows(0)("qty")))
        Assert.Equal(7.5D, CDec(lines.Rows(0)("unitPrice")))

        b.Get("Production/BillOfMaterialsListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", product))
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", product))
        ' The reopened product lists its BOMs in cboBoMName; choosing this BOM's id loads its
        ' lines and by-product.
        b.PostBack("cboBoMName", "", Fields("cboBoMName", bom.Rows(0)("bomID").ToString()))
        Assert.True(RowOf(b, "gvList", raw1) >= 0)
        Assert.Equal(byProduct, b.Text("txtByProductNo"))
    End Sub

    <Fact>
    Public Sub BillOfMaterialsNeedsANameThatIsNotTaken()
        Dim product = NewItem("None", 0)
        Dim taken = Code("BOM")
        ' The taken name belongs to another product ('OTHER'). The refusal below shows that names
        ' are checked across all products, not only the current one.
        Db.Execute("insert into bomproduct (bomName, productNo, bomType, isActive, brcode) values (@p0, 'OTHER', 'Production', 1, '000')", taken)
        Dim b = NewUserBrowser()
        OpenProduct(b, product)
        b.Click("btnAddNew")
        ' An empty name is refused first, then the taken one, and no BOM is saved for the product.
        b.Click("btnPost", Fields("txtBoMName", ""))
        Assert.Contains("Please enter a BOM name", Alert(b))
        b.Click("btnPost", Fields("txtBoMName", taken))
        Assert.Contains("BOM name already exists", Alert(b))
        Assert.Equal(0, CInt(Db.Scalar("select count(*) from bomproduct where productNo=@p0", product)))
    End Sub
#End Region

#Region "Production order"
    ''' <summary>The plant that db/seed.sql ships.</summary>
    Private Const Plant = "Main"

    ''' <summary>A product with a bill of materials of two raw materials (2 and 1 per unit, from the main warehouse); returns product, BOM id and the raw materials.</summary>
    Friend Shared Function NewBom(Optional rawOnHand As Double = 100, Optional productManagedBy As String = "None") As String()
        Dim product = NewItem(productManagedBy, 0)
        Dim raw1 = NewItem("None", rawOnHand)
        Dim raw2 = NewItem("None", rawOnHand)
        ' One unit per batch (xQty 1), built in WHSEMAIN, with no by-product.
        Db.Execute("insert into bomproduct (bomName, productNo, bomType, xQty, brcode, warehouse, plannedAverageProductionSize, prodStandardCost, percentYield, yieldUoM, byProductNo, isActive, dtAdded, addedByUser) " &
                   "values (@p0, @p1, 'Production', 1, '000', 'WHSEMAIN', 1, 0, 0, 'Percentage', '', 1, now(), 'manager')", "BOM " & product, product)
        ' The BOM is read back by its product; the product is new, so this is the BOM just
        ' inserted.
        Dim bomID = CStr(Db.Scalar("select bomID from bomproduct where productNo=@p0", product))
        ' raw1 needs 2 per unit and raw2 needs 1, both issued manually from WHSEMAIN. An order of
        ' 3 therefore plans 6 and 3.
        Db.Execute("insert into bomrawmaterials (bomID, itemcode, qty, UoM, brcode, warehouse, issueMethod, rawType, isActive, dtAdded, addedByUser) values " &
                   "(@p0, @p1, 2, 'PC', '000', 'WHSEMAIN', 'Manual', 'Item', 1, now(), 'manager'), (@p0, @p2, 1, 'PC', '000', 'WHSEMAIN', 'Manual', 'Item', 1, now(), 'manager')", bomID, raw1, raw2)
        ' Index 0 is the product, 1 the BOM id, 2 and 3 the raw materials, as the tests index it.
        Return {product, bomID, raw1, raw2}
    End Function

    ''' <summary>A production order of the product's BOM for the quantity, added from the list page; returns its number.</summary>
    Friend Shared Function AddProductionOrder(b As Browser, bom As String(), qty As String, Optional remarks As String = "from the BOM") As String
        b.Get("Production/ProductionOrderListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("ProductionOrderForm.aspx", b.Url)
        b.Click("btnSearchProduct", Fields("txtSearchProduct", "Item " & bom(0)))
        ' The product grid is searched by name, and the row holding the product code is selected.
        b.PostBack("ctl00$MainContent$gvProductList", "Select$" & RowOf(b, "gvProductList", bom(0)))
        ' Choosing the BOM is a postback, sent together with the planned quantity, so the lines
        ' are computed for that quantity.
        b.PostBack("cboBoMName", "", Fields("cboBoMName", bom(1), "txtPlannedQty", qty))
        b.Click("btnPost", Fields("cboPlant", Plant, "txtRemarks", remarks))
        ' The new order's number is read from the form after the save message.
        Assert.Contains("Record Successfully Saved", Alert(b))
        Return b.Text("txtTransNo")
    End Function

    <Fact>
    Public Sub ProductionOrderTakesItsMaterialsFromTheBomAndIsReleasedWithAnAddedItem()
        Dim bom = NewBom()
        ' item codes with a backslash: a raw material of the BOM and the added item
        Db.Execute("update bomrawmaterials set itemcode=@p1 where itemcode=@p0", bom(2), bom(2) & "\1")
        Db.Execute("update item set itmcode=@p1 where itmcode=@p0", bom(2), bom(2) & "\1")
        ' The local array follows the rename so later lookups use the new code.
        bom(2) &= "\1"
        Dim extra = NewItem("None", 10)
        ' The name is kept before the rename; the item search below goes by name, and the grid row
        ' is then found by the renamed code.
        Dim extraName = "Item " & extra
        Db.Execute("update item set itmcode=@p1 where itmcode=@p0", extra, extra & "\1")
        extra &= "\1"
        Dim b = NewUserBrowser()
        ' The remarks also hold a backslash and must be stored as typed.
        Dim transNo = AddProductionOrder(b, bom, "3", "from the BOM in C:\boms")
        Assert.StartsWith("PROD-000-", transNo)
        Assert.Equal("from the BOM in C:\boms", CStr(Db.Scalar("select remarks from productionorderh where transno=@p0", transNo)))
        Dim lines = Db.Table("select itemcd, BasedQty, plannedQty, wrhse from productionorderl where transno=@p0 order by itemcd", transNo)
        Assert.Equal(2, lines.Rows.Count)
        ' Planned 3 × 2 per unit = 6 for the first raw material, 3 × 1 = 3 for the second.
        Assert.Equal(6D, CDec(Db.Scalar("select plannedQty from productionorderl where transno=@p0 and itemcd=@p1", transNo, bom(2))))
        Assert.Equal(3D, CDec(Db.Scalar("select plannedQty from productionorderl where transno=@p0 and itemcd=@p1", transNo, bom(3))))
        Assert.Equal("Planned", CStr(Db.Scalar("select productionStat from productionorderh where transno=@p0", transNo)))

        b.Click("btnEdit")
        b.Click("btnSearchItem", Fields("txtSearchItem", extraName))
        ' Selecting the found item opens the edit pop-up for its quantity, which is saved as 4.
        b.PostBack("ctl00$MainContent$gvItemList", "Select$" & RowOf(b, "gvItemList", extra))
        Assert.Contains("ShowEditPop", b.Html)
        b.Click("btnSaveEdit", Fields("txtQty", "4"))
        Assert.Equal(4D, CDec(Db.Scalar("select plannedQty from productionorderl where transno=@p0 and itemcd=@p1", transNo, extra)))

        b.Click("btnEdit")
        ' Closing a Planned order is refused with an alert.
        b.Click("btnSave", Fields("cboStatus", "Closed"))
        Assert.Contains("You cannot close", Alert(b))
        ' each material line keeps the dimension chosen on its own row
        Dim release = Fields("cboStatus", "Released")
        ' The order now has three lines (two raw materials and the added item), so the dimensions
        ' are R0, R1 and R2.
        Dim rows = RowNames(b, "gvList", "txtOcrCode")
        For i = 0 To rows.Count - 1
            release(rows(i)) = "R" & i
        Next
        b.Click("btnSave", release)
        Assert.Equal("Released", CStr(Db.Scalar("select productionStat from productionorderh where transno=@p0", transNo)))
        ' Sorting by ocrCode compares the stored set regardless of line order; each line must keep
        ' its own row's dimension.
        Assert.Equal({"R0", "R1", "R2"}, Db.Table("select ocrCode from productionorderl where transno=@p0 order by ocrCode", transNo).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ocrCode"))).ToArray())

        b.Get("Production/ProductionOrderListForm.aspx")
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", transNo))
        Assert.Equal(transNo, b.Text("txtTransNo"))
        Assert.True(RowOf(b, "gvList", extra) >= 0)
        ' Edit must still be offered before the other session changes the order.
        Assert.NotNull(b.Text("btnEdit"))
        ' cancelled from another session meanwhile, the order reloads without its Edit button
        Dim other = NewUserBrowser()
        other.Get("Production/ProductionOrderListForm.aspx")
        other.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(other, "gvList", transNo))
        other.Click("btnEdit")
        ' A second user cancels the same order through its own session.
        other.Click("btnSave", Fields("cboStatus", "Cancelled"))
        Assert.Equal("Cancelled", CStr(Db.Scalar("select productionStat from productionorderh where transno=@p0", transNo)))
        ' b reloads the form it still holds. The reloaded order must reflect the cancellation made
        ' elsewhere, with no Edit button.
        b.Get("Production/ProductionOrderForm.aspx")
        Assert.Equal(transNo, b.Text("txtTransNo"))
        Assert.Null(b.Text("btnEdit"))
    End Sub

    <Fact>
    Public Sub ProductionOrderNeedsAProductAndMaterials()
        Dim b = NewUserBrowser()
        b.Get("Production/ProductionOrderListForm.aspx")
        b.Click("btnNewBranch")
        ' Post with no product is refused first.
        b.Click("btnPost", Fields("txtPlannedQty", "1"))
        Assert.Contains("Please select a product no.", Alert(b))
        Dim product = NewItem("None", 0)
        b.Click("btnSearchProduct", Fields("txtSearchProduct", "Item " & product))
        b.PostBack("ctl00$MainContent$gvProductList", "Select$" & RowOf(b, "gvProductList", product))
        b.Click("btnPost", Fields("txtPlannedQty", "1"))
        ' With a product but no raw materials, post is refused.
        Assert.Contains("Please add a raw materials first", Alert(b))
        ' An empty planned quantity is refused when applied, and no order header exists for the
        ' product.
        b.Click("btnApply", Fields("txtPlannedQty", ""))
        Assert.Contains("Please select a valid number in the planned qty.", Alert(b))
        Assert.Equal(0, CInt(Db.Scalar("select count(*) from productionorderh where productNo=@p0", product)))
        Dim typed = NewItem("None", 0)
        Db.Execute("update item set itmcode=@p1 where itmcode=@p0", typed, typed & "\1")
        ' A product number typed by hand, with a backslash, is resolved on postback to the item's
        ' name.
        b.PostBack("txtProductNo", "", Fields("txtProductNo", typed & "\1"))
        Assert.Equal("Item " & typed, b.Text("lblProductName"))
        ' an item added to the new order stays in its grid after the page reloads
        Dim extra = NewItem("None", 0)
        b.Click("btnSearchItem", Fields("txtSearchItem", "Item " & extra))
        b.PostBack("ctl00$MainContent$gvItemList", "Select$" & RowOf(b, "gvItemList", extra))
        ' The added item's quantity is saved through the edit pop-up; it must still be in the grid
        ' after the reload.
        b.Click("btnSaveEdit", Fields("txtQty", "4"))
        Assert.True(RowOf(b, "gvList", extra) >= 0)
    End Sub
#End Region

#Region "Issue for production"
    ''' <summary>A released production order of a new BOM for the quantity; returns the BOM (product, id, raw materials) and the order number last.</summary>
    Friend Shared Function ReleasedOrder(b As Browser, qty As String, Optional productManagedBy As String = "None") As String()
        ' A fresh BOM per call, so the order's materials and stock (100 each) are this test's own.
        Dim bom = NewBom(productManagedBy:=productManagedBy)
        Dim transNo = AddProductionOrder(b, bom, qty)
        ' The added order is Planned; editing and saving with Released makes it issuable.
        b.Click("btnEdit")
        b.Click("btnSave", Fields("cboStatus", "Released"))
        ' The BOM's four values, then the order number at index 4.
        Return {bom(0), bom(1), bom(2), bom(3), transNo}
    End Function

    ''' <summary>Issues what is left of a production order's materials from the main warehouse; returns the issue's number.</summary>
    Friend Shared Function IssueForProduction(b As Browser, order As String()) As String
        b.Get("Production/IssueRawMaterialsListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("issuerawmaterialsForm.aspx", b.Url)
        b.Click("btnSearchProduct", Fields("txtSearchProduct", "Item " & order(0)))
        ' The product search lists that product's orders, and the row holding this order number is
        ' picked.
        b.PostBack("ctl00$MainContent$gvProductList", "Select$" & RowOf(b, "gvProductList", order(4)))
        Assert.Equal(order(4), b.Text("txtProductionOrder"))
        ' Apply is needed before post, as the refusal test below shows; it fills the issue from
        ' WHSEMAIN.
        b.Click("btnApplyChanges", Fields("cboWarehouse", "WHSEMAIN"))
        b.Click("btnPost", Fields("cboWarehouse", "WHSEMAIN"))
        Assert.Equal("Posted", b.Text("lblStatus"))
        Return b.Text("txtTransNo")
    End Function

    <Fact>
    Public Sub IssueForProductionTakesTheMaterialsOfAReleasedOrder()
        Dim b = NewUserBrowser()
        Dim order = ReleasedOrder(b, "3")
        Dim transNo = IssueForProduction(b, order)
        Assert.StartsWith("IR-000-", transNo)
        ' The order of 3 takes 6 of the first raw material and 3 of the second: 100 − 6 = 94 and
        ' 100 − 3 = 97.
        Assert.Equal(94.0, OnHand(order(2)))
        Assert.Equal(97.0, OnHand(order(3)))
        ' The order's line records the 6 issued.
        Assert.Equal(6D, CDec(Db.Scalar("select issued from productionorderl where transno=@p0 and itemcd=@p1", order(4), order(2))))

        b.Get("Production/IssueRawMaterialsListForm.aspx")
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", transNo))
        Assert.Equal(transNo, b.Text("txtTransNo"))
        Assert.True(RowOf(b, "gvList", order(2)) >= 0)
    End Sub

    <Fact>
    Public Sub IssueForProductionRefusesMoreThanTheStockAndWantsChangesApplied()
        Dim b = NewUserBrowser()
        Dim order = ReleasedOrder(b, "3")
        ' Only 5 are left of the first raw material, below the 6 that the order of 3 needs.
        Db.Execute("update itembranch set onHand=5 where itemcode=@p0", order(2))
        b.Get("Production/IssueRawMaterialsListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSearchProduct", Fields("txtSearchProduct", "Item " & order(0)))
        b.PostBack("ctl00$MainContent$gvProductList", "Select$" & RowOf(b, "gvProductList", order(4)))
        ' Post before Apply Changes is refused with a prompt to apply first.
        b.Click("btnPost", Fields("cboWarehouse", "WHSEMAIN"))
        Assert.Contains("Apply Changes", Alert(b))
        b.Click("btnApplyChanges", Fields("cboWarehouse", "WHSEMAIN"))
        b.Click("btnPost", Fields("cboWarehouse", "WHSEMAIN"))
        ' After applying, 6 against 5 available is refused. Stock stays at 5 and nothing is issued
        ' on the order line.
        Assert.Contains("greater than the available qty", Alert(b))
        Assert.Equal(5.0, OnHand(order(2)))
        Assert.Equal(0D, CDec(Db.Scalar("select issued from productionorderl where transno=@p0 and itemcd=@p1", order(4), order(2))))
    End Sub

    <Fact>
    Public Sub IssueForProductionQuantityEditLeavesAnotherUsersDraftAlone()
        Dim b = NewUserBrowser()
        Dim order = ReleasedOrder(b, "3")
        ' The other user opens a draft issue for the same order first, then b does; both stage the
        ' full 6 of the first raw material.
        For Each u In {NewUserBrowser(), b}
            u.Get("Production/IssueRawMaterialsListForm.aspx")
            u.Click("btnNewBranch")
            u.Click("btnSearchProduct", Fields("txtSearchProduct", "Item " & order(0)))
            u.PostBack("ctl00$MainContent$gvProductList", "Select$" & RowOf(u, "gvProductList", order(4)))
        Next
        ' "View$" on the row opens b's edit of that line, and its issued quantity becomes 2.
        b.PostBack("ctl00$MainContent$gvList", "View$" & RowOf(b, "gvList", order(2)))
        b.Click("btnSaveEdit", Fields("txtEditIssued", "2"))
        ' Staged lines have an empty transno. The issued values of both users' drafts for this
        ' order and item are listed in ascending order.
        Dim drafts = "select group_concat(issued order by issued) from issuerawmaterialsl where transno='' and productionTransNo=@p0 and itemcd=@p1"
        ' b's line reads 2 and the other user's keeps 6, so the edit changed only b's draft.
        Assert.Equal("2,6", CStr(Db.Scalar(drafts, order(4), order(2))))
    End Sub
#End Region

#Region "Receipt from production"
    <Fact>
    Public Sub ReceiptFromProductionCreatesTheSerialsOfTheGoodsAndTheOrderCanThenBeClosed()
        Dim b = NewUserBrowser()
        ' The finished product is managed by serials; the order is for 2, so the receipt needs 2
        ' serials.
        Dim order = ReleasedOrder(b, "2", "Serial")
        ' Materials are issued before the finished goods are received.
        IssueForProduction(b, order)
        b.Get("Production/ReceiptFromProductionListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("ReceiptFGForm.aspx", b.Url)
        b.Click("btnSearchProduct", Fields("txtSearchProduct", "Item " & order(0)))
        b.PostBack("ctl00$MainContent$gvProductList", "Select$" & RowOf(b, "gvProductList", order(4)))
        Assert.Equal(order(4), b.Text("txtProductionOrder"))
        ' a removed line takes its serials with it
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", order(0)))
        b.Click("btnAutoCreate", Fields("txtString", Code("FG") & "-", "txtNumber", "1"))
        Assert.Equal("2.000000", b.Text("lblTotalSelected"))
        ' Removing the line must also drop the serial records made under 'RP' for the product.
        b.PostBack("ctl00$MainContent$gvList", "Remove$" & RowOf(b, "gvList", order(0)))
        Assert.Equal(0, CInt(Db.Scalar("select count(*) from serialtrans where fromModule='RP' and itemcode=@p0", order(0))))
        b.Click("btnSearchProduct", Fields("txtSearchProduct", "Item " & order(0)))
        ' The order is chosen again, its changes applied, and serials made anew with a fresh
        ' prefix.
        b.PostBack("ctl00$MainContent$gvProductList", "Select$" & RowOf(b, "gvProductList", order(4)))
        b.Click("btnApplyChanges")
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", order(0)))
        Dim prefix = Code("FG") & "-"
        b.Click("btnAutoCreate", Fields("txtString", prefix, "txtNumber", "1"))
        Assert.Equal("2.000000", b.Text("lblTotalSelected"))
        b.Click("btnSerialPopClose")
        b.Click("btnApplyChanges")
        b.Click("btnPost")
        Assert.Equal("Posted", b.Text("lblStatus"))
        Dim transNo = b.Text("txtTransNo")
        Assert.Equal(2.0, OnHand(order(0)))
        ' The 2 received serials are free units with remaining quantity; stock of the product is
        ' 2.
        Assert.Equal(2, CInt(Db.Scalar("select count(*) from osri where itemcode=@p0 and status=0 and remqty>0", order(0))))
        ' The order's completed quantity rises to the 2 received.
        Assert.Equal(2D, CDec(Db.Scalar("select completedQty from productionorderh where transno=@p0", order(4))))

        b.Get("Production/ReceiptFromProductionListForm.aspx")
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", transNo))
        Assert.Equal(transNo, b.Text("txtTransNo"))

        b.Get("Production/ProductionOrderListForm.aspx")
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", order(4)))
        b.Click("btnEdit")
        ' With goods received, closing is accepted; the form goes back to the list.
        b.Click("btnSave", Fields("cboStatus", "Closed"))
        Assert.Contains("ProductionOrderListForm.aspx", b.Url)
        Assert.Equal("Closed", CStr(Db.Scalar("select productionStat from productionorderh where transno=@p0", order(4))))
    End Sub
#End Region

#Region "Parent production"
    <Fact>
    Public Sub ParentProductionGathersItsChildOrdersReceivesThemAndPrints()
        Dim b = NewUserBrowser()
        ' Two released orders, for 2 and for 1, become the children of one parent order.
        Dim order = ReleasedOrder(b, "2")
        Dim second = ReleasedOrder(b, "1")

        b.Get("Production/MotherPOlistForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("motherPoForm.aspx", b.Url)
        ' An empty plant is refused.
        b.Click("btnPost", Fields("cboPlant", ""))
        Assert.Contains("Please select a plant.", Alert(b))
        ' The parent is saved with plant and shift, shown as Open, and stored as "Main|Day Shift".
        b.Click("btnPost", Fields("cboPlant", Plant, "cboShift", "Day Shift"))
        Dim docEntry = b.Text("txtDocEntry")
        Assert.Equal("Open", Status(b))
        Assert.Equal("Main|Day Shift", CStr(Db.Scalar("select concat(Plant, '|', Shift) from productionparent where docEntry=@p0", docEntry)))

        ' the search lists the plant's open orders, other runs' too: each child is searched by its number
        For Each child In {order(4), second(4)}
            ' Each child is found by its own number, so only that order is in the result's first
            ' row.
            b.Click("btnSearchItem", Fields("txtSearchItem", child))
            b.Click("btnSelect", Fields(RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Next
        ' Two child rows are stored under the parent's docEntry.
        Assert.Equal(2, CInt(Db.Scalar("select count(*) from productionparent1 where docEntry=@p0", docEntry)))
        Assert.True(RowOf(b, "gvList", order(4)) >= 0)

        Dim row = RowOf(b, "gvList", order(4))
        ' Selecting the child's row posts its receipt: date, 2 good into WHSEMAIN, and 0 sample
        ' and 0 dented.
        b.PostBack("ctl00$MainContent$gvList", "Select$" & row, Fields(
            RowNames(b, "gvList", "txtReceiptDate")(row), Now.ToString("MM/dd/yyyy"),
            RowNames(b, "gvList", "txtGoodQty")(row), "2",
            RowNames(b, "gvList", "cboGvGoodWhse")(row), "WHSEMAIN",
            RowNames(b, "gvList", "txtSampleQty")(row), "0",
            RowNames(b, "gvList", "txtDentedQty")(row), "0"))
        ' The first child's product now has 2 on hand, and its order's completed quantity is 2.
        Assert.Equal(2.0, OnHand(order(0)))
        Assert.Equal(2D, CDec(Db.Scalar("select completedQty from productionorderh where transno=@p0", order(4))))

        b.Get("Production/MotherPOlistForm.aspx")
        ' The number is wrapped in ">" and "<" so only a cell holding exactly docEntry matches,
        ' not a longer number that contains it.
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", ">" & docEntry & "<"))
        Assert.Equal(docEntry, b.Text("txtDocEntry"))
        Print(b, 74, docEntry)
        ' The parent's own page, opened by id, sends Issue for Production to the issue form.
        b.Get("Production/motherPoForm.aspx?id=" & docEntry)
        b.Click("btnIssueForProduction")
        Assert.Contains("issuerawmaterialsForm.aspx", b.Url)
    End Sub
#End Region

#Region "Barcode printing set-up"
    <Fact>
    Public Sub BarcodeSetUpListsTheItemsFromOneCodeToAnother()
        Dim prefix = Code("BC")
        For Each n In {"1", "2", "3"}
            ' Three items with codes prefix1 to prefix3, each with an SRP of 99.
            Db.Execute("insert into item (itmcode, itmnme, stockCode, isActive, weight, SRP, UoM, karatofgold, dtadded) values (@p0, @p1, @p2, 1, 1.5, 99, 'pc', '18', now())", prefix & n, "Ring " & n, "S" & n)
        Next
        Dim b = NewUserBrowser()
        b.Get("Maintenance/ItemForBarcodeListForm.aspx")
        ' Before extracting, none of them is listed.
        Assert.Equal(-1, RowOf(b, "gvList", prefix))
        ' The range from prefix1 to prefix2 lists those two and not prefix3.
        b.Click("btnExtract", Fields("txtFromItem", prefix & "1", "txtToItem", prefix & "2"))
        Assert.True(RowOf(b, "gvList", prefix & "1") >= 0)
        Assert.True(RowOf(b, "gvList", prefix & "2") >= 0)
        Assert.Equal(-1, RowOf(b, "gvList", prefix & "3"))
        ' The SRP of 99 is shown as "99.00".
        Assert.Contains("99.00", b.Html)
        ' Selecting a listed item opens its item form.
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", prefix & "2"))
        Assert.Contains("Maintenance/ItemForm.aspx", b.Url)
    End Sub
#End Region

End Class
