''' <summary>
''' Lists expense types from the session's database in a grid, filtered by a description search, and
''' passes the chosen code to ExpenseTypeForm.aspx through Session("code"). On Init it redirects to
''' the login page when no user code is in session, then fills the master page's header labels and
''' links. Load rebuilds the list on every request, and search and paging re-run the same query.
''' Selecting a row stores that row's code, while the new button stores an empty code.
''' </summary>
Public Class ExpenseTypeListForm
    Inherits System.Web.UI.Page

    Private Sub ExpenseTypeListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Expense Type List")
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)

        ' A missing user code sends the visitor to the login page, and Response.Redirect ends the
        ' request, so the master labels below are filled only for signed-in users.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")

        End If

        Dim label As New Label
        label = Page.Master.FindControl("lblName")
        label.Text = Session("usernm")
        label = Page.Master.FindControl("lblBranch")
        label.Text = Session("brnme")
        label = Page.Master.FindControl("lblDepartment")
        label.Text = Session("departmentName")
        label = Page.Master.FindControl("lblModule")
        label.Text = mTitle

        Dim lblLink As New LinkButton
        ' An empty title shows the change-password and logout links and hides the main-menu link.
        ' This page passes "Expense Type List", so only the main-menu link shows.
        If mTitle = "" Then
            lblLink = Page.Master.FindControl("MainMenuLink")
            lblLink.Visible = False
            lblLink = Page.Master.FindControl("ChangePasswordLink")
            lblLink.Visible = True
            lblLink = Page.Master.FindControl("LogoutLink")
            lblLink.Visible = True
        Else
            lblLink = Page.Master.FindControl("MainMenuLink")
            lblLink.Visible = True
            lblLink = Page.Master.FindControl("ChangePasswordLink")
            lblLink.Visible = False
            lblLink = Page.Master.FindControl("LogoutLink")
            lblLink.Visible = False
        End If


    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub
    Sub PopulateList()
        Dim dt As New DataTable
        Dim strSQLQuery As String = ""
        Dim baseFunc As New BasePage
        ' Backslashes are quadrupled and single quotes doubled before the text goes inside the
        ' LIKE pattern; an empty search gives '%%', which lists every expense type.
        Dim searchText As String = Trim(txtSearch.Text).Replace("\", "\\\\").Replace("'", "''")

        strSQLQuery = "select E.expCode," & _
                      "        E.expDesc," & _
                      "        (case ifnull(onhold,0) when '0' then 'No' else 'Yes' end) as onhold " & _
                      "From ExpenseType E " & _
                      "Where E.expDesc like '%" & searchText & "%' " & _
                      "Order by E.expDesc "

        dt = baseFunc.GetSQLQuery(strSQLQuery, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()
    End Sub
    Protected Sub gvList_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Only data rows get the hover colour, so header and footer rows keep their style.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim row As GridViewRow = gvList.SelectedRow
        ' The code is read from the second cell's rendered text, so the grid must keep the code
        ' column in that position.
        Dim ln = row.Cells(1).Text
        Session("code") = ln
        Response.Redirect("ExpenseTypeForm.aspx")
    End Sub
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        Session("code") = ""
        Response.Redirect("ExpenseTypeForm.aspx")
    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' Setting the new page index and then re-querying rebinds the grid at that page with the
        ' current search text.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
