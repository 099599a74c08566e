' Web Forms page that lists delivery transactions, optionally filtered by a date range, with a
' customer search popup and a print action. Init checks the login session and fills the master
' page labels, and Load binds the list on the first request. Search, clear and paging postbacks
' all go through ValidateFilters, which calls PopulateList only when both dates are filled or both
' are empty. Printing stores the range in session and opens the report page.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports MySql.Data.MySqlClient

Public Class DeliveryListRForm
    Inherits System.Web.UI.Page
    Private Sub DeliveryListRForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("DeliveryListRForm")
    End Sub
    Public Sub InitiatePageDisplay(mTitle As String)
        ' With no user code in session, the user is sent to the login page; this single-argument
        ' Redirect ends the response, so the labels below are not filled.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblControl As New Label
        lblControl = CType(Page.Master.FindControl("lblName"), Label)
        lblControl.Text = Session("usernm")

        lblControl = CType(Page.Master.FindControl("lblBranch"), Label)
        lblControl.Text = Session("brnme")

        lblControl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblControl.Text = Session("departmentName")

        lblControl = CType(Page.Master.FindControl("lblModule"), Label)
        lblControl.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateList(txtFromDate.Text, txtToDate.Text)
        End If
    End Sub
    Sub PopulateList(dateFrom As String, dateTo As String)
        ' The subquery joins each delivery header to its lines and its customer. The outer GROUP
        ' BY then collapses them to one row per transno, with GROUP_CONCAT joining the lines'
        ' basedTransNo values by commas into SONo. For example, two lines based on 100 and 101
        ' give SONo "100,101".
        Dim oBase As New BasePage
        Dim dtaListing As New DataTable
        Dim sSQLcmd As String = ""

        sSQLcmd = "SELECT tbl.*, GROUP_CONCAT(basedTransNo) AS SONo FROM (SELECT A.transDate, A.drNo, B.transno, B.basedTransNo, B.qty, C.customername FROM deliveryh AS A " &
                        "LEFT JOIN deliveryl AS B ON A.transno=B.transno " &
                        "LEFT JOIN customer  As C On A.customercode=C.`code` " &
                        "WHERE delID IS NOT NULL "

        ' The date condition is added only when both bounds are present; a one-sided range is
        ' ignored and gives the full list.
        If dateFrom <> "" And dateTo <> "" Then
            sSQLcmd = sSQLcmd & "AND A.transDate BETWEEN '" & MySqlHelper.EscapeString(dateFrom) & "' AND '" & MySqlHelper.EscapeString(dateTo) & "' "
        End If

        sSQLcmd = sSQLcmd & ") tbl GROUP BY tbl.transno"

        dtaListing = oBase.GetSQLQuery(sSQLcmd, Session("dbName"))

        gvList.DataSource = dtaListing
        gvList.DataBind()
    End Sub
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dtaListing As New DataTable
        Dim oBase As New BasePage
        Dim sSQLcmd As String = ""

        ' Missing payment terms and group codes become empty strings, and a missing currency
        ' becomes 'PHP'. Names are matched anywhere with LIKE '%text%' on the trimmed search text
        ' and sorted by name.
        sSQLcmd = "select customerName as customerName, " & _
       "       code, " & _
       "       ifnull(paymentTerms,'') as paymentTerms, " & _
       "       ifnull(currencyCode,'PHP') as currencyCode, " & _
       "       ifnull(groupCode,'') as groupCode " & _
       "From customer " & _
       " where customerName like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' Order by customerName "

        dtaListing = oBase.GetSQLQuery(sSQLcmd, Session("dbName"))

        gvCustomerList.DataSource = dtaListing
        gvCustomerList.DataBind()

        ' The popup is re-shown after the postback so the user sees the search results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ValidateFilters()
    End Sub
    Protected Sub btnClearFilter_Click(sender As Object, e As EventArgs) Handles btnClearFilter.Click
        ' Both dates are emptied so ValidateFilters passes and reloads the unfiltered list.
        txtFromDate.Text = ""
        txtToDate.Text = ""

        ValidateFilters()
    End Sub
    ''' <summary>
    ''' If exactly one date is filled, an alert is shown and the grid keeps its current data;
    ''' otherwise PopulateList runs with both values.
    ''' </summary>
    Sub ValidateFilters()
        Dim dateFrom As String = txtFromDate.Text
        Dim dateTo As String = txtToDate.Text

        If Not txtFromDate.Text Is "" And txtToDate.Text = "" Then
            ShowPopupMessage("Please complete date Range.", "Missing Date To")
            Exit Sub
        End If
        If txtFromDate.Text = "" And Not txtToDate.Text Is "" Then
            ShowPopupMessage("Please complete date Range.", "Missing Date From")
            Exit Sub
        End If
        PopulateList(dateFrom, dateTo)
    End Sub
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' Calls the client-side AlertMessage with the heading first and the message second, each
        ' inside single quotes.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' GridView paging needs the data bound again, so the new index is set first and then the
        ' list is reloaded with the current filters.
        gvList.PageIndex = e.NewPageIndex

        ValidateFilters()
    End Sub
    Protected Sub btnPrint_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrint.Click
        ' The range is placed in the session keys vdtFrom and vdtTo before DeliveryReport.aspx
        ' opens in a new window.
        Session("vdtFrom") = txtFromDate.Text
        Session("vdtTo") = txtToDate.Text

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "window.open('../DeliveryReport.aspx')", True)

        ' The list is rebound here without ValidateFilters, so an incomplete range shows every
        ' delivery rather than an alert.
        PopulateList(txtFromDate.Text, txtToDate.Text)
    End Sub
End Class
