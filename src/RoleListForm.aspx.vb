Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Shows the active roles in a grid, filtered by the search box, and hands the chosen role code to
''' RoleForm.aspx through Session("code"). Init first sends users with no session login to the login
''' page, then fills the master page's header labels. Load rebinds the grid on every request,
''' including postbacks. Search and paging bind it again with the current text and page index.
''' Selecting a row or pressing the new button writes Session("code") before the redirect.
''' </summary>
Public Class RoleListForm
    Inherits System.Web.UI.Page

    Protected WithEvents txtSearch As Global.System.Web.UI.WebControls.TextBox

    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button

    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView

    Protected WithEvents btnNewBranch As Global.System.Web.UI.WebControls.Button

    Private Sub RoleListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Role List")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect with one argument ends the response, so the label code below runs only
        ' for logged-in users.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

        Dim searchPanel As New Label
        ' Each of these labels must exist on the master page, since the result of FindControl is
        ' used without a check.
        searchPanel = Page.Master.FindControl("lblName")
        searchPanel.Text = Session("usernm")
        searchPanel = Page.Master.FindControl("lblBranch")
        searchPanel.Text = Session("brnme")
        searchPanel = Page.Master.FindControl("lblDepartment")
        searchPanel.Text = Session("departmentName")
        searchPanel = Page.Master.FindControl("lblModule")
        searchPanel.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub
    Sub PopulateList()
        Dim iBase As New BasePage
        Dim dt As New DataTable
        Dim sql = ""
        ' A backslash is escaped for LIKE, so that it matches itself.
        Dim searchText As String = Replace(Trim(txtSearch.Text), "\", "\\")

        ' An empty search gives the pattern "%%", so every active role is listed. Typing "ad"
        ' gives "%ad%", which matches a roleName such as "Admin" or any roleID containing "ad".
        sql = "select roleID, " & _
              "       roleName " & _
              "From Roles " & _
              "Where isActive = 1 " & _
              "AND (roleID LIKE @search " & _
              "     OR roleName LIKE @search) "
        Dim cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, iBase.GetConnection(Session("dbName")))
        cmd.Parameters.AddWithValue("@search", "%" & searchText & "%")
        Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter(cmd)
        da.Fill(dt)
        da.Dispose()
        cmd.Dispose()
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim selectedRow As GridViewRow = gvList.SelectedRow
        ' Cells(1) is the grid's second column, so reordering the grid's columns changes which
        ' value is stored.
        Dim code = selectedRow.Cells(1).Text

        Session("code") = code
        Response.Redirect("RoleForm.aspx")

    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        ' Clears any previously selected code before RoleForm opens.
        Session("code") = ""
        Response.Redirect("RoleForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The page index is set first so the rebind shows the requested page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
