' Lists active contract templates in a grid and passes the chosen template name to
' ContractTemplateForm.aspx through Session("TmpltName"). Init checks for a logged-in user and
' fills the master page labels. Load clears the session key and binds the grid only on the first
' request. Search and paging rebuild the query from the current text box value. Selecting a row or
' clicking the new-template button sets the session key, then redirects.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class ContractTemplateList
    Inherits System.Web.UI.Page

    Protected WithEvents txtSearch As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearch As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnNewTemplate As Global.System.Web.UI.WebControls.Button

    Private Sub ContractTemplateListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Contract Template List")
    End Sub

    ''' <summary>
    ''' Runs at Init, before Load, so a request with no usercd in session is redirected before any
    ''' query runs; the master page is expected to supply lblName, lblBranch, lblDepartment and
    ''' lblModule.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim tmpLabel As New Label
        tmpLabel = Page.Master.FindControl("lblName")
        tmpLabel.Text = Session("usernm")

        tmpLabel = Page.Master.FindControl("lblBranch")
        tmpLabel.Text = Session("brnme")

        tmpLabel = Page.Master.FindControl("lblDepartment")
        tmpLabel.Text = Session("departmentName")

        tmpLabel = Page.Master.FindControl("lblModule")
        tmpLabel.Text = mTitle
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Cleared on every request, postbacks included; the row-selection and new-template
        ' handlers run after Load and set it again before redirecting.
        Session("TmpltName") = ""
        If Not IsPostBack Then
            PopulateList()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the result from scratch on each call. With empty or all-space search text no
    ''' condition is appended, so every active template is listed. Typing "lease" adds a match for
    ''' "lease" anywhere in TmpltName or Description.
    ''' </summary>
    Sub PopulateList()
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim mSQLst As String = ""
        Dim mCriteria As String = ""
        If Trim(txtSearch.Text) <> "" Then
            ' Backslashes are escaped for the SQL string and again for LIKE before quotes are doubled,
            ' so that MySQL does not read a typed backslash as an escape for the quote that follows.
            Dim mSearch As String = Trim(txtSearch.Text).Replace("\", "\\\\").Replace("'", "''")
            mCriteria = " AND (TmpltName like '%" & mSearch & "%' " &
                            " OR  Description like '%" & mSearch & "%' )"
        End If

        ' IFNULL makes templates with no description bind as an empty string rather than null.
        mSQLst = "SELECT TmpltName, " &
                    " IFNULL(Description, '') AS Description" &
                    " FROM contracttemplate WHERE isActive = 1 " & mCriteria

        dt = bp.GetSQLQuery(mSQLst, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            'Change Color when mouse is over
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            'Change color back to original when mouse moves away
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The key is read from the first cell's text, so the grid's first column must be
        ' TmpltName.
        Dim mID As String = gvList.SelectedRow.Cells(0).Text
        Session("TmpltName") = mID
        Response.Redirect("ContractTemplateForm.aspx")
    End Sub


    Protected Sub btnNewTemplate_Click(sender As Object, e As EventArgs) Handles btnNewTemplate.Click
        ' Cleared so that no earlier selection carries over to the form.
        Session("TmpltName") = ""
        Response.Redirect("ContractTemplateForm.aspx")
    End Sub


    ''' <summary>
    ''' This handler has no Handles clause. The grid is rebound after the index changes, and the
    ''' search text is applied again, so filtered results page correctly.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
            gvList.PageIndex = e.NewPageIndex
            PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub

End Class
