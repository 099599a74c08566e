' Code-behind for the procurement plan (PPMP) entry form. On the first request, Page_Load fills
' the department, payment-term, currency, warehouse and year lists from the database named in
' Session("dbName"), then LoadData runs. LoadData either starts a new entry or shows the saved one
' in Session("transNo"), and sets the buttons from its status. OnRowDataBound gives each grid row
' its own warehouse and tax lists and selects the row's saved values. Cancel deletes this user's
' unnumbered draft lines, resets the session and returns to the list page.
Imports QCore.WebForm
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports MySql.Data.MySqlClient

Partial Public Class ProcurementPlanForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise formats the number with the pattern
    ''' in Session("Q_FormatQty"), so "12.5" is parsed to 12.5 before formatting.
    ''' </summary>
    Function DisplayQty(iValue As String) As String
        Dim mVal As String = ""
        If IsNumeric(iValue) Then
            mVal = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mVal
    End Function
    ''' <summary>
    ''' Formats with the session price pattern; DisplayPercent below does the same with the percent
    ''' pattern.
    ''' </summary>
    Function DisplayPrice(iValue As Double) As String
        Dim mVal As String = ""
        If IsNumeric(iValue) Then
            mVal = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mVal

    End Function
    Function DisplayPercent(iValue As Double) As String
        Dim mVal As String = ""
        If IsNumeric(iValue) Then
            mVal = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mVal
    End Function
    Private Sub ProcurementPlanForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Project Procurement Management Plan (PPMP") 'page caption
    End Sub

    ''' <summary>
    ''' The lists are filled before LoadData so their items already exist when the transaction is
    ''' loaded. The main warehouse and transaction type are stored in the session only after that.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateDepartment()
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            PopulateYear()
            LoadData()
            GetMainWarehouse()
            Session("transType") = "PPMP"
        End If
    End Sub

    ''' <summary>
    ''' Adds 30 years starting at 2018, so the list runs from 2018 (i=1) to 2047 (i=30). Each year
    ''' is both the text and the value.
    ''' </summary>
    Public Sub PopulateYear()

        Dim x As Integer = 2018
        cboBudgetYear.Items.Clear()
        For i As Integer = 1 To 30
            cboBudgetYear.Items.Add(New ListItem(x, x))
            x = x + 1
        Next


    End Sub

    ''' <summary>
    ''' The default currency comes from the first generalsettings row, with ifnull turning a null
    ''' code into PHP. If there is no settings row, mCurrency stays "" and the "Select Currency"
    ''' placeholder, whose value is "", is selected. A non-empty default has to match one of the
    ''' active currency codes to be selected.
    ''' </summary>
    Public Sub PopulateCurrency()
        Dim dt As New DataTable
        Dim dbo As New BasePage
        Dim strSQL As String
        Dim mCurrency As String = ""
        strSQL = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dt = dbo.GetSQLQuery(strSQL, Session("dbName"))

        For Each row In dt.Rows
            mCurrency = row("currencyCode")
            Exit For
        Next

        strSQL = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        dt = dbo.GetSQLQuery(strSQL, Session("dbName"))

        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each row In dt.Rows
            cboCurrency.Items.Add(New ListItem(row("currencyCode"), row("currencyCode")))
        Next
        cboCurrency.SelectedValue = mCurrency

    End Sub
    ''' <summary>
    ''' There is no blank item, and main warehouses sort first (isMain desc), so the list opens on a
    ''' main warehouse. Warehouses whose name contains "variance" are left out. Items read
    ''' "code-name" and carry the code as their value.
    ''' </summary>
    Public Sub PopulateWarehouse()
        Dim dt As New DataTable
        Dim dbo As New BasePage
        Dim strSQL As String

        strSQL = "select warehouseCode, warehouseName from warehouse where isactive=1 and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode "
        dt = dbo.GetSQLQuery(strSQL, Session("dbName"))

        cboWarehouse.Items.Clear()
        For Each row In dt.Rows
            cboWarehouse.Items.Add(New ListItem(row("warehouseCode") & "-" & row("warehouseName"), row("warehouseCode")))
        Next

    End Sub

    ''' <summary>
    ''' The blank first item means no department is preselected.
    ''' </summary>
    Public Sub PopulateDepartment()
        Dim dt As New DataTable
        Dim dbo As New BasePage
        Dim strSQL As String

        strSQL = "select departmentCode, departmentName  from department where isactive=1 Order by departmentCode "
        dt = dbo.GetSQLQuery(strSQL, Session("dbName"))
        cboDepartment.Items.Clear()
        cboDepartment.Items.Add(New ListItem("", ""))
        For Each row In dt.Rows
            cboDepartment.Items.Add(New ListItem(row("departmentCode") & "-" & row("departmentName"), row("departmentCode")))
        Next

    End Sub
    ''' <summary>
    ''' The session value is reset to "" first, so it stays empty when no warehouse is flagged main.
    ''' If several are flagged, only the first row returned is kept.
    ''' </summary>
    Public Sub GetMainWarehouse()
        Dim dt As New DataTable
        Dim dbo As New BasePage
        Dim strSQL As String

        Session("mainWarehouseCode") = ""
        strSQL = "Select warehouseCode From Warehouse where isMain= '1' "
        dt = dbo.GetSQLQuery(strSQL, Session("dbName"))

        For Each row In dt.Rows
            Session("mainWarehouseCode") = row("warehouseCode")
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' A blank first item leaves the payment term unselected by default.
    ''' </summary>
    Public Sub PopulatePayentTerms()
        Dim dt As New DataTable
        Dim dbo As New BasePage
        Dim strSQL As String

        strSQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        dt = dbo.GetSQLQuery(strSQL, Session("dbName"))
        cboPaymentTerms.Items.Clear()
        cboPaymentTerms.Items.Add(New ListItem("", ""))
        For Each row In dt.Rows
            cboPaymentTerms.Items.Add(New ListItem(row("paymentTypeCode"), row("paymentTypeCode")))
        Next

    End Sub

    ''' <summary>
    ''' Only lines with an empty transNo for the current branch and user are deleted, which are the
    ''' lines of an entry that was never numbered. Appending "" turns a missing session value into
    ''' an empty string before it is escaped.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Dim strSQL As String = ""
        Dim dbo As New BasePage

        ' Delete current transaction in draft table that does not have a transaction number
        strSQL = "Delete from Procurementl Where transNo=''" &
                 "        and brCode = '" & MySqlHelper.EscapeString(CStr(Session("brcode")) & "") & "'" &
                 "       and usercd = '" & MySqlHelper.EscapeString(CStr(Session("usercd")) & "") & "'"
        dbo.RunSQL(strSQL, Session("dbName"))

        InitializeSession()

        Response.Redirect("ProcurementPlanlistForm.aspx")
    End Sub

    ''' <summary>
    ''' Runs from Page Init. It sends a visitor with no user code to the login page. Otherwise it
    ''' copies the user name, branch and department from the session, plus the given title, into
    ''' labels on the master page.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label
        lblName = CType(Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")

        Dim lblBranch As New Label
        lblBranch = CType(Page.Master.FindControl("lblBranch"), Label)
        lblBranch.Text = Session("brnme")

        Dim lblDepartment As New Label
        lblDepartment = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblDepartment.Text = Session("departmentName")

        Dim lblTitle As New Label
        lblTitle = CType(Page.Master.FindControl("lblModule"), Label)
        lblTitle.Text = mTitle

    End Sub
    ''' <summary>
    ''' An empty Session("transNo") means a new entry. Dates default to today as MM/dd/yyyy, a new
    ''' number is generated, and only the Post, Save as Draft and Cancel buttons show.
    ''' </summary>
    Public Sub LoadData()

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

            ' An existing transaction is read-only. Its number comes from the session, and Print,
            ' Close, Add New and Edit take the place of the entry buttons.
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
            btnPrint.Visible = True
            btnClose.Visible = True
            btnAddNew.Visible = True
            btnEdit.Visible = True

            ' The status checks read lblStatus after ViewData has run, so they must stay after
            ' that call. Approved and For Approval both hide Close and disable Edit, and only For
            ' Approval shows the approve button. Any other status keeps the buttons set above and
            ' leaves btnApproved unchanged.
            If lblStatus.Text = "Approved" Then
                btnClose.Visible = False
                btnApproved.Visible = False
                btnEdit.Enabled = False
            ElseIf lblStatus.Text = "For Approval" Then
                btnClose.Visible = False
                btnApproved.Visible = True
                btnEdit.Enabled = False
            End If

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False

        End If

        PopulateItems()

        ' The item grid is editable only while the entry is new.
        If Session("transNo") = "" Then
            EnableDisableGvList(True)
        Else
            EnableDisableGvList(False)
        End If


    End Sub
    ''' <summary>
    ''' Header and footer rows are skipped. Each data row runs its own two lookup queries, one for
    ''' warehouses and one for tax codes.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim dt As New DataTable
        Dim dbo As New BasePage
        Dim strSQL As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim ddl As DropDownList = CType(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim dt1 As New DataTable
            ' The union adds a blank option, and the text is built as "code-name", matching the
            ' form-level warehouse list.
            strSQL = "(select '' as warehouseCode, '' as warehouseName) " &
                      "UNION (select warehouseCode, concat(warehouseCode,'-',warehousename) as warehousename from warehouse where isactive=1 and (not warehousename like '%variance%' )" &
                      " Order by isMain desc, warehouseCode) "
            dt1 = dbo.GetSQLQuery(strSQL, Session("dbName"))

            ddl.DataSource = dt1
            ddl.DataTextField = "warehouseName"
            ddl.DataValueField = "warehouseCode"
            ddl.DataBind()

            'Select the value after the DropDownList is populated
            Dim defaultValue As String = CType(e.Row.FindControl("lblWrhse"), Label).Text
            ' A saved warehouse that is no longer active, or a variance one, is added to the list.
            If ddl.Items.FindByValue(defaultValue) Is Nothing Then ddl.Items.Add(New ListItem(defaultValue, defaultValue))
            ' The check above guarantees that FindByValue finds an item here, so Selected is never
            ' set on Nothing.
            ddl.Items.FindByValue(defaultValue).Selected = True

            Dim ddlTax As DropDownList = CType(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim dt2 As New DataTable
            ' The union adds a blank option ahead of the active tax codes in category 'I'.
            strSQL = "(select '' as code) " &
                      "Union (select code from taxgroup where isactive=1 and category='I') Order by Code "
            dt2 = dbo.GetSQLQuery(strSQL, Session("dbName"))

            ddlTax.DataSource = dt2
            ddlTax.DataTextField = "code"
            ddlTax.DataValueField = "code"
            ddlTax.DataBind()


            'Select the value after the DropDownList is populated
            Dim defaultTaxValue As String = CType(e.Row.FindControl("lblTaxCode"), Label).Text
            ' As for the warehouse, a saved tax code missing from the list is added to it.
            If ddlTax.Items.FindByValue(defaultTaxValue) Is Nothing Then ddlTax.Items.Add(New ListItem(defaultTaxValue, defaultTaxValue))
            ddlTax.Items.FindByValue(defaultTaxValue).Selected = True
        End If
    End Sub


End Class
