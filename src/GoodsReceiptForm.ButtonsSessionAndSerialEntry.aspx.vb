Imports QCore.MethodHelper
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Web.Services


Partial Public Class GoodsReceiptForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Takes the highest six-digit tail of this branch's GR numbers and adds one. With a max of 41
    ''' the result is "GR-" plus the branch code plus "-000042". ifnull turns an empty table into 0,
    ''' so the first number is 000001. PadLeft only pads and never cuts, so a number past 999999
    ''' comes out with seven digits.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim sSQLstring As String = ""
        Dim lastNumber As Long = 0
        Dim objBase As New BasePage
        sSQLstring = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM greceipth where brcode='" & Session("brcode") & "'"
        dt = objBase.GetSQLQuery(sSQLstring, Session("dbName"))
        ' The aggregate returns one row, and Exit For reads just that row.
        For Each dr In dt.Rows
            lastNumber = dr("MaxTrans")
            Exit For
        Next

        Return "GR-" & Session("brcode") & "-" & (lastNumber + 1).ToString().PadLeft(6, "0")

    End Function

    ''' <summary>
    ''' Works like GenerateNewTransNo, but the max is taken over every branch and the branch code is
    ''' not part of the result. A max of 7 gives "DRAFT-GR-000008".
    ''' </summary>
    Public Function GenerateNewDraftNo() As String
        Dim dt As New DataTable
        Dim sSQLstring As String = ""
        Dim lastNumber As Long = 0
        Dim objBase As New BasePage
        sSQLstring = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans FROM greceipth"
        dt = objBase.GetSQLQuery(sSQLstring, Session("dbName"))
        For Each dr In dt.Rows
            lastNumber = dr("MaxTrans")
            Exit For
        Next

        Return "DRAFT-GR-" & (lastNumber + 1).ToString().PadLeft(6, "0")

    End Function
   
    ''' <summary>
    ''' The comparison is case-sensitive. Only a label reading exactly "Draft" skips
    ''' RemoveUnsaveLines before leaving for the list page.
    ''' </summary>
    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        If lblStatus.Text <> "Draft" Then
            RemoveUnsaveLines()
        End If

        Response.Redirect("GoodsReceiptListForm.aspx")
    End Sub
    ''' <summary>
    ''' CommandArgument on the clicked LinkButton carries the line ID. The line row is deleted
    ''' first, then its GR serial rows for the current transaction. SaveSession runs before the
    ''' redirect so the header values typed on the form come back through GetSession after the
    ''' reload.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim sSQLString As String = ""
        Dim objbase As New BasePage()


        Dim lineId As String = (TryCast(sender, LinkButton)).CommandArgument
        sSQLString = "Delete From greceiptl Where greceiptlID ='" & Replace(lineId, "'", "''") & "' "

        objbase.RunSQL(sSQLString, Session("dbName"))

        ' Serial rows are linked to the line through LID, and fromModule 'GR' keeps rows of other
        ' modules with the same LID out of the delete.
        sSQLString = "Delete From serialtrans Where `LID`='" & Replace(Trim(lineId), "'", "''") & "' " &
                    "   and fromModule = 'GR'" &
                    "    and transno = '" & Session("transno") & "' "
        objbase.RunSQL(sSQLString, Session("dbName"))

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub
    ''' <summary>
    ''' Both strings go inside single-quoted script literals, so an apostrophe in either one would
    ''' end the literal early. The messages passed in this class have none.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub
    ''' <summary>
    ''' The steps run in order. Session transNo is emptied and the header session values are reset,
    ''' so GetSession has nothing to restore. The form is cleared and enabled. Only then are the
    ''' date and a new number filled in, because ClearFields would wipe them if it ran later.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)

        Session("transNo") = ""
        InitializeSession()
        PopulateItems()
        ClearFields()

        EnableFields(True)

        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        ' Because the status is set to "New" just above, the check below always disables printing
        ' for a new document.
        lblStatus.Text = "New"

        btnPost.Visible = True
        btnCancel.Visible = True
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        ' btnAddNew is looked up inside ActionPanel and may not be there, so it is hidden only
        ' when found.
        Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If


        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False

    End Sub
    ''' <summary>
    ''' EditMode is stored as the string "True", not a Boolean. Printing stays enabled only for the
    ''' listed statuses, so an unknown status disables it.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        Session("EditMode") = "True"
        EnableFields(True)

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If

        btnEdit.Visible = False
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False

        ' Editing the line grid is switched on along with the header fields.
        EnableDisableGvList(True)

    End Sub
    ''' <summary>
    ''' Sets the same six keys to "" as ClearSession does. An empty transdate fails the IsDate test
    ''' in GetSession, so nothing is restored afterwards.
    ''' </summary>
    Sub InitializeSession()
        Session("issuetype") = ""
        Session("remarks") = ""
        Session("docreference") = ""
        Session("documentDate") = ""
        Session("toWarehouse") = ""
        Session("transdate") = ""
    End Sub
    ''' <summary>
    ''' IsDate on transdate works as the flag that SaveSession has run with a date filled in. If the
    ''' date was blank when saved, none of the other fields are restored either.
    ''' </summary>
    Sub GetSession()

        If IsDate(Session("transdate")) Then
            txtTransDate.Text = Session("transdate")
            txtDocumentDate.Text = Session("documentDate")
            ' Setting SelectedValue assumes the stored value is one of the list items.
            cboToWarehouse.SelectedValue = Session("toWarehouse")
            cboType.SelectedValue = Session("issuetype")
            txtRemarks.Text = Session("remarks")
            txtDocReference.Text = Session("docreference")
        End If
    End Sub
    Sub ClearSession()
        Session("transdate") = ""
        Session("documentDate") = ""
        Session("toWarehouse") = ""
        Session("issuetype") = ""
        Session("remarks") = ""
        Session("docreference") = ""
    End Sub

    ''' <summary>
    ''' Each key here matches the one GetSession reads back. The issue type is stored under
    ''' "issuetype", even though this is a receipt.
    ''' </summary>
    Sub SaveSession()
        Session("issuetype") = cboType.SelectedValue
        Session("remarks") = Trim(txtRemarks.Text)
        Session("docreference") = Trim(txtDocReference.Text)
        Session("documentDate") = txtDocumentDate.Text
        Session("toWarehouse") = cboToWarehouse.SelectedValue
        Session("transdate") = txtTransDate.Text

    End Sub
    ''' <summary>
    ''' A page method called from client script. EnableSession lets the shared method reach Session.
    ''' Only three keys are written, and docreference is stored untrimmed while the other two are
    ''' trimmed. transdate is not touched, so GetSession still needs an earlier SaveSession with a
    ''' date.
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(ByVal issuetype As String, ByVal remarks As String, ByVal docreference As String) As String

        HttpContext.Current.Session("issuetype") = Trim(issuetype)
        HttpContext.Current.Session("remarks") = Trim(remarks)
        HttpContext.Current.Session("docreference") = docreference

        Return "Saved"
    End Function
    ''' <summary>
    ''' Runs when both warehouse-filter flags are "Y". If the user has an active control row for
    ''' item group '165' on the chosen warehouse, no group filter is added. Otherwise the items are
    ''' limited to the groups that the user's active rows allow for that warehouse.
    ''' </summary>
    Protected Sub btnSearchItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim objBase As New BasePage
        Dim sSQLstring As String = ""
        Dim sFilterItemGrp As String = ""

        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then

            sSQLstring = "select itemgroupCode " &
                        "FROM warehousecontroll l " &
                        " Left Join warehousecontrolh h on l.code=h.code " &
                        " Where h.isActive = 1  " &
                        "    and l.itemgroupCode = '165' " &
                        "    and h.username = '" & Replace(Session("usernm"), "'", "''") & "'  " &
                        "    and l.whsecode = '" & Replace(cboToWarehouse.SelectedValue, "'", "''") & "' "

            dt = objBase.GetSQLQuery(sSQLstring, Session("dbName"))
            If dt.Rows.Count = 0 Then
                sFilterItemGrp = "   and itmsgrpcod in (select itemgroupCode " &
                                "                      FROM warehousecontroll l  " &
                                "                       Left Join warehousecontrolh h on l.code=h.code  " &
                                "                       Where h.isActive = 1    " &
                                "                           and h.username = '" & Replace(Session("usernm"), "'", "''") & "'  " &
                                "                           and l.whsecode = '" & Replace(cboToWarehouse.SelectedValue, "'", "''") & "')  "
            End If
        End If


        ' The name may contain the search text anywhere, while the code must start with it. Only
        ' active inventory items are returned, sorted by name and capped at 20 rows.
        sSQLstring = "select itmnme, " &
                "       itmcode " &
                "From Item i" &
                " where (itmnme like '%" & Replace(Trim(txtSearchItem.Text), "'", "''") & "%'   " &
                " or itmcode like '" & Replace(Trim(txtSearchItem.Text), "'", "''") & "%')   " &
                " and ( (i.invntItem = 1 and i.isActive=1) " &
                " ) " & sFilterItemGrp & "Order by itmnme Limit 20 "


        dt = objBase.GetSQLQuery(sSQLstring, Session("dbName"))


        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ' The search popup is opened again after the postback so the bound results are shown.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub
    ''' <summary>
    ''' Unlike btnSearchItem_Click, this matches on the name only, adds no warehouse group filter
    ''' and has no row limit.
    ''' </summary>
    Sub PopulateSearchItem(ByVal sSearch As String)
        Dim dt As New DataTable
        Dim objBase As New BasePage
        Dim sSQLstring As String = ""

        sSQLstring = "select itmnme, " &
                "       itmcode " &
                "From Item i" &
                " where itmnme like '%" & Replace(Trim(sSearch), "'", "''") & "%'  " &
                "  and ( (i.invntItem = 1 and i.isActive=1) " &
                " ) Order by itmnme "

        dt = objBase.GetSQLQuery(sSQLstring, Session("dbName"))
        gvItemList.DataSource = dt
        gvItemList.DataBind()


    End Sub
    ''' <summary>
    ''' Reads the selected line by cell position: cell 1 is the code, cell 2 the name and cell 9 the
    ''' serial/batch type. The type is upper-cased, so "none" or "Serial" also match. Changing the
    ''' grid's column order would break these reads.
    ''' </summary>
    Protected Sub OnSelectedTransferItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim row As GridViewRow = Me.gvList.SelectedRow

        Dim sItemCode As String = row.Cells(1).Text
        Dim sItemName As String = row.Cells(2).Text
        Dim isSerial As String = UCase(row.Cells(9).Text)
        Dim txtQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
        Dim lblLineID As Label = TryCast(row.Cells(0).FindControl("lblLineID"), Label)
        Dim sLineid As String = lblLineID.Text


        If isSerial = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If
        ' The quantity must be numeric before the popup opens, because PopulateSerial converts the
        ' copied value with CDbl.
        If Not IsNumeric(txtQty.Text) Then
            ShowPopupMessage("Kindly add a valid qty first before adding a serial/batch.", "Qty not valid")
            Exit Sub
        End If

        txtItemCodePop.Text = sItemCode
        txtItemNamePop.Text = sItemName
        txtItemQtyPop.Text = txtQty.Text
        txtItemGRPOLID.Text = sLineid
        ' A serial always covers qty 1, so that box is locked. A batch starts at the whole line
        ' qty and can be edited. Any other type leaves the box as it was.
        If UCase(isSerial) = "SERIAL" Then
            txtQtyPop.Text = "1"
            txtQtyPop.Enabled = False
        ElseIf UCase(isSerial) = "BATCH" Then
            txtQtyPop.Text = txtQty.Text
            txtQtyPop.Enabled = True
        End If


        ' The transaction number and item code are passed in, but PopulateSerial filters by the
        ' line ID alone.
        PopulateSerial(Session("transNo"), sItemCode, sLineid)

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub
    ''' <summary>
    ''' Removes the picked serial by setting isActive to 0 instead of deleting the row. The match is
    ''' on item, serial number, GR module and current transaction. The list is then rebuilt and the
    ''' popup shown again.
    ''' </summary>
    Protected Sub OnSelectedSerialIndexChanged(sender As Object, e As EventArgs) Handles gvSerial.SelectedIndexChanged
        Dim dt As New DataTable
        Dim objBase As New BasePage
        Dim sSQLstring As String = ""
        Dim row As GridViewRow = Me.gvSerial.SelectedRow
        Dim sSerialNo As String = row.Cells(0).Text

        sSQLstring = "Update serialtrans SET " &
                    "      isActive =0  where itemcode = '" & Replace(Trim(txtItemCodePop.Text), "'", "''") & "' " &
                    "   and isActive = '1' " &
                    "   and serialNo = '" & Replace(Trim(sSerialNo), "'", "''") & "' " &
                    "   and fromModule = 'GR'" &
                    "   and transNo = '" & Trim(Session("transNo")) & "'" &
                    " Order by serialNo, dtAdded"

        objBase.RunSQL(sSQLstring, Session("dbName"))

        PopulateSerial(Session("transNo"), Trim(txtItemCodePop.Text), txtItemGRPOLID.Text)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "ShowSerialPop();", True)
    End Sub
    ''' <summary>
    ''' The search is run again so the new page index applies to fresh results. With the 20-row cap,
    ''' every page is drawn from those 20 rows.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvItemList.PageIndex = e.NewPageIndex
        btnSearchItem_Click(sender, e)
    End Sub
    ''' <summary>
    ''' Lists the active GR serial/batch rows of one line and sets the popup buttons from the sum of
    ''' their quantities. Column 3 is shown only while session transNo is empty.
    ''' </summary>
    Sub PopulateSerial(ByVal mTransNo As String, ByVal mItemCode As String, ByVal lineID As String)

        Dim dt As New DataTable
        Dim objBase As New BasePage
        Dim sSQLstring As String = ""

        sSQLstring = "select serialNo, " &
                "       qty, " &
                "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " &
                "From serialtrans " &
                " where LID = '" & Replace(lineID, "'", "''") & "' " &
                "   and isActive = '1' " &
                "   and fromModule = 'GR'" &
                " Order by serialNo, dtAdded"

        dt = objBase.GetSQLQuery(sSQLstring, Session("dbName"))
        gvSerial.DataSource = dt
        gvSerial.DataBind()

        If Session("transNo") = "" Then
            gvSerial.Columns(3).Visible = True
        Else
            gvSerial.Columns(3).Visible = False
        End If

        ' total qty already taken by the serials/batches
        Dim iQtyTaken As Double = 0

        For Each dr In dt.Rows
            iQtyTaken = iQtyTaken + CDbl(dr("qty"))
        Next
        ' The total is shown with six decimals.
        lblTotalSelected.Text = FormatNumber(iQtyTaken, 6)

        ' Compares exact Double values. With a line qty of 5, a total of 5 disables both buttons.
        ' A total of 2 leaves adding on and auto-create off. A total of 0 enables both, so
        ' auto-create is offered only for a line that has no serials yet.
        If iQtyTaken = CDbl(txtItemQtyPop.Text) Then
            btnAddSerialNoPop.Enabled = False
            btnAutoCreate.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
            If iQtyTaken = 0 Then
                btnAutoCreate.Enabled = True
            Else
                btnAutoCreate.Enabled = False
            End If

        End If

        ' With no transaction number, the popup offers Cancel and an "Apply" button. Otherwise it
        ' shows a single "Close" button.
        If Trim(Session("transNo")) <> "" Then
            btnSerialPopCancel.Visible = False
            btnSerialPopClose.Text = "Close"
        Else
            btnSerialPopCancel.Visible = True
            btnSerialPopClose.Text = "Apply"
        End If

    End Sub
    ''' <summary>
    ''' Checks run in order, and the first failure sets the status label, reopens the popup and
    ''' exits. The checks are: serial present, qty numeric, total within the line qty, serial not
    ''' open in osri, and serial not already active in this transaction.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        Dim dt As New DataTable
        Dim objBase As New BasePage
        Dim sSQLstring As String = ""
        Dim expiredate As Nullable(Of Date)

        ' The expiration date is optional, and text that is not a date is stored as SQL null.
        If IsDate(txtExpirationDate.Text) Then
            expiredate = CDate(txtExpirationDate.Text)
        Else
            expiredate = Nothing
        End If

        If Trim(txtSerialNoPop.Text) = "" Then
            lblSerialPopStat.Text = "Adding Failed! Please enter a serial no."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If
        If Not IsNumeric(txtQtyPop.Text) Then
            lblSerialPopStat.Text = "Adding Failed! Please enter a valid numeric value."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' Adds up the active GR quantities already recorded for this line. ifnull returns 0 when
        ' there are none.
        sSQLstring = "select ifnull(sum(qty),0) as totalQty From serialtrans " &
                    " where LID = @lid " &
                    "   and isActive = '1' " &
                    "   and fromModule = 'GR'"
        Dim cmdTaken As New MySql.Data.MySqlClient.MySqlCommand(sSQLstring, objBase.GetConnection(Session("dbName")))
        cmdTaken.Parameters.AddWithValue("@lid", txtItemGRPOLID.Text)
        dt = New DataTable
        Dim adpTaken As New MySql.Data.MySqlClient.MySqlDataAdapter(cmdTaken)
        adpTaken.Fill(dt)
        Dim dQtyTaken As Double = 0
        If dt.Rows.Count > 0 Then
            dQtyTaken = CDbl(dt.Rows(0)("totalQty"))
        End If

        ' Both sides are rounded to six places before comparing. With a line qty of 10 and 7
        ' taken, entering 4 gives 11 and is rejected, while entering 3 gives 10 and is accepted.
        If Math.Round(CDbl(txtQtyPop.Text) + dQtyTaken, 6) > Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
            lblSerialPopStat.Text = "Adding Failed! The qty for this batch must not be greater than the qty indicated for the item."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' Rejects a serial found in osri with status 0 and a remaining qty above zero.
        sSQLstring = "select serialno from osri where serialno='" & Replace(Trim(txtSerialNoPop.Text), "'", "''") & "' and status=0 and remqty > 0 "
        dt = objBase.GetSQLQuery(sSQLstring, Session("dbname"))
        If dt.Rows.Count > 0 Then
            lblSerialPopStat.Text = "Adding Failed! Serial number already exists!"
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        Else
            lblSerialPopStat.Text = ""
        End If
        ' The duplicate check covers only active rows of the current transaction, so a serial used
        ' in another transaction passes this test.
        sSQLstring = "select serialno from serialTrans where serialno='" & Replace(Trim(txtSerialNoPop.Text), "'", "''") & "' AND isActive = '1' AND transNo = '" & Replace(Trim(Session("transNo")), "'", "''") & "' "

        dt = objBase.GetSQLQuery(sSQLstring, Session("dbname"))
        If dt.Rows.Count > 0 Then
            lblSerialPopStat.Text = "Adding Failed! Serial number already exists!"
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        Else
            lblSerialPopStat.Text = ""
        End If

        ' qty and remQty both start as the entered amount. The line ID goes through CDbl, so it
        ' must be numeric.
        sSQLstring = "Insert Into serialtrans (" &
                    "   fromModule," &
                    "   transNo," &
                    "   itemCode," &
                    "   serialNo," &
                    "   qty," &
                    "   remQty," &
                    "   expirationdate," &
                    "   lid," &
                    "   isActive," &
                    "   addedByUser," &
                    "   dtAdded " &
                    " ) Values ( " &
                    "    'GR'," &
                    "   '" & Trim(Session("transNo")) & "'," &
                    "   '" & Replace(Trim(txtItemCodePop.Text), "'", "''") & "'," &
                    "   '" & Replace(Trim(txtSerialNoPop.Text), "'", "''") & "'," &
                    "   '" & CDbl(txtQtyPop.Text) & "'," &
                    "   '" & CDbl(txtQtyPop.Text) & "', " &
                    "    " & IIf(Not IsNothing(expiredate), "'" & Format(expiredate, "yyyy-MM-dd") & "'", "null") & ", " &
                    "   '" & CDbl(txtItemGRPOLID.Text) & "', " &
                    "   '1', " &
                    "   '" & Trim(Session("usercd")) & "', " &
                    "   now() " &
                    ")"

        objBase.RunSQL(sSQLstring, Session("dbName"))
        ' The serial box is emptied for the next entry, while the qty box keeps its value.
        txtSerialNoPop.Text = ""
        PopulateSerial(Session("transNo"), Trim(txtItemCodePop.Text), txtItemGRPOLID.Text)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "ShowSerialPop();", True)
    End Sub

End Class
