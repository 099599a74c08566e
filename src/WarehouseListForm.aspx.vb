Imports System.Web.UI
Imports System.Web.UI.WebControls
''' <summary>
''' Lists active warehouses in a grid, filtered by a search box, and passes the chosen warehouse
''' code to WarehouseForm.aspx through Session("code"). On Init it checks the login and fills the
''' master page's header labels. Every Load then rebuilds the grid from the database, and the search
''' button and paging run the same query again. Selecting a row stores its code, while the new
''' button stores an empty code, and both then redirect.
''' </summary>
Public Class WarehouseListForm
    Inherits System.Web.UI.Page

    Private Sub WarehouseListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Warehouse Setup")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the request here, so the label code below runs only for a user
        ' with a session user code.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label
        ' One Label variable is reused for all four header labels, so the master page must contain
        ' each named label.
        lblName = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")

        lblName = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = Session("brnme")

        lblName = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = Session("departmentName")

        lblName = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, _
            ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub

    Sub PopulateList()
        Dim basePage As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""
        ' Single quotes are doubled so the search text stays inside the SQL string literal, so
        ' O'Hara becomes O''Hara.
        Dim searchText As String = Trim(txtSearch.Text).Replace("\", "\\\\").Replace("'", "''")

        ' An empty search gives LIKE '%%', which matches every active warehouse.
        strSQL = "select warehouseCode,        warehouseName From warehouse Where isActive = 1 AND (warehouseCode LIKE '%" & searchText & "%'      OR warehouseName LIKE '%" & searchText & "%') "

        dt = basePage.GetSQLQuery(strSQL, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Add attributes to data row on mouseover
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            ' Add attributes to data row on mouseout
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The code is read from the row's second cell, so the grid's columns must keep the code at
        ' index 1.
        Dim code As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = code

        Response.Redirect("WarehouseForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        ' Clearing the code keeps an earlier selection from reaching the form opened for a new
        ' entry.
        Session("code") = ""
        Response.Redirect("WarehouseForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' The page index is set before rebinding so DataBind shows the requested page, which means
        ' Page_Load's earlier bind has already queried once on this postback.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub

End Class
