''' <summary>
''' Lists the active stone colors in a grid and passes the chosen record's code to
''' StoneColorForm.aspx through Session("code"). On Init it sends users without a session to the
''' login page, then fills the master page's header labels and menu links. On every Load it reruns
''' the query and rebinds the grid. Selecting a row stores its code, while the New button stores an
''' empty string, so the edit form receives either an existing code or none.
''' </summary>
Public Class StoneColorListForm
    Inherits System.Web.UI.Page

    Private Sub StoneColorListForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Stone Color List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Redirect without a second argument ends the response, so the label code below runs only
        ' for a user with a session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblName As New Label
        lblName = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")

        Dim lblBranch As New Label
        lblBranch = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblBranch.Text = Session("brnme")
        Dim lblDepartment As New Label
        lblDepartment = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblDepartment.Text = Session("departmentName")

        Dim lblModule As New Label
        lblModule = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblModule.Text = mTitle

        Dim MainLink As New LinkButton
        ' An empty title shows Change Password and Logout and hides Main Menu; any other title,
        ' such as "Stone Color List" from Init, does the reverse.
        If mTitle = "" Then
            MainLink = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            MainLink.Visible = False
            MainLink = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            MainLink.Visible = True
            MainLink = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            MainLink.Visible = True
        Else
            MainLink = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            MainLink.Visible = True
            MainLink = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            MainLink.Visible = False
            MainLink = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            MainLink.Visible = False
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Binding runs on every request, postbacks included.
        Call PopulateList
    End Sub

    Sub PopulateList()
        Dim oBase As New BasePage
        Dim oDataTable As New DataTable
        Dim lsSQL As String = ""
        lsSQL = "select code," _
                & "        description," _
                & "        Name" _
                & " From StoneColor" _
                & " Where isActive = 1 "
        ' The query runs against the database named in Session("dbName"); with no ORDER BY, rows
        ' come in the database's own order.
        oDataTable = oBase.GetSQLQuery(lsSQL, Session("dbName"))
        gvList.DataSource = oDataTable
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Only data rows get the hover highlight; header, footer and pager rows keep their styles.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim gridRow As GridViewRow = gvList.SelectedRow
        ' Cells(1) is the second column, so the grid's columns must put the code in that cell.
        Dim mCode As String = gridRow.Cells(1).Text
        Session("code") = mCode
        Response.Redirect("StoneColorForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' An empty code, unlike a selected row's code, names no existing record.
        Session("code") = ""
        Response.Redirect("StoneColorForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new page index is set before rebinding so the requeried data shows on that page.
        gvList.PageIndex = e.NewPageIndex
        Call PopulateList()
    End Sub

End Class
