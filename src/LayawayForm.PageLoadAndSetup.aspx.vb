' Sets up the lay-away transaction page: it checks login and module access, fills the lookup lists
' and loads either a new or an existing transaction into the form. Init runs first; it fills the
' master-page labels, stores the access level in mModuleAccess and adds the dynamic Add New
' button. Page_Load reads that field on the first request only. LoadData then picks the new or
' existing layout from Session("transNo"). Cancel deletes the rows this user left unsaved under
' the current transaction number and returns to the list page.
Imports System.Data
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic
Imports QCore
Imports QCore.QAccess
Imports BeldeTix.QueryStringSecureHelper


Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string for non-numeric input. Otherwise the value goes into the session
    ''' format string kept under Q_FormatQty, whose {0} placeholder receives the number.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mValue
    End Function
    ''' <summary>
    ''' Formats with the session string under Q_FormatPrice, in the same way as DisplayQty.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
        Return mValue
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
        Return mValue
    End Function
    ''' <summary>
    ''' Init runs before Load, so the login check, access level and Add New button are all in place
    ''' before Page_Load reads them. Creating the button on every request, postbacks included, lets
    ''' its click event fire.
    ''' </summary>
    Private Sub LayawayForm_Init(sender As Object, e As EventArgs) Handles Me.Init


        InitiatePageDisplay("Lay-Away")
        ' Fills mModuleAccess, which Page_Load later reads to decide on read-only mode.
        CheckUserAccess(QAccess.UserAccess.QObjModules.SALES_LAYAWAY)


    End Sub

    ''' <summary>
    ''' A NO_ACCESS result redirects away. Any other level creates the Add New button, so the button
    ''' exists only for users with some access.
    ''' </summary>
    Public Sub CheckUserAccess(ByVal mModule As UserAccess.QObjModules)
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.NO_ACCESS Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If

    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The lookup lists are filled before LoadData so the form has them when the transaction is
        ' shown.
        If Not IsPostBack Then
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            GetMainWarehouse()
            LoadData()
            ' Runs after LoadData, so a user default warehouse replaces whatever warehouse
            ' LoadData selected.
            If Trim(Session("U_defaultWarehouse")) <> "" Then cboWarehouse.SelectedValue = Session("U_defaultWarehouse")
            ' Comes after LoadData because LoadData makes Post, Save and Cancel visible; read-only
            ' users must have them hidden again here.
            If mModuleAccess = UserAccess.AccessType.READ_ONLY Then
                DisableButtons()
            End If
            ' When a customer is already filled in, the cursor moves to the serial number field.
            If Trim(txtCustomerCode.Text) <> "" And txtItemSerialNo.Enabled Then txtItemSerialNo.Focus()

        End If

        ' Runs on every request, postbacks included. The match is case-insensitive, so remarks
        ' with "based" anywhere in them also hide the customer search link.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchCustomer.Style.Item("display") = "none"
        End If


    End Sub
    ''' <summary>
    ''' Locks the grid and fields and hides every action, leaving the form view-only.
    ''' </summary>
    Public Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False
        btnPrints.Disabled = True
        btnClose.Visible = False
        Dim btnAddNew As Button
        ' The button comes from CreateButtons. TryCast yields Nothing when no control with that ID
        ' is found, so the check avoids a null reference.
        btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If

        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnCopyFrom.Enabled = False
        lnkSearchCustomer.Style.Item("display") = "none"

    End Sub

    ''' <summary>
    ''' The warehouse code serves as both text and value, and no blank item is added, so the first
    ''' active warehouse by name is selected by default.
    ''' </summary>
    Public Sub PopulateWarehouse()

        Dim objDataTable1 As New DataTable
        Dim objbasepage As New BasePage
        Dim strSQLQuery As String = ""
        strSQLQuery = "select warehouseCode,warehouseName from Warehouse where isactive=1 Order by warehouseName "
        objDataTable1 = objbasepage.GetSQLQuery(strSQLQuery, Session("dbName"))

        cboWarehouse.Items.Clear()
        For Each row As Object In objDataTable1.Rows
            cboWarehouse.Items.Add(New ListItem(row("warehouseCode"), row("warehouseCode")))
        Next

    End Sub
    ''' <summary>
    ''' Reads the default currency first, then lists the active currencies behind a blank "Select
    ''' Currency" item.
    ''' </summary>
    Public Sub PopulateCurrency()
        Dim objDataTable1 As New DataTable
        Dim objbasepage As New BasePage
        Dim strSQLQuery As String = ""
        Dim mCurrencyCode As String = ""
        ' Only the first returned row is used, because the loop exits after one pass.
        strSQLQuery = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        objDataTable1 = objbasepage.GetSQLQuery(strSQLQuery, Session("dbName"))
        For Each row As Object In objDataTable1.Rows
            mCurrencyCode = row("currencyCode")
            Exit For
        Next

        strSQLQuery = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        objDataTable1 = objbasepage.GetSQLQuery(strSQLQuery, Session("dbName"))
        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each row As Object In objDataTable1.Rows
            cboCurrency.Items.Add(New ListItem(row("currencyCode"), row("currencyCode")))
        Next
        ' A code missing from the active currencies leaves the "Select Currency" item selected, as
        ' does no generalsettings row. A null column gives 'PHP'.
        If Not IsNothing(cboCurrency.Items.FindByValue(mCurrencyCode)) Then
            cboCurrency.SelectedValue = mCurrencyCode
        End If
    End Sub

    ''' <summary>
    ''' Stores the main warehouse code in session for other parts of the page to use.
    ''' </summary>
    Public Sub GetMainWarehouse()

        Dim objDataTable1 As New DataTable
        Dim objbasepage As New BasePage
        Dim strSQLQuery As String = ""

        ' Reset first, so when no warehouse is flagged as main the session value is an empty
        ' string, not a stale code.
        Session("mainWarehouseCode") = ""

        strSQLQuery = "Select warehouseCode From Warehouse where isMain= '1' "
        objDataTable1 = objbasepage.GetSQLQuery(strSQLQuery, Session("dbName"))

        ' If several warehouses are flagged as main, the first returned row wins.
        For Each row As Object In objDataTable1.Rows
            Session("mainWarehouseCode") = row("warehouseCode")
            Exit For

        Next

    End Sub

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)


    End Sub
    ''' <summary>
    ''' Cleared before filling, so a repeat call does not duplicate the entries; no blank item is
    ''' added.
    ''' </summary>
    Public Sub PopulatePayentTerms()

        Dim objDataTable1 As New DataTable
        Dim objbasepage As New BasePage
        Dim strSQLQuery As String = ""


        strSQLQuery = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        objDataTable1 = objbasepage.GetSQLQuery(strSQLQuery, Session("dbName"))

        cboPaymentTerms.Items.Clear()
        For Each row As Object In objDataTable1.Rows
            cboPaymentTerms.Items.Add(New ListItem(row("paymentTypeCode"), row("paymentTypeCode")))
        Next

    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        ' Must run before InitializeSession, because the deletes are keyed on the transaction
        ' number, branch and user held in session.
        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("LayawayListForm.aspx")
    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Function EscapeSql(ByVal value As Object) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

    ''' <summary>
    ''' Deletes this user's rows under the current transaction number from the header, line, serial
    ''' and down-payment tables. Every session value goes through EscapeSql before it is built into
    ''' the SQL.
    ''' </summary>
    Public Sub RemoveUnSavedLine()
        Dim strSQLQuery As String = ""
        Dim bspage As New BasePage
        ' Header and line deletes also match the branch. The line table matches the user in column
        ' usercd, while the other tables use addedByUser.
        strSQLQuery = "Delete from invoiceh Where transNo='" & EscapeSql(Session("transNo")) & "' " & _
                      "       and brCode = '" & EscapeSql(Session("brcode")) & "'" & _
                      "       and addedByUser = '" & EscapeSql(Session("usercd")) & "'"
        bspage.RunSQL(strSQLQuery, Session("dbName"))

        strSQLQuery = "Delete from invoicel Where transNo='" & EscapeSql(Session("transNo")) & "' " & _
                      "       and brCode = '" & EscapeSql(Session("brcode")) & "'" & _
                      "       and usercd = '" & EscapeSql(Session("usercd")) & "'"
        bspage.RunSQL(strSQLQuery, Session("dbName"))

        ' Only serial rows tagged with module 'ARRI' are removed; serial rows from other modules
        ' under the same number stay.
        strSQLQuery = "Delete From serialtrans Where fromModule='ARRI' " & _
                    "     and transno='" & EscapeSql(Session("transNo")) & "'" & _
                     "      and addedByUser = '" & EscapeSql(Session("usercd")) & "' "
        bspage.RunSQL(strSQLQuery, Session("dbName"))

        ' Down payments link by invtransNo and are not filtered by branch.
        strSQLQuery = "Delete from invoiceDP Where invtransNo='" & EscapeSql(Session("transNo")) & "' " & _
                     "       and addedByUser = '" & EscapeSql(Session("usercd")) & "'"
        bspage.RunSQL(strSQLQuery, Session("dbName"))

    End Sub


    Public Sub CreateButtons()
        Dim btnAddNew As New Button
        ' This ID is what DisableButtons and LoadData look up with FindControl.
        btnAddNew.ID = "btnAddNew"
        btnAddNew.Text = "Add New"
        'Subscribe to button's click event
        AddHandler btnAddNew.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btnAddNew)

    End Sub

    ''' <summary>
    ''' Redirects to login when no user code is in session; Response.Redirect ends the response, so
    ''' the label code below is not reached for such users.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label
        ' The header labels live on the master page, so they are found there by ID.
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")
        lblName = Page.Master.FindControl("lblBranch")
        lblName.Text = Session("brnme")
        lblName = Page.Master.FindControl("lblDepartment")
        lblName.Text = Session("departmentName")
        lblName = Page.Master.FindControl("lblModule")
        lblName.Text = mTitle

    End Sub

    ''' <summary>
    ''' An empty Session("transNo") means a new transaction; any other value loads that saved
    ''' transaction read-only, unless EditMode later reopens it.
    ''' </summary>
    Public Sub LoadData()

        If Session("transNo") = "" Then

            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            ' A new transaction gets its number and today's dates, in MM/dd/yyyy format, before
            ' any data is saved.
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            GetSession()
            ' When no customer has been chosen yet, leftover unsaved rows under the new number are
            ' cleared.
            If Trim(txtCustomerCode.Text) = "" Then RemoveUnSavedLine()
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True
            btnPrints.Disabled = True
            btnClose.Visible = False
            Dim btnAddNew As Button
            btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then
                btnAddNew.Visible = False
            End If
            txtCustomerCode.Focus()
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            btnCopyFrom.Enabled = False
            lnkSearchCustomer.Style.Item("display") = "inline"

        Else

            ' For a saved transaction the fields are locked first, and the status labels filled by
            ' ViewData decide which buttons come back below.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            InitializeSession()
            ViewData()
            GetPrintLayout()
            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrints.Disabled = True
            btnClose.Visible = False
            Dim btnAddNew As Button
            btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then
                btnAddNew.Visible = True
            End If
            btnEdit.Visible = True
            If lblStatus.Text = "Close" Then
                btnClose.Visible = False
            End If
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            lnkSearchCustomer.Style.Item("display") = "none"
            btnCopyFrom.Enabled = False
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            ' Any approval status other than empty or "For Edit", for example "Pending", hides
            ' Edit and Close.
            If (lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit") Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
                btnClose.Visible = False
                btnClose.Enabled = False
            End If
            ' Open or Paid transactions can be printed but not edited. Example: status "Open" with
            ' approval "Pending" hides Edit at the check above, and this branch then enables
            ' Prints.
            If (lblStatus.Text = "Open" Or lblStatus.Text = "Paid") Then
                btnClose.Visible = False
                btnClose.Enabled = False
                btnPrints.Disabled = False
                btnEdit.Enabled = False
            ElseIf lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And lblAddedByUser.Text = Session("usercd") Then
                btnPost.Visible = True
            End If
        End If
        ' The grids load after the header branches, for new and saved transactions alike.
        PopulateItems(Nothing)
        PopulateSchedule()
        PopulateDP()
        ' In a new transaction the item grid stays editable unless Session("EnableEdit") is
        ' "True"; saved transactions always start with the grid locked.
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
        ' Edit mode on a saved transaction overrides the locked layout above: fields, grid and
        ' Post, Save and Cancel are enabled again, while Edit and Add New are hidden.
        If Trim(Session("EditMode")) = "True" And Session("transNo") <> "" Then
            EnableFields(True)
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True
            btnPrints.Disabled = True
            btnClose.Visible = False
            btnCopyFrom.Enabled = False
            Dim btnAddNew As Button
            btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then
                btnAddNew.Visible = False
            End If
            btnEdit.Visible = False
            lnkSearchCustomer.Style.Item("display") = "none"
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            EnableDisableGvList(True)
        End If

    End Sub

End Class
