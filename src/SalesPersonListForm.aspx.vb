' Searches sales people by name and lists them in a paged grid, passing the chosen code to
' SalesPersonForm through Session("code"). A selected row stores its code and New stores an empty
' string before redirecting. The grid is rebuilt from the search box on every request, so paging
' and searching both apply the current text.
Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Public Class SalesPersonListForm
    Inherits System.Web.UI.Page
    Private Sub SalesPersonListForm_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Sales Person Setup")
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Redirect ends the response, so without a user code in the session nothing else on the
        ' page runs.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")
        Dim lbl As New Label
        lbl = Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")
        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")
        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")
        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub
    Sub PopulateList()
        Dim mTable As New DataTable
        Dim mSQLQuery As String = ""
        Dim objBase As New BasePage

        ' The left join keeps sales people with no matching branch, and ifnull shows their branch
        ' as empty. GROUP BY sempcd gives one row per code. Backslashes are doubled before
        ' escaping because backslash is the LIKE escape character: typing a\b becomes a\\b, then
        ' a\\\\b in the SQL text, which LIKE reads as a pattern matching a literal a\b.
        mSQLQuery = "select S.sempcd,        S.sempnm,        ifnull(B.brnme,'') as brnme,        S.inactive From salesemp S Left Join Branch B on S.brcode=B.brcode Where S.sempnm like '%" & MySqlHelper.EscapeString(Trim(Me.txtSearch.Text).Replace("\", "\\")) & "%' GROUP BY S.sempcd Order by S.sempnm "
        mTable = objBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        gvList.DataSource = mTable
        gvList.DataBind()
    End Sub
    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The text of the selected row's second cell is used as the sales person code for
        ' SalesPersonForm.
        Dim index As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = index
        Response.Redirect("SalesPersonForm.aspx")
    End Sub
    Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNewBranch.Click
        ' An empty code tells SalesPersonForm to start a new record.
        Session("code") = ""
        Response.Redirect("SalesPersonForm.aspx")
    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new page index is set first, and the rebind then shows that page of the same
        ' filtered results.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        ' Rebinds with the text now in the search box; the rebind made during Load used the same
        ' posted text.
        PopulateList()
    End Sub
End Class
