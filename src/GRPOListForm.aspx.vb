' Lists grpoh header records joined with their lines and vendor names, filtered by an optional
' date range, document type and status. Init sends users without a session login to the login page
' and fills the master page labels. The first load lists everything, while later searches, clears
' and paging go through ValidateFilters, which needs both dates or neither before calling
' PopulateList. A separate customer search fills a popup grid. Print stores the filters in Session
' and opens the report page in a new window.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports MySql.Data.MySqlClient
Imports BeldeTix.Helper

Public Class GRPOListForm
    Inherits System.Web.UI.Page

    Private Sub GRPOListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("GRPOListForm")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A missing session value counts as Nothing here, which triggers the redirect to the login
        ' page.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblControl As Label = New Label
        lblControl = Page.Master.FindControl("lblName")
        lblControl.Text = Session("usernm")

        lblControl = Page.Master.FindControl("lblBranch")
        lblControl.Text = Session("brnme")

        lblControl = Page.Master.FindControl("lblDepartment")
        lblControl.Text = Session("departmentName")

        lblControl = Page.Master.FindControl("lblModule")
        lblControl.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only the first request binds here; postbacks rebind through the button and paging
        ' handlers so the current filters apply.
        If Not IsPostBack Then
            PopulateList(txtFromDate.Text, txtToDate.Text, cboDocType.Text, cboStatus.Text)
        End If
    End Sub

    ''' <summary>
    ''' The inner query yields one row per line with its basedTransNo, and the outer query groups by
    ''' transno. For example, a header whose two lines reference A and B becomes one row with PO_Ref
    ''' "A,B".
    ''' </summary>
    Sub PopulateList(dateFrom As String, dateTo As String, docType As String, status As String)
        Dim _dbaseModel As New BasePage
        Dim _tempTable As New DataTable
        Dim _tempString As String = ""

        ' The always-true grpoID condition lets each optional filter below start with AND.
        _tempString = "SELECT tbl.*, GROUP_CONCAT(basedTransNo) AS PO_Ref FROM(" _
                    & "SELECT DATE_FORMAT(grpoh.transDate, '%Y/%m/%d') AS transDate, " _
                    & "            grpoh.transno, " _
                    & "            grpoh.docType, " _
                    & "            grpoh.receivingSlip, " _
                    & "            grpol.basedTransNo, " _
                    & "            grpoh.PurchaseOrderReference, " _
                    & "            vndr.vendorname, " _
                    & "            grpoh.status " _
                    & "FROM grpoh grpoh " _
                    & "LEFT JOIN grpol grpol ON grpoh.transno = grpol.transno " _
                    & "LEFT JOIN vendor vndr ON grpoh.vendorcode = vndr.code " _
                    & "WHERE grpoh.grpoID IS NOT NULL "

        ' Dates are compared as zero-padded 'YYYY/MM/DD' strings, so text order matches date order
        ' and both ends of the range are inclusive.
        If dateFrom <> "" And dateTo <> "" Then
            _tempString = _tempString _
                & "AND DATE_FORMAT(grpoh.transDate, '%Y/%m/%d') >= DATE_FORMAT('" + MySqlHelper.EscapeString(dateFrom) + "', '%Y/%m/%d') " _
                & "AND DATE_FORMAT(grpoh.transDate, '%Y/%m/%d') <= DATE_FORMAT('" + MySqlHelper.EscapeString(dateTo) + "', '%Y/%m/%d') "
        End If

        ' "All" or an empty value skips the filter; other values are escaped before being quoted
        ' into the SQL.
        If docType <> "All" And docType <> "" Then
            _tempString = _tempString _
                & "AND grpoh.docType = '" + MySqlHelper.EscapeString(docType) + "' "
        End If

        If status <> "All" And status <> "" Then
            _tempString = _tempString _
                & "AND grpoh.status = '" + MySqlHelper.EscapeString(status) + "' "
        End If

        _tempString = _tempString + ") tbl Group BY tbl.transno"
        ' Runs against the database named in Session("dbName").
        _tempTable = _dbaseModel.GetSQLQuery(_tempString, Session("dbName"))
        gvList.DataSource = _tempTable
        gvList.DataBind()
    End Sub

    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim _tempTable As New DataTable
        Dim _dbaseModel As New BasePage
        Dim _sqlString As String = ""


        ' Missing payment terms and group codes become '' and a missing currency becomes 'PHP'.
        _sqlString = "select customerName as customerName, " _
                   & "       code, " _
                   & "       ifnull(paymentTerms,'') as paymentTerms, " _
                   & "       ifnull(currencyCode,'PHP') as currencyCode, " _
                   & "       ifnull(groupCode,'') as groupCode " _
                   & "From customer " _
                   & " where customerName like '%" + MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) + "%' " _
                   & "Order by customerName "
        _tempTable = _dbaseModel.GetSQLQuery(_sqlString, Session("dbName"))
        gvCustomerList.DataSource = _tempTable
        gvCustomerList.DataBind()
        ' Registered after binding so the client shows the customer popup once this postback's
        ' response loads.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Popup",
                                          "ShowSearchCustomer();", True)
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ValidateFilters()
    End Sub

    ''' <summary>
    ''' Resetting the combos to "All" makes PopulateList skip those filters, so the full list
    ''' returns.
    ''' </summary>
    Protected Sub btnClearFilter_Click(sender As Object, e As EventArgs) Handles btnClearFilter.Click
        txtFromDate.Text = ""
        txtToDate.Text = ""
        cboDocType.Text = "All"
        cboStatus.Text = "All"

        ValidateFilters()
    End Sub

    Sub ValidateFilters()
        Dim dateFrom As String = txtFromDate.Text
        Dim dateTo As String = txtToDate.Text
        Dim docType As String = cboDocType.Text
        Dim status As String = cboStatus.Text

        ' With only one date filled, a message is shown and the grid is left as it was; both or
        ' neither proceed.
        If txtFromDate.Text <> "" And txtToDate.Text = "" Then
            ShowPopupMessage("Please complete date Range.", "Missing Date To")
            Exit Sub
        ElseIf txtFromDate.Text = "" And txtToDate.Text <> "" Then
            ShowPopupMessage("Please complete date Range.", "Missing Date From")
            Exit Sub
        End If

        PopulateList(dateFrom, dateTo, docType, status)
    End Sub

    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ' Calls the client-side AlertMessage function, heading first, then message.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Alert", "AlertMessage('" + messageHeading + "', '" + message + "');", True)
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' PageIndex is set before the rebind so DataBind shows the requested page.
        gvList.PageIndex = e.NewPageIndex
        ValidateFilters()
    End Sub

    Protected Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        ' The current filters are saved to Session before the script opens GRPOReport.aspx.
        Session("dtFrom") = txtFromDate.Text
        Session("dtTo") = txtToDate.Text
        Session("docType") = cboDocType.Text
        Session("status") = cboStatus.Text

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Popup", "window.open('../GRPOReport.aspx')", True)
        ' Rebinding keeps the grid filled after the print postback.
        PopulateList(txtFromDate.Text, txtToDate.Text, cboDocType.Text, cboStatus.Text)
    End Sub
End Class
