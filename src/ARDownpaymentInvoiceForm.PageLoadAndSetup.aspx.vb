' Sets up the A/R downpayment invoice page and decides which fields and buttons the user gets. On
' Init it fills the master-page header from session, stores the user's module access in
' mModuleAccess and adds a dynamic Add New button. Page_Load reads mModuleAccess later, so Init
' must run first. On the first request Page_Load fills the payment-term, currency and warehouse
' lists and calls LoadData, which branches on Session("transNo"): empty starts a new editable
' document, otherwise the saved one is shown read-only, with buttons driven by lblStatus,
' lblApprovalStatus and Session("EditMode"). Cancelling deletes unsaved rows matched by session
' keys, then returns to the list.
Imports QCore
Imports VBDBHelper
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Web.UI.HtmlControls
Imports System.Web.Services
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
Partial Public Class ARDownpaymentInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Formats a quantity with the pattern in Session("Q_FormatQty"). Input that is not numeric,
    ''' such as "" or "abc", returns an empty string instead of reaching CDbl and throwing.
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        Dim Qty As String = ""
        If IsNumeric(iValue) = True Then
            Qty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return Qty
    End Function

    ''' <summary>
    ''' Formats a price with the composite format string in Session("Q_FormatPrice"). For example, a
    ''' pattern of "{0:N2}" turns 1234.5 into "1,234.50".
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim Price As String = ""
        If IsNumeric(iValue) = True Then
            Price = String.Format(Session("Q_FormatPrice"), iValue)
        End If

        Return Price
    End Function

    ''' <summary>
    ''' Formats a percentage with the composite format string in Session("Q_FormatPercent"), in the
    ''' same way as DisplayPrice.
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String
        Dim Percent As String = ""
        If IsNumeric(iValue) = True Then
            Percent = String.Format(Session("Q_FormatPercent"), iValue)
        End If

        Return Percent
    End Function



#Region "Page Load"
    ''' <summary>
    ''' Runs before Load, so the header, the login redirect and the access check happen before any
    ''' data is loaded. The Add New button is rebuilt on every request, which lets its Click handler
    ''' fire on postback.
    ''' </summary>
    Private Sub ARDownpaymentInvoiceForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("A/R Downpayment Invoice")

        CheckUserAccess(QCore.QAccess.UserAccess.QObjModules.ARDownpaymentInvoice)

    End Sub

    ''' <summary>
    ''' Keeps the access level in mModuleAccess for Page_Load. Users with NoAccess are redirected,
    ''' which ends the response, so they never get the dynamic button.
    ''' </summary>
    Public Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)

        mModuleAccess = QUserAccess.GetUserAccess(CStr(Session("usercd")), mModule, Session("dbName"))

        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        ' The lists and data are loaded only on the first request; on later postbacks the controls
        ' keep their state through ViewState.
        If Not IsPostBack Then
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            LoadData()

            ' Must follow LoadData, because LoadData turns buttons on and DisableButtons then
            ' hides them again for read-only users.
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.Read Then
                DisableButtons()
            End If

        End If
        ' Checked on every request, ignoring case. A remark such as "Based on SO 15" hides the
        ' customer search link.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchCustomer.Style("display") = "none"
        End If
    End Sub

#End Region



#Region "Disable Buttons"
    ''' <summary>
    ''' Puts the page into view-only mode: the grid and fields are locked and the action buttons are
    ''' hidden or disabled. Printing stays possible for statuses that allow it.
    ''' </summary>
    Public Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False

        ' Printing is allowed only when the status is Draft, Closed or Open. LoadData repeats this
        ' same rule.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        btnClose.Visible = False

        ' Add New is added at runtime by CreateButtons, so it is looked up by ID; TryCast gives
        ' Nothing when it is absent.
        Dim mButton As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(mButton) Then
            mButton.Visible = False
        End If

        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnApplyDP.Enabled = False
        btnCopyFrom.Enabled = False

        lnkSearchCustomer.Style("display") = "none"

    End Sub
#End Region

#Region "Populate Data"
    ''' <summary>
    ''' Reads the default currency from generalsettings, using 'PHP' when the column is null, and
    ''' takes only the first row. It then lists active currencies after a blank "Select Currency"
    ''' entry and selects the default. If generalsettings has no rows, mValue stays "" and the
    ''' placeholder is selected.
    ''' </summary>
    Public Sub PopulateCurrency()

        Dim mValue As String = ""
        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim BP As New BasePage

        sSql = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dt = BP.GetSQLQuery(sSql, Session("dbName"))

        For Each dr As Object In dt.Rows
            mValue = dr("currencyCode")
            Exit For
        Next

        sSql = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        dt = BP.GetSQLQuery(sSql, Session("dbName"))

        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))

        For Each dr As Object In dt.Rows
            cboCurrency.Items.Add(New ListItem(dr("currencyCode"), dr("currencyCode")))
        Next

        cboCurrency.SelectedValue = mValue

    End Sub
    ''' <summary>
    ''' Resets Session("mainWarehouseCode") to "" first, so the value from an earlier page cannot
    ''' survive. It then stores the first warehouse flagged isMain, or leaves "" when none is
    ''' flagged.
    ''' </summary>
    Public Sub GetMainWarehouse()

        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim BP As New BasePage

        Session("mainWarehouseCode") = ""

        sSql = "Select warehouseCode From Warehouse where isMain= '1' "
        dt = BP.GetSQLQuery(sSql, Session("dbName"))

        For Each dr As Object In dt.Rows
            Session("mainWarehouseCode") = dr("warehouseCode")
            Exit For
        Next

    End Sub
    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Unlike the currency list, this list has no placeholder, so the first active term, in code
    ''' order, is selected by default.
    ''' </summary>
    Public Sub PopulatePayentTerms()

        Dim sSql As String = ""
        Dim dt As New DataTable
        Dim BP As New BasePage

        sSql = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        dt = BP.GetSQLQuery(sSql, Session("dbName"))

        cboPaymentTerms.Items.Clear()

        For Each dr As Object In dt.Rows
            cboPaymentTerms.Items.Add(New ListItem(dr("paymentTypeCode"), dr("paymentTypeCode")))
        Next

    End Sub

#End Region

    ''' <summary>
    ''' Removes rows that were never saved before leaving, so that the next new document does not
    ''' pick them up.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        RemoveUnSavedLine()

        InitializeSession()

        Response.Redirect("ARDownpaymentinvoicelistForm.aspx")

    End Sub

    ''' <summary>
    ''' Deletes rows that belong to this branch and this user only. Session values are escaped with
    ''' MySqlHelper.EscapeString before being joined into the SQL, and &amp; "" turns Nothing into
    ''' "". For a Draft, both the header (by draftNo) and its lines (by transNo) are deleted.
    ''' Otherwise only lines with an empty transNo are deleted, which are the lines entered for a
    ''' document not yet saved.
    ''' </summary>
    Public Sub RemoveUnSavedLine()
        Dim sSql As String = ""
        Dim BP As New BasePage
        Dim mTransNo As String = MySql.Data.MySqlClient.MySqlHelper.EscapeString(CStr(Session("transNo") & ""))
        Dim mBrCode As String = MySql.Data.MySqlClient.MySqlHelper.EscapeString(CStr(Session("brcode") & ""))
        Dim mUserCd As String = MySql.Data.MySqlClient.MySqlHelper.EscapeString(CStr(Session("usercd") & ""))

        If lblStatus.Text = "Draft" Then

            sSql = "Delete from ardownpaymentinvoiceh Where draftNo='" & mTransNo & "' " & _
                   "       and brCode = '" & mBrCode & "'" & _
                   "       and addedByUser = '" & mUserCd & "'"

            BP.RunSQL(sSql, Session("dbName"))

            sSql = "Delete from ardownpaymentinvoicel Where transNo='" & mTransNo & "' " & _
                   "       and brCode = '" & mBrCode & "'" & _
                   "       and usercd = '" & mUserCd & "'"

            BP.RunSQL(sSql, Session("dbName"))


        Else
            sSql = "Delete from ardownpaymentinvoicel Where transNo='' " & _
                  "       and brCode = '" & mBrCode & "'" & _
                  "       and usercd = '" & mUserCd & "'"
            BP.RunSQL(sSql, Session("dbName"))

        End If

    End Sub

    ''' <summary>
    ''' Called from Init on every request. Because the button is re-added each time, ASP.NET can
    ''' route its Click event back to btnAddNew_Click.
    ''' </summary>
    Public Sub CreateButtons()

        Dim btn As New Button
        btn.ID = "btnAddNew"
        btn.Text = "Add New"
        AddHandler btn.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btn)

    End Sub

    ''' <summary>
    ''' Sends the user to the login page when no usercd is in session. Otherwise it copies the user,
    ''' branch and department names and the module title into labels on the master page.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = vbNullString Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblHead As New Label

        lblHead = CType(Page.Master.FindControl("lblName"), Label)
        lblHead.Text = Session("usernm")

        lblHead = CType(Page.Master.FindControl("lblBranch"), Label)
        lblHead.Text = Session("brnme")

        lblHead = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblHead.Text = Session("departmentName")

        lblHead = CType(Page.Master.FindControl("lblModule"), Label)
        lblHead.Text = mTitle


    End Sub

    ''' <summary>
    ''' Fills the header fields and sets every button for one of three cases: a new document, a
    ''' saved one shown read-only, or a saved one reopened through EditMode. After that it loads the
    ''' item lines.
    ''' </summary>
    Public Sub LoadData()

        ' New document: today's dates, a freshly generated number, status "New" and a 100 percent
        ' downpayment.
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)

            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            lnkSearchCustomer.Style("display") = "inline"
            txtDownPaymentPercent.Text = "100"
            lblDPM.Text = "100"

            GetSession()

            ' When no customer is set yet, leftover empty-transNo lines from an abandoned entry
            ' are cleared, so the grid starts empty.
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

            Dim mButton As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(mButton) Then
                mButton.Visible = False
            End If


            txtCustomerCode.Focus()

            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            btnCopyFrom.Enabled = False
            lnkSearchCustomer.Style("display") = "inline"
        Else

            ' Existing document: the fields are locked and the number and date can never be
            ' changed. The header is filled by ViewData, and the checks below read the status
            ' labels it sets.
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

            Dim mButton As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(mButton) Then
                mButton.Visible = True
            End If
            btnEdit.Visible = True

            If lblStatus.Text = "Close" Then
                btnClose.Visible = False
            End If

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
            lnkSearchCustomer.Style("display") = "none"
            btnCopyFrom.Enabled = False

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False


            ' Any approval status other than empty or "For Edit" locks both Edit and Close, for
            ' example a document waiting for approval.
            If lblApprovalStatus.Text <> "" And lblApprovalStatus.Text <> "For Edit" Then
                btnEdit.Visible = False
                btnEdit.Enabled = False
                btnClose.Visible = False
                btnClose.Enabled = False

            End If

            ' Open documents can be closed but not edited. A Draft gets Post only when its creator
            ' is the current user and its approval status is empty, Approved or For Edit.
            If lblStatus.Text = "Open" Then
                btnClose.Visible = True
                btnClose.Enabled = True

                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If

                btnEdit.Enabled = False

            ElseIf lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit") And lblAddedByUser.Text = Session("usercd") Then
                btnPost.Visible = True
            End If

        End If
        ' Runs for both new and existing documents, after the header state has been decided.
        PopulateItems()

        ' For a new document, the grid is editable unless Session("EnableEdit") is "True". Saved
        ' documents always start with the grid locked.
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


        ' Comes last so that it overrides the read-only state set above. A saved document in
        ' EditMode gets editable fields, the grid, Post, Save as Draft and Cancel, while Edit, Add
        ' New and the customer search link are hidden.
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

            Dim mButton As Button = TryCast(Me.ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(mButton) Then
                mButton.Visible = False
            End If


            btnEdit.Visible = False

            lnkSearchCustomer.Style("display") = "none"

            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            EnableDisableGvList(True)
        End If


    End Sub
End Class
