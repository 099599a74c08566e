' Sets up the goods receipt page's master-page labels, an "Add New" action button, the header
' fields, the buttons and the grid of item lines. LoadData splits on Session("transNo"). When it
' is empty, a new receipt is started with default values. Otherwise the stored receipt is loaded
' locked through ViewData. After either branch it always calls PopulateItems, then sets the grid
' and button states again, and ends with the Session("EditMode") override. Session values
' (transNo, EnableEdit, EditMode, usercd, brcode, dbName) link these methods, and the order of
' steps matters because later steps overwrite what earlier ones set.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports QCore
Imports VBDBHelper
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Net.Mail
Imports Newtonsoft.Json.JsonConvert

Partial Public Class GoodsReceiptForm
    Inherits System.Web.UI.Page
#Region "Initialize page"
    ''' <summary>
    ''' The button is added in code, so LoadData's FindControl("btnAddNew") finds it only if this
    ''' ran earlier in the same request; otherwise the show and hide steps for it are skipped.
    ''' </summary>
    Sub CreateButtons()
        Dim btnNew As Button = New Button()
        btnNew.ID = "btnAddNew"
        btnNew.Text = "Add New"
        AddHandler btnNew.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btnNew)
    End Sub
    ''' <summary>
    ''' Response.Redirect(url) ends the response, so the labels are never filled for a visitor
    ''' without a user code in session.
    ''' </summary>
    Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblName As Label = New Label
        Dim lblBranch As Label
        Dim lblDepartment As Label
        lblName = Me.Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")
        lblBranch = Me.Page.Master.FindControl("lblBranch")
        lblBranch.Text = Session("brnme")
        lblDepartment = Me.Page.Master.FindControl("lblDepartment")
        lblDepartment.Text = Session("departmentName")
        ' The lblDepartment variable is reused here to point at the master page's lblModule, which
        ' gets the title passed in.
        lblDepartment = Me.Page.Master.FindControl("lblModule")
        lblDepartment.Text = mTitle
    End Sub
#End Region
#Region "Load Data"
    Sub LoadData()
        ' VB treats a missing session value as equal to "", so a session with no transNo also
        ' takes the new-receipt path.
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            ' The session's default warehouse is set only if it is not blank; PopulateItems may
            ' later replace it with a line's warehouse.
            If Trim(Session("U_defaultWarehouse")) <> "" Then
                cboToWarehouse.SelectedValue = Session("U_defaultWarehouse")
            End If
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            txtExpirationDate.Text = Format(Now, "MM/dd/yyyy")
            lblStatus.Text = "New"
            GetSession()
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True
            ' lblStatus was just set to "New", which is not one of the four listed statuses, so
            ' this always disables printing.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False
            End If

            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            EnableDisableGvList(True)
        Else
            ' For a stored receipt the checks below read lblStatus, lblApprovalStatus and
            ' lblAddedByUser after ViewData runs, so they see whatever values it left there.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            InitializeSession()
            ViewData()
            GetPrintLayout()
            btnPost.Visible = False
            btnCancel.Visible = False
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If

            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = True
            End If

            btnEdit.Visible = True
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

            '----ctrol button-------------------------------------------------------------------------------
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

            ' Edit is hidden for any approval status other than empty or "For Edit". For example
            ' "Pending" hides it, while "" keeps it shown.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
            End If

            ' For a posted receipt the inner check always matches, so printing is enabled and
            ' editing is turned off.
            If lblStatus.Text = "Posted" Then
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnEdit.Enabled = False
            Else
                ' Post comes back only for a Draft that is unapproved, "Approved" or "For Edit",
                ' and only when the current session user is the one shown as having added it.
                If lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And
                lblAddedByUser.Text = Session("usercd") Then
                    btnPost.Visible = True
                End If
            End If
            '----ctrol button------------------------------------------------------------------------------
        End If

        ' PopulateItems runs after the header branch. It may lock cboToWarehouse and cboType, and
        ' it sets grid editability, which the next block sets again.
        PopulateItems()

        ' For a new receipt, Session("EnableEdit") = "True" locks the grid and Apply Changes; any
        ' other value leaves them open.
        If Session("transNo") = "" Then
            If Session("EnableEdit") = "True" Then
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
            Else
                EnableDisableGvList(True)
                btnApplyChanges.Enabled = True
                btnEditList.Enabled = False
            End If
        Else
            EnableDisableGvList(False)
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If
        ' This comes last so that edit mode on a stored receipt wins over every earlier state:
        ' fields, grid and the Post, Save and Cancel buttons open up again.
        If Trim(Session("EditMode")) = "True" And Session("transNo") <> "" Then
            EnableFields(True)
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True

            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If

            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False
            End If

            btnEdit.Visible = False
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            EnableDisableGvList(True)
        End If

    End Sub
    ''' <summary>
    ''' Queries the receipt lines, binds them to gvList, colours the serial-managed rows, totals the
    ''' quantity and sets the grid's columns for a new or stored receipt.
    ''' </summary>
    Sub PopulateItems()
        Dim dt As DataTable = New DataTable
        Dim _basePage As New BasePage
        Dim sSQL As String = ""
        Dim udtSQL As String = ""

        Dim mCustomFields As DataTable = New DataTable
        ' Each custom field alias becomes a null-safe column with a trailing comma, ready to place
        ' before another column. Aliases "Lot" and "Ref" give "ifnull(U_Lot,'') as
        ' U_Lot,ifnull(U_Ref,'') as U_Ref,". With no custom fields the string stays empty and the
        ' query is unchanged.
        mCustomFields = CustomFields(g_TableNameLine)
        For Each row In mCustomFields.Rows
            If Trim(udtSQL) = "" Then
                udtSQL = "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            Else
                udtSQL = udtSQL & "ifnull(U_" & row("aliasID") & ",'') as U_" & row("aliasID") & ","
            End If
        Next
        If Session("transNo") = "" Then

            ' Lines not yet tied to a receipt (empty transno and lnstatus) for this branch and
            ' user, newest first. availableQty is the on-hand stock in the line's warehouse, or 0
            ' when there is no stock row. If the Item join finds nothing, manageItemBy is NULL,
            ' which fails the 'None' match and so falls to the serial sum.
            sSQL = "select p.itemcd, " &
                   "       p.itemnm, " &
                   "       p.qty,  " &
                   "       p.greceiptlID as lineID,  " &
                   "       ifnull(b.onhand,0) as availableQty,  " &
                   "     ifnull(p.unitprice,0) as unitprice,  " &
                   "     ifnull(p.uomCode,'') as uomCode,  " & udtSQL &
                   "       ifnull(p.glAccount,'') as glAccount,  " &
                   "       ifnull(p.toWarehouse,'') as toWarehouse,  " &
                   "       i.manageItemBy, " &
                   "       (Case i.manageItemBy " &
                   "           When 'None' then 0 " &
                   "           Else Ifnull(( " &
                   "                       Select sum(qty)  " &
                   "                       From serialtrans  " &
                   "                       where lid = p.greceiptlID " &
                   "                             and isActive = '1' " &
                   "                             and fromModule = 'GR' " &
                   "                      ),0) " &
                   "       End) as noOfSerial, " &
                   "       ifnull(ocrCode,'') as ocrCode, " &
                   "       ifnull(ocrCode2, '') as ocrCode2, " &
                   "       ifnull(ocrCode3,'') as ocrCode3, " &
                   "       ifnull(ocrCode4,'') as ocrCode4, " &
                   "       ifnull(ocrCode5,'') as ocrCode5" &
                   " From greceiptl p" &
                   " Left Join Item I on p.itemcd = I.itmcode" &
                   " Left Outer Join itembranch b on i.itmcode=b.itemcode and b.brcode = p.brcode and b.warehouse = p.towarehouse" &
                   " where p.transno=''" &
                   "        and p.lnstatus=''" &
                   "        and p.brcode='" & MySqlHelper.EscapeString(Session("brcode") & "") & "'" &
                   "       and p.usercd='" & MySqlHelper.EscapeString(Session("usercd") & "") & "' " &
                   "Order by p.dtAdded desc "

        Else
            ' The same columns for a stored receipt, filtered by its number. The serial sum is
            ' also limited to that receipt, and the custom fields come after noOfSerial rather
            ' than before glAccount.
            sSQL = "select p.itemcd, " &
                      "       p.itemnm, " &
                      "       p.qty,  " &
                      "       p.greceiptlID as lineID,  " &
                      "       ifnull(b.onhand,0) as availableQty,  " &
                      "     ifnull(p.unitprice,0) as unitprice,  " &
                      "     ifnull(p.uomCode,'') as uomCode,  " &
                      "       ifnull(p.glAccount,'') as glAccount,  " &
                      "       ifnull(p.toWarehouse,'') as toWarehouse,  " &
                      "       i.manageItemBy, " &
                      "       (Case i.manageItemBy " &
                      "           When 'None' then 0 " &
                      "           Else Ifnull(( " &
                      "                       Select sum(qty)  " &
                      "                       From serialtrans  " &
                      "                       where lid = p.greceiptlID " &
                      "                             and isActive = '1' " &
                      "                             and fromModule = 'GR' " &
                      "                             and transNo = '" & MySqlHelper.EscapeString(Trim(Session("transNo"))) & "' " &
                      "                      ),0) " &
                      "       End) as noOfSerial, " & udtSQL &
                      "       ifnull(ocrCode,'') as ocrCode, " &
                      "       ifnull(ocrCode2, '') as ocrCode2, " &
                      "       ifnull(ocrCode3,'') as ocrCode3, " &
                      "       ifnull(ocrCode4,'') as ocrCode4, " &
                      "       ifnull(ocrCode5,'') as ocrCode5" &
                      " From greceiptl p" &
                      " Left Join Item I on p.itemcd = I.itmcode" &
                      " Left Outer Join itembranch b on i.itmcode=b.itemcode and b.brcode = p.brcode and b.warehouse = p.towarehouse" &
                      " where p.transno='" & MySqlHelper.EscapeString(Session("transNo") & "") & "' " &
                      "Order by p.dtAdded desc "
        End If
        ' The query runs against the database named in Session("dbName").
        dt = _basePage.GetSQLQuery(sSQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()

        ' display total for qty and compute total indicator for matching qty and no of serial
        Dim total_qty As Double = 0
        Dim i As Integer = 0
        ' i follows the grid row that matches each table row, on the basis that the bound grid
        ' shows one row per data row in the same order.
        For Each row In dt.Rows
            total_qty += row("qty")
            ' Each row overwrites the selection, so the last row wins. Because rows are sorted
            ' newest first, that is the oldest line's warehouse.
            cboToWarehouse.SelectedValue = row("toWarehouse")
            ' A NULL manageItemBy becomes "", which is not "NONE", so the serial check applies to
            ' it. For example, qty 5 with 3 serials turns the row light yellow, and 5 with 5 turns
            ' it white; rows managed by "None" keep their default colour.
            If UCase(IIf(IsDBNull(row("manageItemBy")) = True, "", row("manageItemBy"))) <> "NONE" Then
                If CDbl(row("qty")) <> CDbl(row("noOfSerial")) Then
                    gvList.Rows(i).BackColor = Drawing.Color.LightYellow
                Else
                    gvList.Rows(i).BackColor = Drawing.Color.White
                End If
            End If

            i += 1
        Next

        ' The total is shown with six decimals, so lines of 10 and 2.5 display as 12.500000.
        lblTotalQty.Text = FormatNumber(total_qty, 6)

        ' Once at least one line exists, the warehouse and type choices are locked.
        If dt.Rows.Count > 0 Then
            cboToWarehouse.Enabled = False
            cboType.Enabled = False
        End If
        ' Column 7 appears only while composing a new receipt and column 8 is hidden in both
        ' cases. The grid state set here is then set again by LoadData's later steps.
        If Session("transNo") = "" Then
            gvList.Columns(7).Visible = True
            gvList.Columns(8).Visible = False
            btnAddItem.Visible = True
            EnableDisableGvList(True)
        Else
            gvList.Columns(7).Visible = False
            gvList.Columns(8).Visible = False
            btnAddItem.Visible = False
            EnableDisableGvList(False)
        End If

    End Sub
#End Region
#Region "Fields and Seach Buttons"
#End Region

End Class
