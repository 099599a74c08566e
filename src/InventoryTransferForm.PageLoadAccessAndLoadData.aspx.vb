' Code-behind for the inventory transfer-out page, covering the access check, first-load setup and
' cancel cleanup. Init sets the master-page header and checks module access, then either redirects
' or adds an Add New button. Load runs only on the first request: it fills both warehouse lists,
' then opens either a blank new transfer or an existing one named by Session("transNo"). If access
' is view-only, it then disables editing. Quantities, prices and percents are formatted with
' patterns held in session.
Imports QCore
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions
Imports CrystalDecisions.Web
Partial Public Class InventoryTransferForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise converts to Double and applies the
    ''' session quantity pattern.
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
    End Function
    Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
    End Function
    Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
    End Function
    ''' <summary>
    ''' The Add New button is built in code during Init on every request, so it exists again on
    ''' postback and its Click handler can fire.
    ''' </summary>
    Private Sub InventoryTransferForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Transfer Out Details")
        CheckUserAccess(QAccess.UserAccess.QObjModules.InventoryTransfer)
    End Sub
    Public Sub CheckUserAccess(ByVal mModule As QAccess.UserAccess.QObjModules)
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        ' A NoAccess result ends the request with a redirect, so CreateButtons runs only for users
        ' who have some access.
        If mModuleAccess = QAccess.UserAccess.AccessType.NoAccess Then Response.Redirect("../AccessDeniedForm.aspx") Else CreateButtons()
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Warehouses and record data load only on the first request; postbacks keep the selections
        ' and fields restored from view state.
        If Not IsPostBack Then
            PopulateWarehouse()
            LoadData()
            If mModuleAccess = QAccess.UserAccess.AccessType.View Then DisableButtons()
        End If
        ' Runs on every request: once both warehouses are chosen and serial entry is enabled, the
        ' cursor returns to the serial number box for the next scan.
        If cboFromWarehouse.SelectedValue <> "" And cboToWarehouse.SelectedValue <> "" And txtItemSerialNo.Enabled = True Then txtItemSerialNo.Focus()
    End Sub
    ''' <summary>
    ''' Used for view-only access after LoadData, so it overrides the buttons LoadData has just set.
    ''' </summary>
    Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnCancel.Visible = False
        ' Printing is allowed only for a saved status; a "New" transfer cannot be printed.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If (Not IsNothing(btnAddNew)) Then btnAddNew.Visible = False
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
    End Sub
    Sub CreateButtons()
        Dim btn As New Button
        btn.ID = "btnAddNew"
        btn.Text = "Add New"
        AddHandler btn.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btn)
    End Sub
    Sub PopulateWarehouse()
        Dim qFunction As New BasePage
        Dim dt As New DataTable
        Dim sSQL As String = "", wfilter As New DataTable, filter As String = ""
        ' The warehouse list is narrowed only when both the system setting and the user setting
        ' are "Y". The user name has its quotes doubled before it goes into the subquery.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            filter = "   and warehousecode in (SELECT l.whsecode " & _
                       "                       FROM warehousecontroll l " & _
                       "                        Left Join warehousecontrolh h on l.code=h.code " & _
                       "                        Where h.isActive = 1 " & _
                       "                         and h.username = '" & Replace(Session("usernm"), "'", "''") & "') "
        End If
        sSQL = "select warehouseCode,warehouseName from Warehouse where isactive=1 " & filter & "Order by warehouseName ASC"
        dt = qFunction.GetSQLQuery(sSQL, Session("dbName"))
        cboFromWarehouse.Items.Clear()
        ' Each list starts with a blank entry, and index 0 is selected below, so no warehouse is
        ' chosen until the user picks one.
        cboFromWarehouse.Items.Add(New ListItem("", ""))
        cboToWarehouse.Items.Clear()
        cboToWarehouse.Items.Add(New ListItem("", ""))
        ' Both lists get the same active warehouses, ordered by name.
        For Each iDtRow In dt.Rows
            cboFromWarehouse.Items.Add(New ListItem(iDtRow("warehouseName"), iDtRow("warehouseCode")))
            cboToWarehouse.Items.Add(New ListItem(iDtRow("warehouseName"), iDtRow("warehouseCode")))
        Next
        cboFromWarehouse.SelectedIndex = 0
        cboToWarehouse.SelectedIndex = 0
    End Sub
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Staged lines are removed before the session is reset, because the delete reads transNo,
        ' brcode and usercd from the session.
        RemoveUnsavedLine()
        InitializeSession()
        Response.Redirect("InventoryTransferListForm.aspx")
    End Sub
    Sub RemoveUnsavedLine()
        Dim iSQL As String = "", qFunction As New BasePage
        ' For a draft, this deletes this user's lines stored under the draft's transNo. For any
        ' other status, it deletes this user's lines with an empty transNo, meaning lines not yet
        ' tied to a transaction.
        If lblStatus.Text = "Draft" Then
            iSQL = "Delete from InventoryTransferl Where transNo='" & Replace(Session("transNo"), "'", "''") & "' " & _
                   "       and brCode = '" & Replace(Session("brcode"), "'", "''") & "' " & _
                   "       and usercd = '" & Replace(Session("usercd"), "'", "''") & "' "
            qFunction.RunSQL(iSQL, Session("dbName"))
        Else
            iSQL = "Delete from InventoryTransferl Where transNo='' " & _
                   "       and brCode = '" & Replace(Session("brcode"), "'", "''") & "' " & _
                   "       and usercd = '" & Replace(Session("usercd"), "'", "''") & "' "
            qFunction.RunSQL(iSQL, Session("dbName"))
        End If
        ' Serial records follow the same draft/non-draft split, limited to rows from module 'IT'
        ' added by the current user.
        If lblStatus.Text = "Draft" Then
            iSQL = "Delete From serialtrans Where fromModule='IT'" & _
                   "      and transno='" & Replace(Session("transNo"), "'", "''") & "' " & _
                   "      and addedByUser = '" & Replace(Session("usercd"), "'", "''") & "' "
            qFunction.RunSQL(iSQL, Session("dbName"))
        Else
            iSQL = "Delete From serialtrans Where fromModule='IT'" & _
                   "      and transno=''" & _
                   "      and addedByUser = '" & Replace(Session("usercd"), "'", "''") & "' "
            qFunction.RunSQL(iSQL, Session("dbName"))
        End If
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' With no user code in session, the page redirects to login before the master-page labels
        ' are read.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")
        Dim lblTitle As New Label
        lblTitle = Page.Master.FindControl("lblName")
        lblTitle.Text = Session("usernm")
        lblTitle = Page.Master.FindControl("lblBranch")
        lblTitle.Text = Session("brnme")
        lblTitle = Page.Master.FindControl("lblDepartment")
        lblTitle.Text = Session("departmentName")
        lblTitle = Page.Master.FindControl("lblModule")
        lblTitle.Text = mTitle
    End Sub
    Sub LoadData()
        ' An empty Session("transNo") means a new transfer; any other value opens that transfer
        ' read-only with status "Posted".
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            ' A new transfer gets a generated number and today's date as both transaction and
            ' document date, in MM/dd/yyyy.
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = True
            ' This test runs after GetSession, so the print button follows whatever status label
            ' is showing at that point.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If (Not IsNothing(btnAddNew)) Then btnAddNew.Visible = False
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
        Else
            EnableFields(False)
            ' The number is read from session before InitializeSession runs, so the display keeps
            ' the value the page was opened with.
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            lblStatus.Text = "Posted"
            InitializeSession()
            ViewData()
            GetPrintLayout()
            btnPost.Visible = False
            btnCancel.Visible = False
            ' Checked after ViewData, so a status shown by ViewData replaces the default "Posted"
            ' here.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If (Not IsNothing(btnAddNew)) Then btnAddNew.Visible = True
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If
        ' Items are loaded last in both branches, after the transaction number and warehouses are
        ' in place.
        PopulateItems()
    End Sub
End Class
