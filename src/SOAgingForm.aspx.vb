' Builds an aging list of open sales orders and of open or paid reserve invoices, placing each
' document number in one of five age columns by the days since its document date, with an optional
' date range and customer filter. Init fills the master page's header labels from session values
' and sends users without a session user code to the login page, and the first load lists
' everything unfiltered. The customer search fills a popup grid, and picking a row stores the code
' in a label that later queries read as the customer filter. Search, clear and paging all go
' through ValidateFilters, which decides which filters reach PopulateList.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class SOAgingForm
    Inherits System.Web.UI.Page

    Private Sub SOAgingForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("SO Aging Form")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)

        ' Response.Redirect ends the response by default, so the label assignments below only run
        ' for users with a session user code.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' FindControl returns Nothing when the master page lacks a control of that ID, and setting
        ' Text on it would then throw.
        Dim labelDisplay As New Label
        labelDisplay = CType(Page.Master.FindControl("lblName"), Label)
        labelDisplay.Text = CType(Session("usernm"), String)

        labelDisplay = CType(Page.Master.FindControl("lblBranch"), Label)
        labelDisplay.Text = CType(Session("brnme"), String)

        labelDisplay = CType(Page.Master.FindControl("lblDepartment"), Label)
        labelDisplay.Text = CType(Session("departmentName"), String)

        labelDisplay = CType(Page.Master.FindControl("lblModule"), Label)
        labelDisplay.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' On the first request the text boxes and the customer label are empty, so this lists
        ' every qualifying document; later requests rebuild the list only through the button and
        ' paging handlers.
        If Not IsPostBack Then
            Call PopulateList(txtFromDate.Text, txtToDate.Text, lblCustomerCode.Text)
        End If
    End Sub

    Public Sub PopulateList(ByVal dateFrom As String, dateTo As String, ByVal customercd As String)
        Dim [myBase] As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""
        ' Each bucket column holds transno only when the age falls in its range and an empty
        ' string otherwise, so a row shows its number in exactly one column; a document dated 45
        ' days ago fails the first CASE (45 > 30) and lands in '31-60'.
        sql = "(SELECT 'Sales Order' AS Documents, " & _
               "       soh.customercode As Customer_Code, " & _
               "       cust.customername AS Customer_Name, " & _
               "       soh.`status` AS Document_Status, " & _
               "       DATE_FORMAT(soh.transDate, '%M %d, %Y') AS Posting_Date, " & _
               "       DATE_FORMAT(soh.documentDate, '%M %d, %Y') AS Document_Date, " & _
               "       DATE_FORMAT(soh.deliveryDate, '%M %d, %Y') As Delivery_Date, " & _
               "       soh.customerRefNo AS Customer_RefNumber, " & _
               "       CASE WHEN FLOOR(TIMESTAMPDIFF(DAY, soh.documentDate, NOW())) <= 30 THEN transno ELSE '' END AS '0-30', " & _
               "       CASE WHEN FLOOR(TIMESTAMPDIFF(DAY, soh.documentDate, NOW())) >= 31 " & _
               "             AND FLOOR(TIMESTAMPDIFF(DAY, soh.documentDate, NOW())) <= 60 THEN transno ELSE '' END AS '31-60', " & _
               "       CASE WHEN FLOOR(TIMESTAMPDIFF(DAY, soh.documentDate, NOW())) >= 61 " & _
               "       	   AND FLOOR(TIMESTAMPDIFF(DAY, soh.documentDate, NOW())) <= 90 THEN transno ELSE '' END AS '61-90', " & _
               "       CASE WHEN FLOOR(TIMESTAMPDIFF(DAY, soh.documentDate, NOW())) >= 91 " & _
               "       	   AND FLOOR(TIMESTAMPDIFF(DAY, soh.documentDate, NOW())) <= 120 THEN transno ELSE '' END AS '91-120', " & _
               "       CASE WHEN FLOOR(TIMESTAMPDIFF(DAY, soh.documentDate, NOW())) >= 121 THEN transno ELSE '' END AS '121+' " & _
               "FROM salesorderh soh " & _
               "LEFT JOIN customer cust ON soh.customercode = cust.`code` " & _
               "WHERE (soh.`status` = 'Open') "
        ' The date filter applies only when both ends are given, both bounds are inclusive, and
        ' comparing yyyy/mm/dd strings keeps string order the same as date order.
        If dateFrom <> "" And dateTo <> "" Then
            sql = sql & "AND DATE_FORMAT(soh.documentDate, '%Y/%m/%d') >= DATE_FORMAT('" & MySqlHelper.EscapeString(dateFrom) & "', '%Y/%m/%d') " & _
                        "AND DATE_FORMAT(soh.documentDate, '%Y/%m/%d') <= DATE_FORMAT('" & MySqlHelper.EscapeString(dateTo) & "', '%Y/%m/%d') "
        End If
        If customercd <> "" Then
            sql = sql & "AND soh.customercode = '" & MySqlHelper.EscapeString(customercd) & "' "
        End If

        ' UNION takes column names from the first SELECT, so invoice rows still appear under
        ' Documents, and because it is not UNION ALL, rows identical in every column are kept
        ' once.
        sql = sql & ")" & _
                    "UNION" & _
                    " (SELECT 'Reserve Invoice' AS Document, " & _
                    "		  invh.customercode AS Customer_Code, " & _
                    "		  cust.customername AS Customer_Name, " & _
                    "		  invh.`status` AS Document_Status, " & _
                    "       DATE_FORMAT(invh.transDate, '%M %d, %Y') AS Posting_Date, " & _
                    "       DATE_FORMAT(invh.documentDate, '%M %d, %Y') AS Document_Date, " & _
                    "       DATE_FORMAT(invh.deliveryDate, '%M %d, %Y') As Delivery_Date, " & _
                    "		  invh.customerRefNo AS Customer_RefNumber, " & _
                    "		  CASE WHEN FLOOR(TIMESTAMPDIFF(DAY, invh.documentDate, NOW())) <= 30 THEN transno ELSE '' END AS '0-30', " & _
                    "		  CASE WHEN FLOOR(TIMESTAMPDIFF(DAY, invh.documentDate, NOW())) >= 31 " & _
                    "		  		AND FLOOR(TIMESTAMPDIFF(DAY, invh.documentDate, NOW())) <= 60 THEN transno ELSE '' END AS '31-60', " & _
                    "		  CASE WHEN FLOOR(TIMESTAMPDIFF(DAY, invh.documentDate, NOW())) >= 61 " & _
                    "		  		AND FLOOR(TIMESTAMPDIFF(DAY, invh.documentDate, NOW())) <= 90 THEN transno ELSE '' END AS '61-90', " & _
                    "		  CASE WHEN FLOOR(TIMESTAMPDIFF(DAY, invh.documentDate, NOW())) >= 91 " & _
                    "		  		AND FLOOR(TIMESTAMPDIFF(DAY, invh.documentDate, NOW())) <= 120 THEN transno ELSE '' END AS '91-120', " & _
                    "		  CASE WHEN FLOOR(TIMESTAMPDIFF(DAY, invh.documentDate, NOW())) >= 121 THEN transno ELSE '' END AS '121+' " & _
                    "FROM invoiceh invh " & _
                    "LEFT JOIN customer cust ON invh.customercode = cust.`code` " & _
                    "WHERE (invh.`status` = 'Open' OR invh.`status` = 'Paid') "

        ' The filters are repeated because each SELECT in the union needs its own WHERE clause.
        If dateFrom <> "" And dateTo <> "" Then
            sql = sql & "And DATE_FORMAT(invh.documentDate, '%Y/%m/%d') >= DATE_FORMAT('" & MySqlHelper.EscapeString(dateFrom) & "', '%Y/%m/%d') " & _
                        "AND DATE_FORMAT(invh.documentDate, '%Y/%m/%d') <= DATE_FORMAT('" & MySqlHelper.EscapeString(dateTo) & "', '%Y/%m/%d') "
        End If
        If customercd <> "" Then
            sql = sql & "AND invh.customercode = '" & MySqlHelper.EscapeString(customercd) & "' "
        End If

        sql = sql & ")"

        ' The query runs against the database named in the session, and the result replaces
        ' whatever gvList showed before.
        dt = [myBase].GetSQLQuery(sql, CType(Session("dbName"), String))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim customerCode As String
        Dim customerName As String


        ' The code is read from the first cell and the name from the second, so any change to the
        ' grid's column order must be mirrored here.
        customerCode = gvCustomerList.SelectedRow.Cells(0).Text
        customerName = gvCustomerList.SelectedRow.Cells(1).Text

        ' The code goes into the label because ValidateFilters reads the customer filter from
        ' lblCustomerCode, while txtSearch only shows the name and decides whether that code is
        ' used.
        lblCustomerCode.Text = customerCode
        txtSearch.Text = customerName


        ' Closes the customer popup on the client once the postback returns.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim [myBase] As New BasePage
        Dim Vendorsql As String = ""
        ' In a LIKE pattern a backslash is the escape character, so it is doubled before the
        ' string is escaped, letting a typed backslash match a literal one.
        Vendorsql = "select customerName as customerName, " & _
                    "       code, " & _
                    "       ifnull(paymentTerms,'') as paymentTerms, " & _
                    "       ifnull(currencyCode,'PHP') as currencyCode, " & _
                    "       ifnull(groupCode,'') as groupCode " & _
                    "From customer  where customerName like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' Order by customerName "
        dt = [myBase].GetSQLQuery(Vendorsql, CType(Session("dbName"), String))

        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()

        ' Reopens the popup so the user can pick from the fresh results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Call ValidateFilters()
    End Sub

    Protected Sub btnClearFilter_Click(sender As Object, e As EventArgs) Handles btnClearFilter.Click
        ' With every field cleared, ValidateFilters takes its all-empty branch and lists all
        ' documents unfiltered.
        txtFromDate.Text = ""
        txtToDate.Text = ""
        txtSearch.Text = ""
        lblCustomerCode.Text = ""

        Call ValidateFilters()
    End Sub

    Public Sub ValidateFilters()
        Dim dateFrom As String = txtFromDate.Text
        Dim dateTo As String = txtToDate.Text
        Dim customercd As String = lblCustomerCode.Text

        ' For strings, comparing with Nothing in VB is the same as comparing with an empty string.
        ' A half-filled date range shows a message and skips the query. An empty customer name
        ' drops the stored code, so a stale label value is ignored. Any other case, such as a
        ' chosen customer and no dates, passes the label code and PopulateList applies only the
        ' filters that are non-empty.
        If (txtFromDate.Text <> Nothing) And (txtToDate.Text = "") Then
            Call ShowPopupMessage("Please complete date Range.", "Missing Date To")
            Exit Sub
        ElseIf (txtFromDate.Text = "") And (txtToDate.Text <> Nothing) Then
            Call ShowPopupMessage("Please complete date Range.", "Missing Date From")
            Exit Sub
        ElseIf (txtFromDate.Text <> Nothing) And (txtToDate.Text <> Nothing) And (txtSearch.Text = "") Then
            customercd = ""
            Call PopulateList(dateFrom, dateTo, customercd)
            Exit Sub
        ElseIf (txtFromDate.Text = "") And (txtToDate.Text = "") And (txtSearch.Text = "") Then
            customercd = ""
            Call PopulateList(dateFrom, dateTo, customercd)
            Exit Sub
        Else
            Call PopulateList(dateFrom, dateTo, customercd)
            Exit Sub
        End If
    End Sub

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' Registering a second block under the same "Alert" key in one request emits only the
        ' first one.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub

    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs)
        ' The new index is set before re-querying so the rebound grid opens on the requested page
        ' with the current filters; an incomplete date range skips the rebind.
        gvList.PageIndex = e.NewPageIndex
        Call ValidateFilters()
    End Sub
End Class
