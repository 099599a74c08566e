' Code-behind for the A/R reserve invoice page. Init fills the master-page labels, checks module
' access and adds a dynamic Add New button. The first Load fills the payment term, currency and
' warehouse lists, then LoadData picks a new-entry or existing-record layout from
' Session("transNo"). Session values for user, branch, database and transaction number drive every
' query and every button state. RemoveUnSavedLine clears draft or unnumbered rows from the header,
' detail, serial and down-payment tables, with session values escaped through SqlValue.
Imports QCore.QERPDBHelper
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Script.Serialization
Imports VB = Microsoft.VisualBasic
Imports QCore
Imports MySql.Data.MySqlClient

Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Non-numeric input returns an empty string. Otherwise the session format string is applied
    ''' with the value as argument 0, so a format of "{0:N2}" turns "3" into "3.00".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        ' Assigning to the function name sets the return value; VB names are case-insensitive, so
        ' DisPlayQty is the same as DisplayQty.
        DisPlayQty = sValue
    End Function
    ''' <summary>
    ''' Formats a price with the composite format string held in Session("Q_FormatPrice").
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        DisplayPrice = sValue
    End Function

    ''' <summary>
    ''' Formats a percentage with the composite format string held in Session("Q_FormatPercent").
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String
        Dim sValue As String = ""
        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        DisplayPercent = sValue
    End Function
    ''' <summary>
    ''' Init runs before Load, so mModuleAccess is set before Page_Load reads it. The dynamic button
    ''' is also recreated on every request, which lets its Click event fire on postback.
    ''' </summary>
    Private Sub ARReserveInvoiceForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("A/R Reserve Invoice")
        CheckUserAccess(QCore.QAccess.UserAccess.QObjModules.ARReserveInvoice)

    End Sub
    ''' <summary>
    ''' A Deny result redirects to the access-denied page; any other result keeps the page and adds
    ''' the Add New button.
    ''' </summary>
    Public Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.Deny Then
            Response.Redirect("../AccessDeniedForm.aspx")
            Exit Sub
        End If
        CreateButtons()

    End Sub
    ''' <summary>
    ''' The lists and record state are built only on the first request; postbacks rely on view state
    ''' to keep them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            LoadData()
            ' View-only users get everything locked after LoadData, so DisableButtons overrides
            ' the button states LoadData just set.
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.View Then
                DisableButtons()
            End If
            ' Focus moves to the serial number box only when a customer is already filled in and
            ' that box is editable.
            If (Trim(txtCustomerCode.Text) <> "" And txtItemSerialNo.Enabled = True) Then txtItemSerialNo.Focus()
        End If
        ' Runs on every request: remarks containing "BASED" in any letter case keep the customer
        ' search link disabled.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchCustomer.Disabled = True
        End If

    End Sub
    ''' <summary>
    ''' Locks the page for read-only use; printing stays enabled only for the Draft, Closed and Open
    ''' statuses.
    ''' </summary>
    Public Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False
        ' With status "Paid" or "New" none of these match, so Print is disabled.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        Dim btn As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnCopyFrom.Enabled = False
        lnkSearchCustomer.Style("display") = "none"
    End Sub

    Sub PopulateWarehouse()
        Dim dt As New DataTable
        Dim db As New BasePage
        Dim sqlstmt As String
        Dim dr
        sqlstmt = ""
        ' Only active warehouses are listed, sorted by name, with the name shown and the code as
        ' the value; the placeholder uses value "0".
        sqlstmt = "select warehouseCode,warehouseName from Warehouse where isactive=1 Order by warehouseName "
        dt = db.GetSQLQuery(sqlstmt, Session("dbName"))
        Me.cboWarehouse.Items.Clear()
        Me.cboWarehouse.Items.Add(New ListItem("Select warehouse", "0"))
        For Each dr In dt.Rows
            Me.cboWarehouse.Items.Add(New ListItem(dr("warehouseName"), dr("warehouseCode")))
        Next
    End Sub
    Sub PopulateCurrency()
        Dim dt As New DataTable
        Dim db As New BasePage
        Dim sqlstmt As String
        Dim dr
        Dim defaultCurrency As String = ""
        sqlstmt = ""
        ' ifnull supplies 'PHP' when the column is null; only the first row is read, and with no
        ' rows the default stays empty.
        sqlstmt = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dt = db.GetSQLQuery(sqlstmt, Session("dbName"))
        Dim drCurr As Object
        For Each drCurr In dt.Rows
            defaultCurrency = drCurr("currencyCode")
            Exit For
        Next
        sqlstmt = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        dt = db.GetSQLQuery(sqlstmt, Session("dbName"))
        Me.cboCurrency.Items.Clear()
        Me.cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each dr In dt.Rows
            Me.cboCurrency.Items.Add(New ListItem(dr("currencyCode"), dr("currencyCode")))

        Next
        ' The default must be an active currency code, or empty to pick the placeholder, because
        ' the list only accepts a value among its items.
        cboCurrency.SelectedValue = defaultCurrency
    End Sub
    Sub GetMainWarehouse()
        Dim dt As New DataTable
        Dim db As New BasePage
        Dim sqlstmt As String
        sqlstmt = ""
        ' Cleared first, so when no warehouse has isMain '1' the session key ends up empty rather
        ' than keeping an old code.
        Session("mainWarehouseCode") = ""
        sqlstmt = "Select warehouseCode From Warehouse where isMain= '1' "
        dt = db.GetSQLQuery(sqlstmt, Session("dbName"))
        For Each dr In dt.Rows
            Session("mainWarehouseCode") = dr("warehouseCode")
            Exit For
        Next
    End Sub
    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As EventArgs)

    End Sub
    Sub PopulatePayentTerms()
        Dim dt As New DataTable
        Dim db As New BasePage
        Dim sqlstmt As String
        Dim dr
        sqlstmt = ""
        ' There is no placeholder, so the first active term by code becomes the default selection.
        sqlstmt = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        dt = db.GetSQLQuery(sqlstmt, Session("dbName"))
        Me.cboPaymentTerms.Items.Clear()
        For Each dr In dt.Rows
            Me.cboPaymentTerms.Items.Add(New ListItem(dr("paymentTypeCode"), dr("paymentTypeCode")))
        Next
    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Runs before InitializeSession because the deletes are keyed on Session("transNo") and
        ' the current status label.
        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("ARReserveInvoiceListForm.aspx")
    End Sub
    Public Sub RemoveUnSavedLine()
        Dim sqlstmt As String
        Dim db As New BasePage
        sqlstmt = ""
        'remove from header
        If lblStatus.Text = "Draft" Then
            ' For a draft, the header is matched on draftNo while the detail, serial ('ARRI'
            ' module) and down-payment rows are matched on the transaction number. Every delete is
            ' limited to the current user, and header and detail also to the branch.
            sqlstmt = "Delete from invoiceh Where draftNo='" & SqlValue(Session("transNo")) & "' " & _
                    "       and brCode = '" & SqlValue(Session("brcode")) & "'" & _
                    "       and addedByUser = '" & SqlValue(Session("usercd")) & "'"
            db.RunSQL(sqlstmt, Session("dbName"))
            'remove from detail
            sqlstmt = "Delete from invoicel Where transNo='" & SqlValue(Session("transNo")) & "' " & _
                    "       and brCode = '" & SqlValue(Session("brcode")) & "'" & _
                    "       and usercd = '" & SqlValue(Session("usercd")) & "'"
            db.RunSQL(sqlstmt, Session("dbName"))
            'remove serial if any
            sqlstmt = "Delete From serialtrans Where fromModule='ARRI'" & _
                        "      and transno='" & SqlValue(Session("transNo")) & "'" & _
                        "      and addedByUser = '" & SqlValue(Session("usercd")) & "' "
            db.RunSQL(sqlstmt, Session("dbName"))
            'remove SOdp
            sqlstmt = "Delete from invoiceDP Where invtransNo='" & SqlValue(Session("transNo")) & "' " & _
                      "       and addedByUser = '" & SqlValue(Session("usercd")) & "'"
            db.RunSQL(sqlstmt, Session("dbName"))
        Else
            'remove from detail
            sqlstmt = "Delete from invoicel Where transNo='' " & _
                    "       and brCode = '" & SqlValue(Session("brcode")) & "'" & _
                    "       and usercd = '" & SqlValue(Session("usercd")) & "'"
            ' Outside Draft, only rows with an empty transaction number are removed: detail,
            ' serial and down-payment lines, with no header delete. These rows are lines the
            ' current user entered before a number was assigned.
            db.RunSQL(sqlstmt, Session("dbName"))
            'remove serial if any
            sqlstmt = "Delete From serialtrans Where fromModule='ARRI'" & _
                        "      and transno=''" & _
                        "      and addedByUser = '" & SqlValue(Session("usercd")) & "' "
            db.RunSQL(sqlstmt, Session("dbName"))
            'remove so dp
            sqlstmt = "Delete from invoiceDP Where invtransNo='' " & _
                      "       and addedByUser = '" & SqlValue(Session("usercd")) & "'"
            db.RunSQL(sqlstmt, Session("dbName"))
        End If
    End Sub
    Private Function SqlValue(ByVal value As Object) As String
        ' The & "" turns a null conversion into an empty string. The escaping suits only values
        ' placed inside single-quoted MySQL literals, as every query here does.
        Return MySqlHelper.EscapeString(CStr(value) & "")
    End Function
    Sub CreateButtons()
        Dim newBtn As Button = New Button
        ' DisableButtons and LoadData find this button by the ID "btnAddNew" in ActionPanel to
        ' show or hide it.
        newBtn.ID = "btnAddNew"
        newBtn.Text = "Add New"
        AddHandler newBtn.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(newBtn)
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Without a logged-in user code the request goes to the login page before any master label
        ' is touched.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lbl As Label = New Label
        ' DirectCast fails if the master page has no control with this name, so each label ID must
        ' exist there.
        lbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")
        lbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub

    Public Sub LoadData()
        ' An empty transaction number means a new entry with editable fields. Any other value
        ' loads that record read-only, and the steps below may then reopen it.
        If Session("transNo") = "" Then
            'New data
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = VB.Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = VB.Format(Now, "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            ' Status "New" makes the print check below disable Print; RemoveUnSavedLine also takes
            ' its non-Draft branch.
            lblStatus.Text = "New"
            GetSession()
            ' If the customer is still blank after GetSession, lines left without a number by this
            ' user in the branch are deleted, so a fresh entry starts empty.
            If Trim(txtCustomerCode.Text) = "" Then
                RemoveUnSavedLine()
            End If
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = False
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            Dim btn As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False
            End If
            Me.txtCustomerCode.Focus()
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            btnCopyFrom.Enabled = False
            lnkSearchCustomer.Style("display") = "inline"
        Else
            ' Existing record: the number and date stay locked, and buttons are set from the
            ' loaded status and approval labels.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False

            InitializeSession()
            ViewData()
            GetPrintLayout()
            btnPost.Visible = False
            btnCancel.Visible = False
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            Dim btn As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = True
            End If
            btnEdit.Visible = True
            If lblStatus.Text = "Open" Then
                btnClose.Visible = True
            End If
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            lnkSearchCustomer.Style("display") = "none"
            btnCopyFrom.Enabled = False
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            ' A pending or other approval status other than "For Edit" hides Edit and Close.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
                btnClose.Visible = False
                btnClose.Enabled = False
            End If
            ' Open or Paid shows Close again, even after the approval check hid it; Print is then
            ' enabled for Open and disabled for Paid.
            If lblStatus.Text = "Open" Or lblStatus.Text = "Paid" Then
                btnClose.Visible = True
                btnClose.Enabled = True
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnEdit.Enabled = False
            Else
                ' Post is offered only on a draft whose approval is blank, "Approved" or "For
                ' Edit", and only to the user who added it.
                If lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") _
                    And lblAddedByUser.Text = Session("usercd") Then
                    btnPost.Visible = True
                End If
            End If
        End If

        ' The items, schedule and down-payment grids are loaded for both new and existing records.
        PopulateItems(Nothing)
        PopulateSchedule()
        PopulateDP()
        If Session("transNo") = "" Then
            ' A new entry whose session EnableEdit is "True" keeps the line list and Apply Changes
            ' locked; otherwise both are open.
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
        ' Edit mode on an existing record reopens the fields and line list, and shows Post, Save
        ' as Draft and Cancel. It overrides the read-only setup above, and it also runs when
        ' Page_Load's view-only lock follows.
        If Trim(Session("EditMode")) = "True" And Session("transNo") <> "" Then
            EnableFields(True)
            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            btnCopyFrom.Enabled = False
            Dim btn As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False
            End If
            btnEdit.Visible = False
            lnkSearchCustomer.Style("display") = "none"
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            EnableDisableGvList(True)
        End If

    End Sub
End Class
