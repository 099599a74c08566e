' Lists active units of measure in a paged grid, filtered by the search box, and sends the user to
' the unit edit page. Init checks the login and fills the master page's header labels. Load,
' search clicks and page changes all rebind the grid through PopulateList. Row selection and the
' new button pass either the chosen code or an empty one to the edit page through Session("code").
Imports System.Data
Imports MySql.Data.MySqlClient
Imports QCore
Imports System.Web.UI.WebControls.GridView
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class UoMListForm
    Inherits System.Web.UI.Page

    Private Sub UoMListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Unit of Measure List")
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the request, so a session without a user code never reaches the
        ' master label lookups.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lbl As New Label
        lbl = Page.Master.FindControl("lblName")
        lbl.Text = CStr(Session("usernm"))
        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = CStr(Session("brnme"))
        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = CStr(Session("departmentName"))
        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        PopulateList()
    End Sub
    Sub PopulateList()
        Dim d As New BasePage
        Dim dt As New DataTable
        Dim mySQL As String = ""
        ' Unlike the customer list, the filter is always applied here. An empty search produces
        ' LIKE '%%', which matches every non-null code or name. The columns are aliased to code
        ' and Name, and no sort order is given.
        mySQL = "select UoMCode as code, " & _
                "      UoMName as Name " & _
                "From UoM Where isActive = 1 AND " & _
                "(UoMCode LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " & _
                "     OR UoMName LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%') "
        dt = d.GetSQLQuery(mySQL, Session("dbName"))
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
        ' The second cell holds the code, so the grid's column order must keep it in that
        ' position.
        Dim code As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = code
        Response.Redirect("UoMForm.aspx")
    End Sub
    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        Session("code") = ""
        Response.Redirect("UoMForm.aspx")
    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' PopulateList runs again after PageIndex changes so that the grid binds the rows of the
        ' newly chosen page.
        gvList.PageIndex = e.NewPageIndex
        Call PopulateList()
    End Sub
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Call PopulateList()
    End Sub

End Class
