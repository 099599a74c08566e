' Shows active cost centers with their dimension description in a grid, filtered by search text,
' and sends the user to the cost center edit page. Init fills the master page's header labels from
' session values, or redirects to login when no user code is in session. Every load re-queries and
' rebinds the grid, and search and paging query again. Selecting a row or pressing New puts a code
' in Session("prcCode") before redirecting.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class CostCenterListForm
    Inherits System.Web.UI.Page

    Private Sub CostCenterListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Cost Center List")
    End Sub

    Sub InitiatePageDisplay(mTitle As String)
        ' Response.Redirect ends the request by default, so the label code below does not run for
        ' anonymous visitors.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")
        Dim lbl As Label = New Label()
        lbl = Me.Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")

        lbl = Me.Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")

        lbl = Me.Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")

        lbl = Me.Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub

    Sub PopulateList()
        Dim dtbl As New DataTable()
        Dim bp As New BasePage()
        Dim sqlstring As String = ""
        ' Backslashes are doubled before escaping so that a typed backslash is matched literally
        ' by LIKE: "a\b" becomes "a\\b", then "a\\\\b" in SQL, which reads as a\\b and matches
        ' a\b.
        Dim searchText As String = MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\"))

        ' The left join keeps cost centers that have no dimension. An empty search gives LIKE
        ' '%%', which matches every row with a non-null code.
        sqlstring = "select c.prcCode, " &
                    "       c.prcName, " &
                    "       c.ccTypeCode, " &
                    "       d.DimDesc, " &
                    "       c.locked" &
                    " From costcenter c" &
                    " Left Join dimension d" &
                    " on c.dimcode=d.dimCode" &
                    " Where c.isactive = 1" &
                    " AND (c.prcCode LIKE '%" & searchText & "%' " &
                    "     OR c.prcName LIKE '%" & searchText & "%' " &
                    "     OR c.ccTypeCode LIKE '%" & searchText & "%' " &
                    "     OR d.DimDesc LIKE '%" & searchText & "%') "

        dtbl = bp.GetSQLQuery(sqlstring, Session("dbName"))
        gvList.DataSource = dtbl
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' Cells(1) is the grid's second column, and its rendered text becomes the code the edit
        ' page receives.
        Dim strpos As String = Me.gvList.SelectedRow.Cells(1).Text
        Session("prcCode") = strpos
        Response.Redirect("CostCenterForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' An empty code marks the edit page visit as a new entry, not a selected one.
        Session("prcCode") = ""
        Response.Redirect("CostCenterForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' Page_Load bound the old page before this event, so the grid is bound again after
        ' PageIndex changes.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
