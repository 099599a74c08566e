' Lists service calls joined with their assignee, customer, equipment card and itinerary job
' order, and passes the chosen call id to the service call form through session state. On init,
' the master page labels are filled, and a missing user code redirects to login. Each load clears
' the call id, and the grid is filled on the first request. Filtering uses either a date range
' from the filter button or free text from the search button, never both at once. The
' include-closed checkbox decides which status is left out.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class ServiceCallListForm
    Inherits System.Web.UI.Page

    Private Sub ServiceCallListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("Service Call List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A missing user code redirects to login before the master labels, which must all exist,
        ' are read.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim nlblUserName As New Label
        Dim nlblBranchName As Label
        Dim nlblDepartment As Label
        Dim nlblModule As Label

        nlblUserName = CType(Page.Master.FindControl("lblName"), Label)
        nlblUserName.Text = Session("usernm")
        nlblBranchName = CType(Page.Master.FindControl("lblBranch"), Label)
        nlblBranchName.Text = Session("brnme")
        nlblDepartment = CType(Page.Master.FindControl("lblDepartment"), Label)
        nlblDepartment.Text = Session("departmentName")
        nlblModule = CType(Page.Master.FindControl("lblModule"), Label)
        nlblModule.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This is cleared on every request, so only the selection handler's value reaches the
        ' form.
        Session("callID") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            Call PopulateList()
        End If
    End Sub

    Public Sub PopulateList(Optional ByVal datefrom As String = "", Optional ByVal dateto As String = "")

        Dim BASE As New BasePage
        Dim dt As DataTable = New DataTable
        Dim str As String = ""
        Dim filters As String = ""
        Dim status As String = ""

        ' Both dates must parse for the range to apply, and in that case the search text is
        ' ignored. The start becomes 00:00:00 of its day and the end 23:59:59 of its day, so equal
        ' from and to dates cover that whole day. If either date fails to parse, the text search
        ' is used instead.
        If IsDate(datefrom) And IsDate(dateto) Then
            filters = " AND (sc.dtadded between '" + Format(CDate(datefrom), "yyyy-MM-dd 00:00:00") + "' and '" + Format(CDate(dateto), "yyyy-MM-dd 23:59:59") + "') "
        Else
            If Trim(txtSearch.Text) <> "" Then
                Dim search As String = MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\"))
                ' The filter begins with AND because the status condition always opens the WHERE
                ' clause. The escaped text is matched anywhere in the call id, customer name,
                ' ship-to address or assignee name.
                filters = " AND (sc.callID like '%" + search + "%' " + _
                                " OR " + _
                                " sc.customerName like '%" + search + "%' " + _
                                " OR " + _
                                " c.U_ShipToAddress like '%" + search + "%' " + _
                                " OR " + _
                                " u.usernm like '%" + search + "%' )"
            End If
        End If

        ' When checked, only status 3 is excluded, so closed calls with status 2 are shown. When
        ' unchecked, closed calls are hidden and status 3 rows remain.
        If chkIncClosed.Checked Then
            status = "sc.status<>'3' "
        Else
            status = "sc.status<>'2'"
        End If

        ' Codes 0, 1 and 2 display as Open, Pending and Closed, and any other code gives a null
        ' status. The left joins can repeat a call; for example, two itinerary rows for one call
        ' give two rows. The GROUP BY on customer, serial, item and time added folds such repeats
        ' into one row, listed newest first, with at most 1000 rows.
        str = "SELECT sc.callID, sc.customerName, sc.customerAddress as serviceLocation, u.usernm As assignedTo, sc.subject As serviceSubject, sc.dtadded as datetimeAssigned, stl.joborderNo, " + _
            "(case sc.`status` when 0 then 'Open' " + _
                                 " when 1 then 'Pending'" + _
                                 " when 2 then 'Closed'" + _
                                 " end) as `status` " + _
              "From ServiceCall sc " + _
            "LEFT JOIN users u " + _
            "on  sc.assignee=u.userid " + _
            "LEFT JOIN equipmentcard q " + _
            "on sc.customercode=q.customercode and sc.internalsn=q.internalsn and sc.itemcode=q.itemcode " + _
            "LEFT JOIN  customer c " + _
            "on sc.customercode=c.`code` " + _
            "LEFT JOIN  serviceiteneraryl stl " + _
            "on sc.callID=stl.callID " + _
            "WHERE " + status + filters + " group by sc.customercode, sc.internalsn, sc.itemcode, sc.dtadded  Order By sc.dtAdded DESC Limit 1000"

        dt = BASE.GetSQLQuery(str, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then

            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"

            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"

        End If

    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The text of the selected row's first cell is taken as the call id.
        Dim callID As String = gvList.SelectedRow.Cells(0).Text
        Session("callID") = callID
        Response.Redirect("ServiceCallForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As System.EventArgs) Handles btnNewBranch.Click
        ' This clears the call id and the serial, item and business partner values held in
        ' session, so none of them carries over into the form.
        Session("callID") = ""
        Session("sSerialNo") = ""
        Session("sItemCode") = ""
        Session("sItemName") = ""
        Session("sBpCode") = ""
        Session("sBpName") = ""
        Response.Redirect("ServiceCallForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The index is set before the requery so that the rebind shows the chosen page of the same
        ' filtered set.
        gvList.PageIndex = e.NewPageIndex
        ' Called with the date boxes, so a page change keeps the search text, checkbox and the
        ' date range.
        Call PopulateList(txtDateFrom.Text, txtDateTo.Text)
    End Sub

    Private Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        ' Both box values are passed as typed; if either is not a date, the range is dropped and
        ' the text search applies.
        Call PopulateList(txtDateFrom.Text, txtDateTo.Text)
    End Sub

    Private Sub btnClearFilter_Click(sender As Object, e As EventArgs) Handles btnClearFilter.Click
        ' With the boxes emptied, PopulateList falls back to the text search and status filter.
        txtDateFrom.Text = ""
        txtDateTo.Text = ""
        Call PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' The dates are cleared first because a valid range would otherwise take precedence over
        ' the search text.
        txtDateFrom.Text = ""
        txtDateTo.Text = ""
        Call PopulateList()
    End Sub
End Class
