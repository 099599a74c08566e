' Code-behind for the purchase order detail page: it checks the user's module access, fills the
' payment term, currency and warehouse lists, and then opens either a blank new order or an
' existing one named by the "id" query value. Init runs first: it fills the master page labels,
' checks access and adds the dynamic "Add New" button. Load then connects the shared db helper on
' every request and fills the page only on the first request. LoadData decides which buttons and
' fields are live from the status, approval status and owner labels. The Session values for user,
' branch, database and transaction number link these steps together.
Imports QCore.QAccess
Imports VBDBHelper
Imports System.Linq
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Formats with the quantity pattern stored in Session. Text that is not numeric, such as
    ''' "abc", gives an empty string and is not an error.
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        Dim mStr As String = ""
        If IsNumeric(iValue) Then mStr = String.Format(Session("Q_FormatQty"), CDbl(iValue))

        Return mStr
    End Function

    Function DisplayPrice(ByVal iValue As Double) As String
        Dim mStr As String = ""
        If IsNumeric(iValue) Then mStr = String.Format(Session("Q_FormatPrice"), CDbl(iValue))

        Return mStr
    End Function

    Function DisplayPercent(ByVal iValue As Double) As String
        Dim mStr As String = ""
        If IsNumeric(iValue) Then mStr = String.Format(Session("Q_FormatPercent"), CDbl(iValue))

        Return mStr
    End Function

    ''' <summary>
    ''' The button is created here, before Load, on every request. Without that, a postback from
    ''' "Add New" would find no control to raise its Click event.
    ''' </summary>
    Private Sub PurchaseOrderForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Purchase Order Details")
        CheckUserAccess(QCore.QAccess.UserAccess.QObjModules.PurchaseOrder)
    End Sub

    Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)
        ' Access is looked up again on each request and kept in mModuleAccess. Page_Load reads it
        ' later to switch browse-only users to a read-only page.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.None Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim baseP As New BasePage

        ' The shared db object is rebuilt on every request, postbacks included, so handlers that
        ' run after Load can use it.
        db.CreateDBObjects(baseP.GetConnection(Session("dbname")).ConnectionString, VBDBHelper.VBDBHelper.DbProviders.MySql)

        ' The lists and the order data are filled only on the first request. On postbacks the
        ' controls get their items and values back from view state.
        If Not IsPostBack Then
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            LoadData()
            Session("transType") = "PO"

            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.Browse Then DisableButtons()
        End If

        If Trim(txtVendorCode.Text) <> "" And txtItemSerialNo.Enabled = True Then
            txtItemSerialNo.Focus()
        End If

        Dim RemarksPart As String = txtRemarks.Text

        ' Any remarks text that contains "based", in any case, hides the customer search link.
        If RemarksPart.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchCustomer.Style.Item("display") = "none"
        End If


    End Sub

    Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False

        ' Printing is allowed only for the Draft, Closed and Open statuses. LoadData uses the same
        ' rule.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        btnClose.Visible = False
        ' The button is looked up by the ID given in CreateButtons, and the null check covers the
        ' case where the lookup finds nothing.
        Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnCopyFrom.Enabled = False
        lnkSearchCustomer.Style.Item("display") = "none"
    End Sub

    Sub PopulateCurrency()
        Dim objCat As New DataTable
        Dim baseP As New BasePage
        Dim strSQL As String = ""
        Dim defaultValue As String = ""
        ' ifnull turns a null setting into 'PHP'. The loop keeps only the first settings row.
        strSQL = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        objCat = baseP.GetSQLQuery(strSQL, Session("dbName"))

        For Each row In objCat.Rows
            defaultValue = row("currencyCode")
            Exit For
        Next

        strSQL = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        objCat = baseP.GetSQLQuery(strSQL, Session("dbName"))

        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each row In objCat.Rows
            cboCurrency.Items.Add(New ListItem(row("currencyCode"), row("currencyCode")))
        Next

        ' The default code is selected only when it is in the active list; otherwise the
        ' placeholder stays. DropDownList throws when SelectedValue names a value it does not hold.
        If Not IsNothing(cboCurrency.Items.FindByValue(defaultValue)) Then cboCurrency.SelectedValue = defaultValue
    End Sub

    Sub PopulateWarehouse()
        Dim objCat As New DataTable
        Dim baseP As New BasePage
        Dim strSQL As String = ""

        Dim dtCode As New DataTable
        Dim sCode As String = ""

        ' The warehouse filter applies only when both the company flag and the user flag are "Y".
        ' Apostrophes in the user name are doubled so the quoted literal stays intact.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            sCode = "   and warehousecode in (SELECT l.whsecode " & _
                    "                       FROM warehousecontroll l  " & _
                    "                       Left Join warehousecontrolh h on l.code=h.code " & _
                    "                       Where h.isActive = 1  " & _
                    "                         and h.username = '" & Replace(Session("usernm"), "'", "''") & "') "
        End If

        ' Warehouses whose names contain "variance" are left out. Main warehouses are listed
        ' first, then the rest by code.
        strSQL = "select warehouseCode,warehouseName " &
                 "from Warehouse " &
                 "where isactive=1   " &
                 " and (not warehousename like '%variance%' ) " &
                 sCode &
                 "Order by isMain desc, warehouseCode "

        objCat = baseP.GetSQLQuery(strSQL, Session("dbName"))

        cboWarehouse.Items.Clear()
        ' The placeholder has the value "0", not an empty string as in the currency list. Checks
        ' on the selected warehouse must test for "0".
        cboWarehouse.Items.Add(New ListItem("Select warehouse", "0"))
        For Each row In objCat.Rows
            cboWarehouse.Items.Add(New ListItem(row("warehouseName"), row("warehouseCode")))
        Next
    End Sub

    Sub GetMainWarehouse()
        Dim objCat As New DataTable
        Dim baseP As New BasePage
        Dim strSQL As String = ""

        ' The value is cleared first, so it stays empty when no warehouse has isMain = '1'. When
        ' several do, the first row returned wins.
        Session("mainWarehouseCode") = ""

        strSQL = "Select warehouseCode From Warehouse where isMain= '1' "
        objCat = baseP.GetSQLQuery(strSQL, Session("dbName"))

        For Each row In objCat.Rows
            Session("mainWarehouseCode") = row("warehouseCode")
            Exit For
        Next
    End Sub

    Sub PopulatePayentTerms()
        Dim objCat As New DataTable
        Dim baseP As New BasePage
        Dim strSQL As String = ""

        strSQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        objCat = baseP.GetSQLQuery(strSQL, Session("dbName"))

        cboPaymentTerms.Items.Clear()
        ' A blank first entry lets the payment term be left unselected.
        cboPaymentTerms.Items.Add(New ListItem("", ""))
        For Each row In objCat.Rows
            cboPaymentTerms.Items.Add(New ListItem(row("paymentTypeCode"), row("paymentTypeCode")))
        Next
    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Unsaved rows are deleted before the session is reset, because RemoveUnSavedLine reads
        ' the branch, user and transaction number from Session.
        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("PurchaseOrderListForm.aspx")
    End Sub

    Sub RemoveUnSavedLine()
        Dim strSQL As String = ""
        Dim baseP As New BasePage

        ' A draft's header and its lines are deleted by the session transaction number, but only
        ' when both belong to this branch and user. Otherwise only lines with an empty transNo are
        ' deleted, which are lines not yet tied to any order for this branch and user.
        If lblStatus.Text = "Draft" Then
            strSQL = "Delete from purchaseorderh Where draftNo='" & SqlText(Session("transNo")) & "' " & _
                "       and brCode = '" & SqlText(Session("brcode")) & "'" & _
                "       and addedByUser = '" & SqlText(Session("usercd")) & "'"
            baseP.RunSQL(strSQL, Session("dbName"))

            strSQL = "Delete from purchaseorderl Where transNo='" & SqlText(Session("transNo")) & "' " &
                "       and brCode = '" & SqlText(Session("brcode")) & "'" &
                "       and usercd = '" & SqlText(Session("usercd")) & "'"
            baseP.RunSQL(strSQL, Session("dbName"))

        Else
            strSQL = "Delete from purchaseorderl Where transNo='' " &
               "       and brCode = '" & SqlText(Session("brcode")) & "'" &
               "       and usercd = '" & SqlText(Session("usercd")) & "'"
            baseP.RunSQL(strSQL, Session("dbName"))
        End If
    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Function SqlText(ByVal value As Object) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

    Sub CreateButtons()
        Dim btn As New Button
        ' The fixed ID is what lets DisableButtons and LoadData find this button with FindControl.
        btn.ID = "btnAddNew"
        btn.Text = "Add New"
        AddHandler btn.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btn)
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Redirect(url) ends the request, so a caller with no user code in Session never reaches
        ' the label code below.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

        Dim lbl As New Label
        ' The master page must contain Labels with these IDs. DirectCast throws when a control is
        ' not a Label, and a name that is not found gives Nothing, so setting Text fails.
        lbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub

    Sub LoadData()
        ' An empty or missing "id" opens a new order. Any other value loads that order read-only.
        txtTransNo.Text = Request.QueryString("id")
        If Trim(txtTransNo.Text) = "" Then
            ClearFields()
            EnableFields(True)

            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
            lblStatus.Text = "New"

            GetSession()

            ' When GetSession restores no vendor, lines left over from an earlier unsaved entry
            ' are cleared.
            If Trim(txtVendorCode.Text) = "" Then RemoveUnSavedLine()

            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = False
            btnClose.Visible = False
            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btn) Then
                btn.Visible = False
            End If
            txtVendorCode.Focus()
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
            btnCopyFrom.Enabled = False
            lnkSearchCustomer.Style.Item("display") = "inline"

            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
        Else
            EnableFields(False)
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False

            ' The session is reset before ViewData, so the loaded order does not mix with state
            ' from a previous order.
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
            btnBack.Visible = True
            Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)

            If Not IsNothing(btn) Then
                btn.Visible = True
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

            ' Any approval status other than blank or "For Edit" hides Edit and Close. The Open
            ' branch below shows Close again and sets Edit enabled, but it does not make Edit
            ' visible.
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
            ElseIf ((lblStatus.Text = "Draft" And (lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "Approved" Or lblApprovalStatus.Text = "For Edit")) _
                And lblAddedByUser.Text = Session("usercd")) Then
                btnPost.Visible = True
            End If
        End If

        ' The item grid is filled for both new and existing orders. It stays editable only for a
        ' new order, with no transaction number.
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

    End Sub


End Class
