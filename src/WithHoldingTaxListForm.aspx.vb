' Lists active withholding tax records in a paged grid, filtered by a search box that matches
' code, name or account. Page_Load rebuilds the grid on every request, and the search and paging
' handlers rebuild it again after changing the search text or page index. Selecting a row stores
' its code in the session under "WTCode" and goes to WithHoldingTaxForm.aspx, while New stores an
' empty code before going there.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic

Public Class WithHoldingTaxListForm
    Inherits System.Web.UI.Page

    Private Sub WithHoldingTaxListForm_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Withholding Tax List")
    End Sub
    ''' <summary>
    ''' Redirects to login when no user code is in session, then shows the user, branch, department
    ''' and page title in master page labels.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim mLabel As New System.Web.UI.WebControls.Label
        mLabel = CType(Me.Page.Master.FindControl("lblName"), Web.UI.WebControls.Label)
        mLabel.Text = Session("usernm")

        mLabel = CType(Me.Page.Master.FindControl("lblBranch"), Web.UI.WebControls.Label)
        mLabel.Text = Session("brnme")

        mLabel = CType(Me.Page.Master.FindControl("lblDepartment"), Web.UI.WebControls.Label)
        mLabel.Text = Session("departmentName")

        mLabel = CType(Me.Page.Master.FindControl("lblModule"), Web.UI.WebControls.Label)
        mLabel.Text = mTitle
    End Sub

    ''' <summary>
    ''' Rebinds on every request, including postbacks, so the grid always reflects the current
    ''' search text.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub

    Sub PopulateList()
        Dim mDt As New DataTable
        Dim mBasePage As New BasePage
        Dim mySQL As String = ""

        ' Category codes 'I' and 'O' are shown as Input and Output, and any other value as blank.
        ' MySQL's format(rate,2) returns the rate as text with two decimals.
        mySQL = "select WTCode as code, " &
                "       WtName as Name, " &
                "       (Case category " &
                "when 'I' then 'Input' " &
                "when 'O' then 'Output' " &
                "else '' " &
                "end) as category, " &
                "       format(rate,2) as rate, " &
                "       account " &
                "From WithHoldingTax " &
                "Where isActive = 1 " &
                "AND (WTCode LIKE '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " &
                "     OR WTName LIKE '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " &
                "     OR account LIKE '%" & SqlEscape(Trim(txtSearch.Text).Replace("\", "\\")) & "%') "

        mDt = mBasePage.GetSQLQuery(mySQL, Session("dbName"))

        gvList.DataSource = mDt
        gvList.DataBind()
    End Sub

    Private Function SqlEscape(ByVal mValue As String) As String
        Return Replace(Replace(mValue, "\", "\\"), "'", "''")
    End Function

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            'Highlight row on Mouse Over
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"

            'Revert Back to original row color on Mouse Out
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"

        End If
    End Sub

    ''' <summary>
    ''' Takes the code from the second cell of the selected row, so it depends on the code being
    ''' that grid column.
    ''' </summary>
    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim mCode As String = gvList.SelectedRow.Cells(1).Text

        Session("WTCode") = mCode

        Response.Redirect("WithHoldingTaxForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        Session("WTCode") = ""
        Response.Redirect("WithHoldingTaxForm.aspx")
    End Sub

    ''' <summary>
    ''' The page index has to be set before rebinding, or the grid would show the old page.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()

    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
