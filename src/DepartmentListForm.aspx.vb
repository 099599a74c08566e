' Shows active departments in a grid, filtered by the search box, and opens the department form
' for a chosen or new entry. Init checks for a login session and fills the master page labels.
' Every Load rebuilds the query from the search text and rebinds the grid, and paging and search
' handlers rebind it again. Selecting a row stores its code in Session("code"), while the new
' button stores an empty string before redirecting.
Imports MySql.Data.MySqlClient

Public Class DepartmentListForm
    Inherits System.Web.UI.Page

    Private Sub DepartmentListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Depatment List")
    End Sub

    Public Sub InitiatePageDisplay(mTitle As String)

        ' Response.Redirect ends the request here, so the label lookups below run only when a user
        ' code is in the session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As Label = New Label
        ' FindControl returns Nothing if the master lacks this label, and setting Text would then
        ' throw.
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")

        lblName = Page.Master.FindControl("lblBranch")
        lblName.Text = Session("brnme")

        lblName = Page.Master.FindControl("lblDepartment")
        lblName.Text = Session("departmentName")

        lblName = Page.Master.FindControl("lblModule")
        lblName.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'Put user code to initialize the page here
        PopulateList()
    End Sub

    Sub PopulateList()
        Dim db As New BasePage
        Dim mTable As New DataTable
        Dim sqlstring As String = ""

        ' Trimmed search text goes into both LIKE patterns, so an empty box gives '%%' and lists
        ' every active department.
        sqlstring = "select DepartmentCode, " & _
                    "       DepartmentName " & _
                    "From Department " & _
                    "Where isActive = 1 AND (DepartmentCode LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " & _
                    "     OR DepartmentName LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%') "

        mTable = db.GetSQLQuery(sqlstring, Session("dbName"))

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

        ' The code comes from the second cell, so reordering grid columns changes what is stored.
        Dim CustomerNo As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = CustomerNo
        Response.Redirect("DepartmentForm.aspx")

    End Sub


    Protected Sub btnNewBranch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNewBranch.Click
        Session("code") = ""
        Response.Redirect("DepartmentForm.aspx")
    End Sub


    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' The new page index is set before rebinding so the grid shows the requested page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
