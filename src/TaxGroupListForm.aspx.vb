''' <summary>
''' Lists active tax groups in a grid, filtered by the search box, and sends the user to
''' TaxGroupForm.aspx to open or add one. Init checks that a user is in session and fills the master
''' page labels. Load, Search and paging all rebuild the grid through the same filtered query.
''' Choosing a row, or clicking New, passes a code through Session("code") before redirecting.
''' </summary>
Public Class TaxGroupListForm
    Inherits System.Web.UI.Page

    Private Sub TaxGroupListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Tax Group List")
    End Sub

    Sub InitiatePageDisplay(mTitle As String)
        ' With no user code in session, the redirect ends the request before the master page
        ' labels are read or set.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label
        lblName = CType(Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")

        Dim lblBranch As Label
        lblBranch = CType(Page.Master.FindControl("lblBranch"), Label)
        lblBranch.Text = Session("brnme")

        Dim lblDepartment As Label
        lblDepartment = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblDepartment.Text = Session("departmentName")


        Dim lblheader As Label
        lblheader = CType(Page.Master.FindControl("lblModule"), Label)
        lblheader.Text = mTitle

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub

    Sub PopulateList()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sqlstring = ""
        ' The trimmed search text has its backslashes doubled and is escaped, then placed in all
        ' three LIKE patterns; an empty box gives '%%', which lists every active row. Category 'I'
        ' shows as Input, 'O' as Output, and anything else as blank.
        sqlstring = "select code, " & _
                    "       Name, " & _
                    "       (Case category when 'I' then 'Input' when 'O' then 'Output' else '' end) as category, " & _
                    "       format(rate,2) as rate, " & _
                    "       account From TaxGroup Where isActive = 1 AND (code LIKE '%" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " & _
                    "     OR Name LIKE '%" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " & _
                    "     OR account LIKE '%" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%') "
        ' Session("dbName") chooses the database the query runs against.
        dt = bp.GetSQLQuery(sqlstring, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If (e.Row.RowType = DataControlRowType.DataRow) Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim strId As String
        ' Reads the code from the second cell of the selected row, so the grid's columns must keep
        ' the code in that place.
        strId = gvList.SelectedRow.Cells(1).Text
        Session("code") = strId
        Response.Redirect("TaxGroupForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' An empty code is passed instead of a selected row's code.
        Session("code") = ""
        Response.Redirect("TaxGroupForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The page index is set before rebinding so that DataBind shows the requested page, still
        ' filtered by the current search text.
        gvList.PageIndex = e.NewPageIndex
        Me.PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
