' Lists the current branch's purchase requests that are not closed, with requester and department
' names and a free-text search. A selected or new request is opened in the request form through
' session state. The search text is saved in session when a row is chosen and restored once by the
' next list query. Init fills the master header from the session and redirects users without a
' user code to login. Load clears the transaction keys and queries only on the first request;
' paging runs the query again.
Imports System.Data
Imports System.Web.UI.WebControls
Public Class PurchaseRequestListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise formats with the session's quantity
    ''' format string.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
    End Function
    Private Sub PurchaseRequestListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Purchase Request List")
    End Sub
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Runs in Init, ahead of Load, so an unsigned session is redirected before any query; all
        ' four master page labels must exist.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblTitle As New Label
        lblTitle = Page.Master.FindControl("lblName")
        lblTitle.Text = Session("usernm")

        lblTitle = Page.Master.FindControl("lblBranch")
        lblTitle.Text = Session("brnme")

        lblTitle = Page.Master.FindControl("lblDepartment")
        lblTitle.Text = Session("departmentName")

        lblTitle = Page.Master.FindControl("lblModule")
        lblTitle.Text = mTitle

    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Cleared on each request; the selection handler, which runs after Load, sets the number
        ' again before leaving.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then

            PopulateList()

        End If

    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value stays within its quoted literal, e.g.
    ''' ab'c becomes ab''c; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As Object) As String
        Dim text As String = Convert.ToString(value)
        Return text.Replace("\", "\\").Replace("'", "''")
    End Function

    Sub PopulateList()

        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""

        ' A search saved on row selection is put back once and then cleared, so later postbacks
        ' keep the box's current text.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If

        Dim search As String = EscapeSql(txtSearch.Text.Replace("\", "\\"))

        ' Both joins are left joins, so requests with no matching user or department still appear
        ' with empty names; the search text is tried against department, user name, number and
        ' document type, and an empty box matches any non-null value.
        sql = "select p.transno,  " & _
            "       date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
            "       ifnull(p.doctype,'') as doctype, " & _
            "       ifnull(u.usernm,'') as usernm, " & _
            "       ifnull(d.departmentname,'') as departmentname " & _
            "From purchaseRequesth p " & _
            "Left Join Users u on p.usercode = u.usercd " & _
            "Left Join department d on p.department = d.departmentcode " & _
            "Where p.brcode='" & EscapeSql(Session("brcode")) & "'" & _
            "   and p.`status` <> 'Closed'" & _
            "   AND (d.departmentname like '%" & search & "%' OR u.usernm like '%" & search & "%' OR p.transno like '%" & search & "%' OR p.doctype like '%" & search & "%' ) " & _
            "Order by p.dtAdded desc "


        dt = bp.GetSQLQuery(sql, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then

            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If

    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged

        ' The second grid cell must hold the transaction number, so the grid markup's column order
        ' has to keep it there.
        Dim transno As String = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = transno
        ' Stored so PopulateList can restore the filter when the user comes back.
        Session("Searchcode") = txtSearch.Text

        Response.Redirect("PurchaseRequestForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        Session("transNo") = ""
        Response.Redirect("PurchaseRequestForm.aspx")

    End Sub

    ''' <summary>
    ''' The data source is not kept between postbacks, so the new page is shown by running the query
    ''' again; the index is also stored under pagesession.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        Session("pagesession") = e.NewPageIndex
        PopulateList()
    End Sub

End Class
