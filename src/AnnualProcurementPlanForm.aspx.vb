' Code-behind for the annual procurement plan page: on the first request it fills the budget year,
' payment terms, currency and warehouse lists, then LoadData shows either a new entry or an
' existing plan. Session("transNo") chooses the mode: empty means a new plan, otherwise the plan
' is loaded read-only. Every query runs through BasePage against Session("dbName"). Grid rows get
' their own warehouse and tax code lists, preselected from the row's saved values. Cancel deletes
' the current user's unsaved lines and returns to the list page.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore
Imports QCore.Helper
Imports System.Web.UI.HtmlControls
Imports System.Web.Services
Imports System.Web.Script.Services
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports ClassLibrary
Imports CrystalDecisions
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports BeldeTix.QPortalClass

Partial Class AnnualProcurementPlanForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Non-numeric text gives an empty string; otherwise the value uses the composite format held
    ''' in Session("Q_FormatQty"), so with "{0:N2}" the input "1234.5" becomes "1,234.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mValue
    End Function

    ''' <summary>
    ''' Same as DisplayQty but takes a Double and formats it with Session("Q_FormatPrice").
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mValue
    End Function

    ''' <summary>
    ''' Formats with Session("Q_FormatPercent") in the same way.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mValue
    End Function

    ''' <summary>
    ''' Init runs before Load, so a user who is not logged in is redirected before any list query
    ''' runs.
    ''' </summary>
    Private Sub AnnualProcurementPlanForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Annual Procurement Plan")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Lists are filled only on the first request; on postbacks they come back from view state.
        ' All lists are built before LoadData, and transType is set last.
        If Not IsPostBack Then
            PopulateBudgetYear()
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            LoadData()
            GetMainWarehouse()
            Session("transType") = "APP"
        End If
    End Sub

    Public Sub PopulateCurrency()
        Dim dt As New DataTable
        Dim base As New BasePage
        Dim SQL As String = ""
        Dim baseCurrencyCode As String = ""

        ' ifnull turns a null setting into 'PHP'. Only the first settings row is read.
        SQL = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dt = base.GetSQLQuery(SQL, Session("dbName"))
        For Each r In dt.Rows
            baseCurrencyCode = r("currencyCode")
            Exit For
        Next

        SQL = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        dt = base.GetSQLQuery(SQL, Session("dbName"))
        cboCurrency.Items.Clear()
        ' The first item has an empty value and acts as a prompt; the base currency is then
        ' preselected.
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each dr In dt.Rows
            cboCurrency.Items.Add(New ListItem(dr("currencyCode"), dr("currencyCode")))
        Next

        cboCurrency.SelectedValue = baseCurrencyCode
    End Sub

    Public Sub PopulateWarehouse()
        Dim dt As New DataTable
        Dim base As New BasePage
        Dim SQL As String = ""

        ' Warehouses whose name contains "variance" are left out. The main warehouse sorts first
        ' and there is no blank item, so it is selected by default.
        SQL = "select warehouseCode, warehouseName from warehouse where isactive=1 and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode "
        dt = base.GetSQLQuery(SQL, Session("dbName"))
        cboWarehouse.Items.Clear()
        For Each dr In dt.Rows
            cboWarehouse.Items.Add(New ListItem(dr("warehouseCode") & "-" & dr("warehouseName"), dr("warehouseCode")))
        Next
    End Sub

    Public Sub PopulateBudgetYear()
        Dim dt As New DataTable
        Dim base As New BasePage
        Dim SQL As String = ""

        ' A new plan offers each budget year of approved procurementh records. An existing plan
        ' shows only the year on its own aprocurementh header, found by draftNo when the status is
        ' DRAFT (in any case) and by transNo otherwise.
        If Session("transNo") = "" Then
            SQL = "select Distinct BudgetYear from procurementh where `status`='Approved' Order by BudgetYear "
        Else
            If UCase(Session("stat")) = "DRAFT" Then
                SQL = "select BudgetYear from aprocurementh where draftNo='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(Session("transNo"))) & "' Order by BudgetYear "
            Else
                SQL = "select BudgetYear from aprocurementh where transNo ='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(Session("transNo"))) & "' Order by BudgetYear "
            End If
        End If

        dt = base.GetSQLQuery(SQL, Session("dbName"))

        cboBudgetYear.Items.Clear()
        ' A blank first entry leaves no year selected until the user chooses one.
        cboBudgetYear.Items.Add(New ListItem("", ""))

        For Each dr In dt.Rows
            cboBudgetYear.Items.Add(New ListItem(dr("BudgetYear"), dr("BudgetYear")))
        Next
    End Sub

    Public Sub GetMainWarehouse()
        Dim dt As New DataTable
        Dim base As New BasePage
        Dim SQL As String = ""

        ' Reset first so the value stays empty when no warehouse is flagged main; if several are,
        ' the first returned row wins.
        Session("mainWarehouseCode") = ""
        SQL = "Select warehouseCode From Warehouse where isMain= '1' "
        dt = base.GetSQLQuery(SQL, Session("dbName"))
        For Each dr In dt.Rows
            Session("mainWarehouseCode") = dr("warehouseCode")
            Exit For
        Next
    End Sub

    Public Sub PopulatePayentTerms()
        Dim dt As New DataTable
        Dim base As New BasePage
        Dim SQL As String = ""

        SQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "

        dt = base.GetSQLQuery(SQL, Session("dbName"))

        cboPaymentTerms.Items.Clear()
        cboPaymentTerms.Items.Add(New ListItem("", ""))

        For Each dr In dt.Rows
            cboPaymentTerms.Items.Add(New ListItem(dr("paymentTypeCode"), dr("paymentTypeCode")))
        Next
    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Dim SQL As String = ""
        Dim base As New BasePage

        ' Lines that still have a blank transNo belong to the plan being entered. Only those lines
        ' for this branch and user are removed, so other users' unsaved work is kept.
        SQL = "Delete from AProcurementl Where transNo=''" & _
                "        and brCode = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'" & _
                "       and usercd = '" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "'"

        base.RunSQL(SQL, Session("dbName"))

        InitializeSession()

        Response.Redirect("AnnualProcurementPlanlistForm.aspx")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the response by default, so the master labels below are never set
        ' for a missing login.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lbl As New Label
        ' The master page labels show the user, branch, department and the page title passed in.
        lbl = Me.Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")
        lbl = Me.Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")
        lbl = Me.Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")
        lbl = Me.Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub

    Public Sub LoadData()
        ' New entry: fields are unlocked, the three dates default to today as MM/dd/yyyy, a new
        ' transaction number is shown, and only Post, Save as Draft and Cancel are offered.
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)

            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")

            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"

            lnkSearchCustomer.Style("display") = "inline"

            GetSession()

            btnPost.Visible = True
            btnSaveAsDraft.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False

            btnClose.Visible = False
            btnAddNew.Visible = False
            btnEdit.Visible = False

            txtVendorCode.Focus()

            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False

        Else
            ' Existing plan: fields and transaction number are locked, ViewData fills the form and
            ' lblStatus, and Add New and Edit replace the entry buttons.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False

            txtTransDate.Enabled = False

            lnkSearchCustomer.Style("display") = "none"

            InitializeSession()
            ViewData()

            btnPost.Visible = False
            btnSaveAsDraft.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = False
            btnClose.Visible = False
            btnAddNew.Visible = True
            btnEdit.Visible = True
            If lblStatus.Text = "Close" Then
                btnClose.Visible = False
            End If
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

            btnApproved.Visible = False

            ' "Approved" disables Edit. "For Approval" also disables Edit but shows the Approve
            ' button.
            If lblStatus.Text = "Approved" Then
                btnClose.Visible = False
                btnApproved.Visible = False
                btnEdit.Enabled = False
            ElseIf lblStatus.Text = "For Approval" Then
                btnClose.Visible = False
                btnApproved.Visible = True
                btnEdit.Enabled = False
            End If
        End If

        ' Items are loaded in both modes; the grid can be edited only for a new plan.
        PopulateItems()

        If Session("transNo") = "" Then
            EnableDisableGvList(True)
        Else
            EnableDisableGvList(False)
        End If
    End Sub

    ''' <summary>
    ''' Runs once per grid row, so a grid of N data rows makes 2N list queries.
    ''' </summary>
    Protected Sub OnRowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs)
        Dim dt As New DataTable
        Dim base As New BasePage
        Dim SQL As String = ""

        If (e.Row.RowType = DataControlRowType.DataRow) Then
            Dim cboGvWarehouse As DropDownList = DirectCast(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim dtServer As New DataTable
            ' The leading blank row lets a row with no saved warehouse match an item.
            SQL = "(select '' as warehouseCode, '' as warehouseName) UNION (select warehouseCode, concat(warehouseCode,'-',warehousename) as warehousename from warehouse where isactive=1 and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode) "
            dtServer = base.GetSQLQuery(SQL, Session("dbName"))
            cboGvWarehouse.DataSource = dtServer
            cboGvWarehouse.DataTextField = "warehousename"
            cboGvWarehouse.DataValueField = "warehouseCode"
            cboGvWarehouse.DataBind()

            ' The hidden label holds the row's saved warehouse code, and the matching list item is
            ' selected from it.
            Dim lblWrhse As Label = CType(e.Row.FindControl("lblWrhse"), Label)
            Dim mWrhse As String = lblWrhse.Text
            cboGvWarehouse.Items.FindByValue(mWrhse).Selected = True

            Dim cboTaxCode As DropDownList = DirectCast(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim dtTax As New DataTable
            ' Only active tax groups of category 'I' are offered, with a blank choice first. The
            ' row's saved code is then selected from lblTaxCode.
            SQL = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='I') Order by Code "
            dtTax = base.GetSQLQuery(SQL, Session("dbName"))
            cboTaxCode.DataSource = dtTax
            cboTaxCode.DataTextField = "code"
            cboTaxCode.DataValueField = "code"
            cboTaxCode.DataBind()

            Dim lblTaxCode As Label = CType(e.Row.FindControl("lblTaxCode"), Label)
            Dim mTaxCode As String = lblTaxCode.Text
            cboTaxCode.Items.FindByValue(mTaxCode).Selected = True
        End If
    End Sub

End Class
