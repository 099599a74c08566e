' Lists active colors in a paged grid and hands off to an edit page. On Init it requires a user
' code in session and fills the master page's labels and links. On every Load it re-queries and
' rebinds the grid. Selecting a row or clicking New stores a code in Session("code") and redirects
' to ColorForm.aspx.
Option Explicit On

Imports System.Data
Imports System.Web.UI.WebControls

Public Class ColorListForm
    Inherits System.Web.UI.Page
    Private Sub ColorListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Color List")
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' With no user code in session the visitor is sent to login. A one-argument Redirect ends
        ' the response, so the label filling below is not reached.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblForUser As New Label
        lblForUser = Page.Master.FindControl("lblName")
        lblForUser.Text = CStr(Session("usernm"))

        lblForUser = Page.Master.FindControl("lblBranch")
        lblForUser.Text = CStr(Session("brnme"))

        lblForUser = Page.Master.FindControl("lblDepartment")
        lblForUser.Text = CStr(Session("departmentName"))

        lblForUser = Page.Master.FindControl("lblModule")
        lblForUser.Text = mTitle
        Dim linkForUser As New LinkButton
        ' An empty title shows the change-password and logout links and hides the main-menu link.
        ' Any other title, such as "Color List" here, does the reverse.
        If mTitle = "" Then
            linkForUser = Page.Master.FindControl("MainMenuLink")
            linkForUser.Visible = False
            linkForUser = Page.Master.FindControl("ChangePasswordLink")
            linkForUser.Visible = True
            linkForUser = Page.Master.FindControl("LogoutLink")
            linkForUser.Visible = True
        Else
            linkForUser = Page.Master.FindControl("MainMenuLink")
            linkForUser.Visible = True
            linkForUser = Page.Master.FindControl("ChangePasswordLink")
            linkForUser.Visible = False
            linkForUser = Page.Master.FindControl("LogoutLink")
            linkForUser.Visible = False
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call PopulateList()
    End Sub

    Sub PopulateList()
        Dim base As New BasePage
        Dim MyTable As New DataTable
        Dim sqlStr As String = ""
        sqlStr = "select code, " &
                 "       description, " &
                 "       Name From Color Where isActive = 1 "
        MyTable = base.GetSQLQuery(sqlStr, CStr(Session("dbName")))

        gvList.DataSource = MyTable
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Only data rows get hover highlighting, so header and pager rows keep their style.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim msg As String
        ' The second cell is taken as the color code, so this depends on the grid's column order.
        msg = gvList.SelectedRow.Cells(1).Text
        Session("code") = msg
        Response.Redirect("ColorForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' This overwrites any code left in session by an earlier row selection.
        Session("code") = ""
        Response.Redirect("ColorForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' Page_Load already bound the grid on this postback. Setting PageIndex and then rebinding
        ' is what shows the requested page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
End Class
