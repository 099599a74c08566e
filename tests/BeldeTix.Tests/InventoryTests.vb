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
    Private Shared Function Fields(ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    Private Shared Function Code(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper()
    End Function

    ''' <summary>A new head-office user of role 1 (all modules), logged in: staged lines of other tests are not theirs.</summary>
    Private Shared Function NewUserBrowser() As Browser
        Dim user = Code("u").ToLower()
        Db.Execute("insert into users (usercd, usernm, brcode, departmentCode, roleID, inactive, admin, pswrd, defaultWarehouse) " &
                   "values (@p0, @p1, '000', 'ADMIN', 1, 0, 0, aes_encrypt('pw1', 'YOUR_ENCRYPTION_KEY'), 'WHSEMAIN')", user, "User " & user)
        Dim b As New Browser
        b.Login(user, "pw1")
        Return b
    End Function

    ''' <summary>An inventory item of head office with stock in a warehouse, and serials or batches in OSRI.</summary>
    Friend Shared Function NewItem(manageBy As String, onHand As Double, Optional warehouse As String = "WHSEMAIN", Optional serials As String() = Nothing, Optional price As Double = 10) As String
        Dim item = Code("IT")
        Db.Execute("insert into item (itmcode, itmnme, itemnm, invntItem, invntlItem, isActive, manageItemBy, inventoryUoM, unitprice, barcode, itmsgrpcod, onHand, dtadded, purchaseItem, salesItem) " &
                   "values (@p0, @p1, @p1, 1, 1, 1, @p2, 'PC', @p3, @p4, '100', @p5, now(), 1, 1)", item, "Item " & item, manageBy, price, "BC" & item, onHand)
        If onHand <> 0 Then
            Db.Execute("insert into itembranch (itemcode, brcode, warehouse, onHand, isComitted, onOrder) values (@p0, '000', @p1, @p2, 0, 0)", item, warehouse, onHand)
        End If
        For Each s In If(serials, New String() {})
            Db.Execute("insert into osri (itemcode, serialNo, sysserial, status, brcode, dtAdded, isLayAway, qty, remqty, warehousecode) " &
                       "values (@p0, @p1, @p1, 0, '000', now(), 0, 1, 1, @p2)", item, s, warehouse)
        Next
        Return item
    End Function

    Friend Shared Function NewWarehouse() As String
        Dim wh = Code("W")
        Db.Execute("insert into warehouse (warehouseCode, warehouseName, isactive, isMain, clearingWhse, dtAdded, addedByUser) values (@p0, @p1, 1, 0, 'N', now(), 'manager')", wh, "Warehouse " & wh)
        Return wh
    End Function

    Private Shared Function OnHand(item As String, Optional warehouse As String = "WHSEMAIN") As Double
        Return CDbl(If(Db.Scalar("select ifnull(sum(onHand),0) from itembranch where itemcode=@p0 and warehouse=@p1", item, warehouse), 0))
    End Function

    ''' <summary>The full field names of a control in every data row of a grid, in the rows' order.</summary>
    Private Shared Function RowNames(b As Browser, grid As String, id As String) As List(Of String)
        Dim names As New List(Of String)
        For Each m As Match In Regex.Matches(b.Html, "name=""([^""]*\$" & grid & "\$ctl\d+\$" & id & ")""")
            If Not names.Contains(m.Groups(1).Value) Then names.Add(m.Groups(1).Value)
        Next
        Return names
    End Function

    ''' <summary>The postback targets of a link button in every data row of a grid, in the rows' order.</summary>
    Private Shared Function RowLinks(b As Browser, grid As String, id As String) As List(Of String)
        Dim names As New List(Of String)
        For Each m As Match In Regex.Matches(b.Html, "__doPostBack\(&#39;([^&]*\$" & grid & "\$ctl\d+\$" & id & ")&#39;|__doPostBack\('([^']*\$" & grid & "\$ctl\d+\$" & id & ")'")
            Dim n = If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)
            If Not names.Contains(n) Then names.Add(n)
        Next
        Return names
    End Function

    ''' <summary>A dimension code for each line of a grid, for the dimensions that other tests may have made required.</summary>
    Private Shared Function Dimensions(b As Browser, grid As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each id In {"txtOcrCode", "txtOcrCode2", "txtOcrCode3", "txtOcrCode4", "txtOcrCode5"}
            For Each n In RowNames(b, grid, id)
                d(n) = "D1"
            Next
        Next
        Return d
    End Function

    ''' <summary>The index of the first data row of a grid whose text holds <paramref name="text"/>, or -1.</summary>
    Private Shared Function RowOf(b As Browser, grid As String, text As String) As Integer
        Dim m = Regex.Match(b.Html, "<table[^>]*id=""[^""]*_" & grid & """.*?</table>", RegexOptions.Singleline)
        If Not m.Success Then Return -1
        Dim rows = Regex.Matches(m.Value, "<tr.*?</tr>", RegexOptions.Singleline)
        Dim i = -1
        For Each r As Match In rows
            If r.Value.Contains("<th") Then Continue For
            i += 1
            If r.Value.Contains(text) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The document's status label (its audit-trail attribute holds markup, which Browser.Text stops at).</summary>
    Private Shared Function Status(b As Browser) As String
        Dim m = Regex.Match(b.Html, "id=""[^""]*_lblStatus"".*?>([^<>]*)</span>", RegexOptions.Singleline)
        Return If(m.Success, m.Groups(1).Value.Trim(), Nothing)
    End Function

    ''' <summary>Opens the form's first print layout of the module and checks that it prints the document.</summary>
    Private Shared Sub Print(b As Browser, moduleID As Integer, transNo As String)
        Dim link = Regex.Match(b.Html, "Reports/PrintReportForm\.aspx\?m=" & moduleID & "&(amp;)?l=(\d+)&(amp;)?t=" & Regex.Escape(transNo))
        Assert.True(link.Success, "no print layout of module " & moduleID)
        Dim pdf = b.Get("Reports/PrintReportForm.aspx?m=" & moduleID & "&l=" & link.Groups(2).Value & "&t=" & transNo)
        Assert.StartsWith("%PDF", pdf)
    End Sub

    ''' <summary>The message the page shows through AlertMessage, heading and text.</summary>
    Private Shared Function Alert(b As Browser) As String
        Dim m = Regex.Match(b.Html, "AlertMessage\(('.*?)\);")
        Return If(m.Success, m.Groups(1).Value, "")
    End Function
#End Region

#Region "Goods issue"
    Private Shared Function NewIssueType() As String
        Dim type = Code("GIT")
        Db.Execute("insert into goodsissuetype (typeCode, typename, glaccount, isActive) values (@p0, @p1, '5000', 1)", type, "Issue " & type)
        Return type
    End Function

    ''' <summary>Opens a new goods issue from the list and adds the items through the item search.</summary>
    Private Shared Sub NewGoodsIssue(b As Browser, type As String, ParamArray items() As String)
        b.Get("Inventory/GoodsIssueListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("GoodsIssueForm.aspx", b.Url)
        For Each item In items
            b.Click("btnSearchItem", Fields("cboFromWarehouse", "WHSEMAIN", "cboType", type, "txtSearchItem", item))
            b.Click("btnSelect", Fields(RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Next
    End Sub

    <Fact>
    Public Sub GoodsIssueIsPostedWithASerialAndTakesTheStockOut()
        Dim type = NewIssueType()
        Dim plain = NewItem("None", 10)
        Dim serial = Code("SN")
        Dim managed = NewItem("Serial", 2, serials:={serial, serial & "B"})
        Dim b = NewUserBrowser()
        NewGoodsIssue(b, type, plain, managed)
        Dim qty = RowNames(b, "gvList", "txtItemQty")
        Assert.Equal(2, qty.Count)
        Dim lines = Dimensions(b, "gvList")
        lines(qty(RowOf(b, "gvList", plain))) = "3"
        lines(qty(RowOf(b, "gvList", managed))) = "1"
        b.Click("btnApplyChanges", lines)

        b.PostBack(RowLinks(b, "gvList", "lnkSerial")(RowOf(b, "gvList", managed)), "")
        Assert.Contains("ShowSerialPop", b.Html)
        b.Click("btnAddSerialNoPop", Fields(RowNames(b, "gvSerial", "chkRow")(RowOf(b, "gvSerial", serial & "<")), "on"))
        Assert.Equal("1.000000", b.Text("lblTotalSelected"))

        b.Click("btnPost", Fields("cboType", type, "txtDocReference", "REF1"))
        Assert.Equal("Posted", Status(b))
        Dim transNo = b.Text("txtTransNo")
        Assert.StartsWith("GI-000-", transNo)
        Assert.Equal(7.0, OnHand(plain))
        Assert.Equal(1.0, OnHand(managed))
        Assert.Equal("1", CStr(Db.Scalar("select status from osri where itemcode=@p0 and serialNo=@p1", managed, serial)))
        Assert.Equal(4.0, CDbl(Db.Scalar("select ttlqty from gissueh where transno=@p0", transNo)))
        Print(b, 31, transNo)

        b.Get("Inventory/GoodsIssueListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", transNo))
        Dim row = RowOf(b, "gvList", transNo)
        Assert.True(row >= 0)
        b.PostBack("gvList", "Select$" & row)
        Assert.Equal(transNo, b.Text("txtTransNo"))
        Assert.Equal("Posted", Status(b))
        Assert.Equal(2, RowNames(b, "gvList", "txtItemQty").Count)
    End Sub
    ''' <summary>An approval template of one stage for the module, asked of the user, approved by manager.</summary>
    Private Shared Sub NeedsApproval(user As String, moduleID As Integer)
        Db.Execute("insert into apptemp (name, objType, isActive) values (@p0, @p1, 1)", "Approval " & user, moduleID)
        Dim wtm = CInt(Db.Scalar("select max(wtmCode) from apptemp"))
        Db.Execute("insert into apptemp1 (UserID, WtmCode) select userid, @p0 from users where usercd=@p1", wtm, user)
        Db.Execute("insert into apptemp2 (sortID, wstcode, wtmCode, MaxReqr, MaxRejReqr) values (1, 'S1', @p0, 1, 1)", wtm)
        Db.Execute("insert into apptemp3 (wtmCode, wstCode, UserID) select @p0, 'S1', userid from users where usercd='manager'", wtm)
    End Sub

    Private Shared Function UserOf(b As Browser) As String
        Return CStr(Db.Scalar("select usercd from users where usernm=@p0", b.Text("lblName")))
    End Function

    <Fact>
    Public Sub GoodsIssueDraftGoesForApprovalAndIsPostedOnceApproved()
        Dim type = NewIssueType()
        Dim item1 = NewItem("None", 5)
        Dim item2 = NewItem("None", 5)
        Dim b = NewUserBrowser()
        NeedsApproval(UserOf(b), 30)
        NewGoodsIssue(b, type, item1, item2)
        b.Click("btnApplyChanges", Dimensions(b, "gvList"))
        b.Click("btnPost", Fields("cboType", type, "txtDocReference", "APP1"))
        Assert.Contains("ShowForApproval();", b.Html)
        b.Click("btnForApproval", Fields("txtApprovalRemarks", "please approve"))
        Dim draftNo = b.Text("txtTransNo")
        Assert.StartsWith("DRAFT-GI-", draftNo)
        Assert.Equal("Pending", b.Text("lblApprovalStatus"))
        Assert.Equal(1, CInt(Db.Scalar("select approvalStat from gissueh where draftNo=@p0", draftNo)))
        Assert.Equal(5.0, OnHand(item1))

        ' opened again from the list, a pending draft offers no Post
        b.Get("Inventory/GoodsIssueListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", draftNo))
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", draftNo))
        Assert.Equal("Draft", Status(b))
        Assert.Equal("Pending", b.Text("lblApprovalStatus"))
        Assert.DoesNotContain("_btnPost""", b.Html)

        Db.Execute("update gissueh set approvalStat=2 where draftNo=@p0", draftNo)
        b.Get("Inventory/GoodsIssueListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", draftNo))
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", draftNo))
        Assert.Equal("Approved", b.Text("lblApprovalStatus"))
        b.Click("btnPost")
        Assert.Equal("Posted", Status(b))
        Assert.StartsWith("GI-000-", b.Text("txtTransNo"))
        Assert.Equal(4.0, OnHand(item1))
        Assert.Equal(4.0, OnHand(item2))
        Assert.Equal(2, CInt(Db.Scalar("select count(*) from gissuel where transno=@p0", b.Text("txtTransNo"))))
    End Sub

    <Fact>
    Public Sub GoodsIssueAsksForAReferenceAndRefusesMoreThanTheStock()
        Dim type = NewIssueType()
        Dim item = NewItem("None", 2)
        Dim b = NewUserBrowser()
        NewGoodsIssue(b, type, item)
        Dim lines = Dimensions(b, "gvList")
        lines(RowNames(b, "gvList", "txtItemQty")(0)) = "3"
        b.Click("btnApplyChanges", lines)
        Assert.Contains("negative inventory", Alert(b))
        Assert.Equal(1.0, CDbl(Db.Scalar("select qty from gissuel where itemcd=@p0", item)))

        b.Click("btnPost", Fields("cboType", type, "txtDocReference", ""))
        Assert.Contains("Please enter a reference no.", Alert(b))
        Assert.Equal("", CStr(Db.Scalar("select transno from gissuel where itemcd=@p0", item)))
        Assert.Equal(2.0, OnHand(item))
    End Sub
#End Region

#Region "Goods receipt"
    Private Shared Function NewReceiptType() As String
        Dim type = Code("GRT")
        Db.Execute("insert into goodsreceipttype (typeCode, typename, glaccount, isActive) values (@p0, @p1, '4000', 1)", type, "Receipt " & type)
        Return type
    End Function

    <Fact>
    Public Sub GoodsReceiptCreatesItsSerialsAndPutsTheStockIn()
        Dim type = NewReceiptType()
        Dim plain = NewItem("None", 0)
        Dim managed = NewItem("Serial", 0)
        Dim b = NewUserBrowser()
        b.Get("Inventory/GoodsReceiptListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("GoodsReceiptForm.aspx", b.Url)
        For Each item In {plain, managed}
            b.Click("btnSearchItem", Fields("cboToWarehouse", "WHSEMAIN", "cboType", type, "txtSearchItem", item))
            b.Click("btnSelect", Fields(RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Next
        Dim qty = RowNames(b, "gvList", "txtItemQty")
        Dim lines = Dimensions(b, "gvList")
        lines(qty(RowOf(b, "gvList", plain))) = "3"
        lines(qty(RowOf(b, "gvList", managed))) = "2"
        b.Click("btnApplyChanges", lines)

        b.PostBack(RowLinks(b, "gvList", "lnkSerial")(RowOf(b, "gvList", managed)), "")
        Dim prefix = Code("S") & "-"
        b.Click("btnAutoCreate", Fields("txtString", prefix, "txtNumber", "001"))
        Assert.Equal("2.000000", b.Text("lblTotalSelected"))
        Assert.True(RowOf(b, "gvSerial", prefix & "002") >= 0)
        b.Click("btnSerialPopClose")

        b.Click("btnPost", Fields("cboType", type, "txtDocReference", "GR1"))
        Assert.Equal("Posted", Status(b))
        Dim transNo = b.Text("txtTransNo")
        Assert.StartsWith("GR-", transNo)
        Assert.Equal(3.0, OnHand(plain))
        Assert.Equal(2.0, OnHand(managed))
        Assert.Equal(2, CInt(Db.Scalar("select count(*) from osri where itemcode=@p0 and status=0 and remqty=1 and warehousecode='WHSEMAIN'", managed)))
        Print(b, 32, transNo)

        b.Get("Inventory/GoodsReceiptListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", transNo))
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", transNo))
        Assert.Equal(transNo, b.Text("txtTransNo"))
        Assert.Equal(2, RowNames(b, "gvList", "txtItemQty").Count)
    End Sub

    <Fact>
    Public Sub GoodsReceiptWantsAllItsSerialsBeforeItIsPostedOrSaved()
        Dim type = NewReceiptType()
        Dim managed = NewItem("Serial", 0)
        Dim b = NewUserBrowser()
        b.Get("Inventory/GoodsReceiptListForm.aspx")
        b.Click("btnNewBranch")
        b.Click("btnSearchItem", Fields("cboToWarehouse", "WHSEMAIN", "cboType", type, "txtSearchItem", managed))
        b.Click("btnSelect", Fields(RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Dim lines = Dimensions(b, "gvList")
        lines(RowNames(b, "gvList", "txtItemQty")(0)) = "2"
        b.Click("btnApplyChanges", lines)

        ' one serial of two, typed by hand; an existing serial is refused
        Dim taken = Code("SN")
        Db.Execute("insert into osri (itemcode, serialNo, status, remqty, qty, warehousecode) values (@p0, @p1, 0, 1, 1, 'WHSEMAIN')", managed, taken)
        b.PostBack(RowLinks(b, "gvList", "lnkSerial")(0), "")
        b.Click("btnAddSerialNoPop", Fields("txtSerialNoPop", taken, "txtQtyPop", "1"))
        Assert.Contains("already exists", b.Text("lblSerialPopStat"))
        b.Click("btnAddSerialNoPop", Fields("txtSerialNoPop", taken & "X", "txtQtyPop", "1"))
        Assert.Equal("1.000000", b.Text("lblTotalSelected"))
        b.Click("btnSerialPopClose")
        Assert.Contains("does not match", b.Text("lblSerialPopStat"))

        b.Get("Inventory/GoodsReceiptForm.aspx")
        b.Click("btnSaveAsDraft", Fields("cboType", type, "txtDocReference", "GR2"))
        Assert.Contains("serial", Alert(b))
        Assert.Equal(0.0, OnHand(managed))
        Assert.Equal("", CStr(Db.Scalar("select transno from greceiptl where itemcd=@p0", managed)))
    End Sub
#End Region

#Region "Inventory transfer"
    <Fact>
    Public Sub InventoryTransferMovesStockAndSerialsToTheOtherWarehouse()
        Dim toWarehouse = NewWarehouse()
        Dim plain = NewItem("None", 5)
        Dim serial = Code("SN")
        Dim managed = NewItem("Serial", 2, serials:={serial, serial & "B"})
        Dim b = NewUserBrowser()
        b.Get("Inventory/InventoryTransferListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("InventoryTransferForm.aspx", b.Url)
        For Each item In {plain, managed}
            b.Click("btnSearchItem", Fields("cboFromWarehouse", "WHSEMAIN", "cboToWarehouse", toWarehouse, "txtSearchItem", item))
            b.Click("btnSelect", Fields(RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Next
        Dim qty = RowNames(b, "gvList", "txtItemQty")
        b.Click("btnApplyChanges", Fields(qty(RowOf(b, "gvList", plain)), "2", qty(RowOf(b, "gvList", managed)), "1"))
        b.PostBack(RowLinks(b, "gvList", "lnkSerial")(RowOf(b, "gvList", managed)), "")
        b.Click("btnAddSerialNoPop", Fields(RowNames(b, "gvSerial", "chkRow")(RowOf(b, "gvSerial", serial & "<")), "on"))

        b.Click("btnPost", Fields("txtRemarks", "to the shop", "txtPrfNo", "PRF1"))
        Assert.Equal("Posted", Status(b))
        Dim transNo = b.Text("txtTransNo")
        Assert.Equal(3.0, OnHand(plain))
        Assert.Equal(2.0, OnHand(plain, toWarehouse))
        Assert.Equal(1.0, OnHand(managed))
        Assert.Equal(1.0, OnHand(managed, toWarehouse))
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
        Db.Execute("insert into warehouse (warehouseCode, warehouseName, isactive, isMain, clearingWhse, dtAdded, addedByUser) " &
                   "select 'WHSETRANSIT', 'In Transit', 1, 0, 'Y', now(), 'manager' from dual " &
                   "where not exists (select 1 from warehouse where clearingWhse='Y' and isactive='1')")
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
        For i = 0 To items.Length - 1
            lines(qty(RowOf(b, "gvList", items(i)))) = qtys(i)
        Next
        b.Click("btnApplyChanges", lines)
        For i = 0 To items.Length - 1
            If serials Is Nothing OrElse serials(i) Is Nothing Then Continue For
            b.PostBack(RowLinks(b, "gvList", "lnkSerial")(RowOf(b, "gvList", items(i))), "")
            b.Click("btnAddSerialNoPop", Fields(RowNames(b, "gvSerial", "chkRow")(RowOf(b, "gvSerial", serials(i) & "<")), "on"))
        Next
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
        Dim transNo = PostTransferOut(b, toWarehouse, {plain, managed}, {"4", "1"}, {Nothing, serial})
        Assert.Equal(1.0, OnHand(plain))
        Assert.Equal(4.0, OnHand(plain, clearing))
        Assert.Equal(0.0, OnHand(managed))
        Assert.Equal(1.0, OnHand(managed, clearing))
        Assert.Equal(2.0, CDbl(Db.Scalar("select nobox from trout where transno=@p0", transNo)))
        Print(b, 31, transNo)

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
    Public Sub TransferInReceivesATransferOutIntoItsWarehouse()
        Dim clearing = ClearingWarehouse()
        Dim toWarehouse = NewWarehouse()
        Dim plain = NewItem("None", 5)
        Dim serial = Code("SN")
        Dim managed = NewItem("Serial", 1, serials:={serial})
        Dim b = NewUserBrowser()
        Dim transferOut = PostTransferOut(b, toWarehouse, {plain, managed}, {"3", "1"}, {Nothing, serial})

        b.Get("Inventory/TransferInListForm.aspx")
        b.Click("btnNewBranch")
        Assert.Contains("TransferInForm.aspx", b.Url)
        For Each item In {plain, managed}
            b.Click("btnSearchItem", Fields("cboFromWarehouse", "WHSEMAIN", "cboToWarehouse", toWarehouse, "txtSearchItem", item))
            Assert.True(RowOf(b, "gvItemList", transferOut) >= 0)
            b.Click("btnSelect", Fields(RowNames(b, "gvItemList", "chkRow")(0), "on"))
        Next
        Assert.Equal(0, RowOf(b, "gvList", transferOut))
        b.PostBack(RowLinks(b, "gvList", "lnkSerial")(RowOf(b, "gvList", managed)), "")
        b.Click("btnAddSerialNoPop", Fields(RowNames(b, "gvSerial", "chkRow")(RowOf(b, "gvSerial", serial & "<")), "on"))
        b.Click("btnPost", Fields("txtRemarks", "received"))
        Assert.Equal("Posted", Status(b))
        Dim transNo = b.Text("txtTransNo")
        Assert.Equal(3.0, OnHand(plain, toWarehouse))
        Assert.Equal(0.0, OnHand(plain, clearing))
        Assert.Equal(1.0, OnHand(managed, toWarehouse))
        Assert.Equal("Received", CStr(Db.Scalar("select lnstatus from troutln where transno=@p0 and itemcd=@p1", transferOut, plain)))
        Print(b, 28, transNo)

        b.Get("Inventory/TransferInListForm.aspx")
        b.Click("btnSearch", Fields("txtSearch", transNo))
        b.PostBack("ctl00$MainContent$gvList", "Select$" & RowOf(b, "gvList", transNo))
        Assert.Equal(transNo, b.Text("txtTransNo"))
    End Sub
#End Region

End Class
