' Lists users in a grid filtered by one search term, and passes the chosen user's code to
' UserForm.aspx through session state. Init checks for a login session and fills the master page
' labels with the session's user, branch and department names. Load, paging and searching each
' rerun the query and rebind the grid. Selecting a row stores its code, and the new-user button
' stores an empty code; both then redirect to UserForm.aspx.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class UserListForm
    Inherits System.Web.UI.Page

    Private Sub UserListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("User Setup")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Without a user code in session, the request is redirected to the login page before any
        ' labels are filled.
        If Session("usercd") = Nothing Then

            Response.Redirect("~/LoginForm.aspx")
        End If


        'Initiate Controls
        Dim lblControl As New Label

        lblControl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblControl.Text = Session("usernm")
        lblControl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblControl.Text = Session("brnme")
        lblControl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblControl.Text = Session("departmentName")
        lblControl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblControl.Text = mTitle

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        PopulateList()

    End Sub

    Sub PopulateList()
        Dim mBase As New BasePage


        Dim mTable As New DataTable

        Dim mString As String = ""

        ' The trimmed term is escaped and placed into three LIKE patterns. An empty search box
        ' gives '%%', which matches any non-null value.
        Dim mSearch As String = MySql.Data.MySqlClient.MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\"))

        ' Left joins keep users who have no branch or department, and ifnull turns the missing
        ' names into empty strings.
        mString = "select " &
                    "S.usercd,        " &
                    "S.usernm,        " &
                    "ifnull(B.brnme,'') as brnme,        " &
                    "ifnull(d.departmentname,'') as departmentname,        " &
                    "S.admin,        " &
                    "S.inactive " &
                    "From users S " &
                    "Left Join Branch B on S.brcode=B.brcode " &
                    "Left Join Department D on S.departmentCode=D.departmentCode " &
                    "WHERE S.usercd LIKE '%" & mSearch & "%' OR S.usernm LIKE '%" & mSearch & "%' OR D.departmentname LIKE '%" & mSearch & "%' "

        mTable = mBase.GetSQLQuery(mString, Session("dbName"))

        gvList.DataSource = mTable
        gvList.DataBind()


    End Sub


    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes.Add("onmouseover", "this.style.backgroundColor='#80cbc4';")
            e.Row.Attributes.Add("onmouseout", "this.style.backgroundColor='white';")
        End If

    End Sub


    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The code is read from cell 1, so reordering the grid columns would change what gets
        ' stored.
        Dim code As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = code


        Response.Redirect("UserForm.aspx")


    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        ' Clears any code left from an earlier row selection before UserForm opens.
        Session("code") = ""
        Response.Redirect("UserForm.aspx")

    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new page index is set before rebinding, so the fresh data is shown at the requested
        ' page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()

    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub

End Class
