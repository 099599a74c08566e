' Lists every branch in a paged grid and passes the chosen branch to BranchForm.aspx through
' Session("code"). Init checks the login and fills the master page labels, as the other pages do.
' Load rebinds the grid on every request. The New Branch button clears the code, so BranchForm
' opens blank and saves with an insert.
Imports System.Web.UI.WebControls

Public Class BranchListForm
    Inherits System.Web.UI.Page

    Private Sub BranchListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Branch List")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A missing user code sends the visitor to the login page before any label is read.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label()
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
        'PopulateList
        PopulateList()
    End Sub

    Sub PopulateList()
        Dim BP As New BasePage()
        Dim dt As New DataTable()
        Dim sql As String = ""

        ' No filter is applied, so all branches are listed, including any marked inactive.
        sql = "select brCode, " & _
           "       brNme, " & _
           "       Type From branch "
        dt = BP.GetSQLQuery(sql, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Only data rows get the hover highlight; header and footer rows keep their style.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The second cell is taken as brCode, the key BranchForm uses to load the record
        ' read-only.
        Dim cd As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = cd
        Response.Redirect("BranchForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        ' An empty code makes BranchForm.LoadData clear and enable its fields.
        Session("code") = ""
        Response.Redirect("BranchForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' The data source is not kept across postbacks, so the grid is requeried after the page
        ' index changes.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

End Class
