' Backs the sales quotation page: it checks the user's module access, sets up the header labels
' and fills the payment terms, currency, warehouse and sales person lists. It then shows either a
' blank new quotation or an existing one named by the "id" query value. Init runs first and stores
' the access level in mModuleAccess and adds the "Add New" button. Page_Load reads mModuleAccess
' to lock the form for read-only users. Button visibility follows the quotation status and
' approval status, and work lines not yet saved are deleted before a new entry starts or when it
' is cancelled.
Imports QCore.ERP
Imports System.Web.UI.WebControls
Imports QCore.QAccess.UserAccess
Partial Public Class SalesQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise it converts the text to Double and
    ''' formats it with the quantity pattern held in Session("Q_FormatQty").
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
    End Function
    ''' <summary>
    ''' Formats the price with the pattern held in Session("Q_FormatPrice").
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
    End Function
    ''' <summary>
    ''' Formats the value with the pattern held in Session("Q_FormatPercent").
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
    End Function
    ''' <summary>
    ''' Runs in Init, before Load, so mModuleAccess is set before Page_Load reads it. The dynamic
    ''' button is created on every request, which ASP.NET needs so that its Click event can be
    ''' raised on postback.
    ''' </summary>
    Private Sub SalesQuotationForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Sales Quotation Details")
        CheckUserAccess(QObjModules.SalesQuotation)
    End Sub
    Sub CheckUserAccess(ByVal mModule As QObjModules)
        ' A user with NotAllowed access is redirected, so the "Add New" button is only created for
        ' users who have some access.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        If mModuleAccess = AccessType.NotAllowed Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            PopulateSalesPerson()
            LoadData()
            If mModuleAccess = AccessType.ReadOnly Then
                DisableButtons()
            End If
        End If
        ' Both conditions are always evaluated, because VB's And does not short-circuit.
        If Trim(txtCustomerCode.Text) <> "" And (txtItemSerialNo.Enabled = True) Then txtItemSerialNo.Focus()
        ' Set on every request, including postbacks, so the session always marks the current
        ' transaction type as a sales quotation.
        Session("transType") = "SQ"
        ' The test ignores case, so remarks such as "Based on order" hide the customer search
        ' link.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchCustomer.Style("display") = "none"
        End If
        ' Reassigned on every request, so the field always mirrors the "id" query value, even
        ' after postbacks.
        txtTransNo.Text = Request.QueryString("id")
    End Sub
    ''' <summary>
    ''' Read-only mode: it locks the grid and fields and hides the posting, draft, cancel, close and
    ''' "Add New" actions. Printing stays available for Draft, Closed and Open quotations.
    ''' </summary>
    Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnCopyFrom.Enabled = False
        ' Edit is enabled again only for Open quotations.
        If lblStatus.Text = "Open" Then btnEdit.Enabled = True
        lnkSearchCustomer.Style("display") = "none"
    End Sub
    Sub PopulateCurrency()
        Dim myTable As New DataTable
        Dim [myBase] As New BasePage
        Dim SQL As String = ""
        Dim isTaxIncl = ""
        ' Reads the default currency, using 'PHP' when the setting is null. Only the first row is
        ' used; with no rows, isTaxIncl stays "" and the placeholder item is selected.
        SQL = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        myTable = [myBase].GetSQLQuery(SQL, Session("dbName"))
        For Each row In myTable.Rows
            isTaxIncl = row("currencyCode")
            Exit For
        Next
        SQL = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        myTable = [myBase].GetSQLQuery(SQL, Session("dbName"))
        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each row In myTable.Rows
            cboCurrency.Items.Add(New ListItem(row("currencyCode"), row("currencyCode")))
        Next
        ' In ASP.NET list controls, setting SelectedValue to a code that is not among the items
        ' raises an exception. The default currency therefore has to be one of the active
        ' currencies listed above.
        cboCurrency.SelectedValue = isTaxIncl
    End Sub
    Sub PopulateWarehouse()
        Dim myTable As New DataTable
        Dim [myBase] As New BasePage
        Dim SQL As String = ""

        Dim tmpTable As New DataTable
        Dim sqlFilterWHse = ""
        ' Warehouses are restricted only when both the company flag Q_FilterWHSE and the user flag
        ' U_FilterWHSE are "Y". The list is then limited to warehouses in active control groups
        ' for this user name.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            sqlFilterWHse = "   and warehousecode in (SELECT l.whsecode " &
                       "                       FROM warehousecontroll l " &
                       "                        Left Join warehousecontrolh h on l.code=h.code " &
                       "                        Where h.isActive = 1 " &
                       "                         and h.username = '" & Replace(Session("usernm"), "'", "''") & "') "
        End If
        SQL = "select warehouseCode,warehouseName from Warehouse where isactive=1 " & sqlFilterWHse & "Order by warehouseName "
        myTable = [myBase].GetSQLQuery(SQL, Session("dbName"))
        cboWarehouse.Items.Clear()
        ' This placeholder has the value "0", while the currency and payment term placeholders use
        ' "".
        cboWarehouse.Items.Add(New ListItem("Select warehouse", "0"))
        For Each row In myTable.Rows
            cboWarehouse.Items.Add(New ListItem(row("warehouseName"), row("warehouseCode")))
        Next
    End Sub
    Sub PopulateSalesPerson()
        Dim myTable As New DataTable
        Dim [myBase] As New BasePage
        Dim SQL As String = ""
        SQL = "select sempcd,  sempnm from salesemp where inactive=0 Order by sempnm "
        myTable = [myBase].GetSQLQuery(SQL, Session("dbName"))
        cbosalesPerson.Items.Clear()
        ' Unlike the other lists, there is no placeholder here, so the first sales person by name
        ' is selected by default.
        For Each row In myTable.Rows
            cbosalesPerson.Items.Add(New ListItem(row("sempnm"), row("sempcd")))
        Next
    End Sub
    Sub PopulatePayentTerms()
        Dim myTable As New DataTable
        Dim [myBase] As New BasePage
        Dim SQL As String = ""
        SQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        myTable = [myBase].GetSQLQuery(SQL, Session("dbName"))
        cboPaymentTerms.Items.Clear()
        ' The blank first entry lets the payment term stay unselected.
        cboPaymentTerms.Items.Add(New ListItem("", ""))
        For Each row In myTable.Rows
            cboPaymentTerms.Items.Add(New ListItem(row("paymentTypeCode"), row("paymentTypeCode")))
        Next
    End Sub
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("SalesQuotationListForm.aspx")
    End Sub
    ''' <summary>
    ''' For a Draft, it deletes the draft header matched on draftNo and its lines matched on
    ''' transNo, both taken from Session("transNo") and limited to this branch and user. In any
    ''' other status, it deletes only this user's lines whose transNo is still empty, which are
    ''' lines not yet attached to a saved quotation.
    ''' </summary>
    Sub RemoveUnSavedLine()
        Dim SQL As String = ""
        Dim [myBase] As New BasePage
        If lblStatus.Text = "Draft" Then
            SQL = "Delete from salesquotationh Where draftNo='" & Replace(Session("transNo"), "'", "''") & "' " &
                    "       and brCode = '" & Replace(Session("brcode"), "'", "''") & "'" &
                    "       and addedByUser = '" & Replace(Session("usercd"), "'", "''") & "'"
            [myBase].RunSQL(SQL, Session("dbName"))

            SQL = "Delete from salesquotationl Where transNo='" & Replace(Session("transNo"), "'", "''") & "' " &
                    "       and brCode = '" & Replace(Session("brcode"), "'", "''") & "'" &
                    "       and usercd = '" & Replace(Session("usercd"), "'", "''") & "'"
            [myBase].RunSQL(SQL, Session("dbName"))
        Else
            SQL = "Delete from salesquotationl Where transNo='' " &
                    "       and brCode = '" & Replace(Session("brcode"), "'", "''") & "'" &
                    "       and usercd = '" & Replace(Session("usercd"), "'", "''") & "'"
            [myBase].RunSQL(SQL, Session("dbName"))
        End If
    End Sub
    Sub CreateButtons()
        Dim btn As New Button
        btn.ID = "btnAddNew"
        btn.Text = "Add New"
        AddHandler btn.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btn)

    End Sub

    ''' <summary>
    ''' A missing user code sends the user to the login page. Otherwise the master page labels are
    ''' filled with the user, branch, department and module title.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lbl As Label = New Label
        ' This assigns the Control returned by FindControl straight to a Label, which relies on
        ' late-bound implicit conversion.
        lbl = Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")
        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")
        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")
        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub

    ''' <summary>
    ''' An empty "id" starts a new quotation; any other value loads the existing quotation through
    ''' ViewData and then sets the buttons from its status.
    ''' </summary>
    Sub LoadData()
        txtTransNo.Text = Request.QueryString("id")
        If Trim(txtTransNo.Text) = "" Then
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            txtTransNo.Text = ""
            lblStatus.Text = "New"
            ' The customer code is read after GetSession. If it is still empty, leftover unsaved
            ' lines are cleared so that the new entry starts with an empty grid.
            GetSession()
            If Trim(txtCustomerCode.Text) = "" Then
                RemoveUnSavedLine()
            End If

            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = False
            ' With the status just set to "New", none of the three values match, so printing is
            ' disabled unless GetSession has changed lblStatus.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            btnClose.Visible = False
            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False
            End If
            txtCustomerCode.Focus()
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            btnCopyFrom.Enabled = False
            lnkSearchCustomer.Style("display") = "inline"
        Else
            EnableFields(False)
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            ' InitializeSession runs before ViewData, so that ViewData fills the controls from a
            ' freshly initialised session.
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
            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = True
            End If
            btnEdit.Visible = True
            If lblStatus.Text = "Close" Then btnClose.Visible = False
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            lnkSearchCustomer.Style("display") = "none"

            btnCopyFrom.Enabled = False

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            ' A non-empty approval status other than "For Edit" hides Edit and Close. For example,
            ' with status Open and approval "Pending", the Open branch below makes Close visible
            ' again and enables Edit, but Edit stays hidden.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
                btnClose.Visible = False
                btnClose.Enabled = False
            End If
            If lblStatus.Text = "Open" Then
                btnClose.Visible = True
                btnClose.Enabled = True
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnEdit.Enabled = True
            ElseIf (lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit")) And lblAddedByUser.Text = Session("usercd") Then
                btnPost.Visible = True
            End If
        End If

        ' Runs for both new and existing quotations. The grid is then editable only when there is
        ' no transaction number.
        PopulateItems(Nothing)
        If Trim(txtTransNo.Text) = "" Then
            EnableDisableGvList(True)
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
        Else
            EnableDisableGvList(False)
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If
        ' Reassigned from the query string after loading, so the field keeps the requested id
        ' whatever the steps above have put into it.
        txtTransNo.Text = Request.QueryString("id")

    End Sub

End Class
