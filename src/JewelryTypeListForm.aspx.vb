' Lists active jewelry types from the JewelryType table in a paged grid. A selection is passed to
' JewelryTypeForm.aspx through Session "code": the selected row's code opens an existing record,
' and an empty string starts a new one. The grid is rebound from the database on every request.
' The page-index handler sets the new page and then binds again.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class JewelryTypeListForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Init fills the master-page header and redirects anonymous users before Load queries the
    ''' database.
    ''' </summary>
    Private Sub JewelryTypeListForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Jewelry Type List")
    End Sub

    Sub InitiatePageDisplay(mTitle As String)

        'Check first if there is an active user
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        'Display User Name on MasterPage
        Dim lblLabel As New Label
        lblLabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblLabel.Text = Session("usernm")

        'Display Branch Name on MasterPage
        lblLabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblLabel.Text = Session("brnme")

        'Display Department Name on MasterPage
        lblLabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblLabel.Text = Session("departmentName")

        '//'Display Page Title - ModuleName
        lblLabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblLabel.Text = mTitle

        '//'Hide Main Menu link and Change Password link if viewing the Main Menu
        Dim lnkLink As New LinkButton
        ' The title passed here is not empty, so the Else branch shows Main Menu and hides Change
        ' Password and Logout.
        If mTitle = "" Then
            lnkLink = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnkLink.Visible = False
            lnkLink = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnkLink.Visible = True
            lnkLink = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnkLink.Visible = True
        Else
            lnkLink = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnkLink.Visible = True
            lnkLink = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnkLink.Visible = False
            lnkLink = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnkLink.Visible = False
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on postbacks too, so the grid is rebound before the selection and paging events are
        ' handled.
        Call PopulateList()
    End Sub

    Sub PopulateList()
        Dim mBase As New BasePage
        Dim dt As New DataTable
        Dim sSQL As String = ""

        ' Only rows with isActive = 1 are listed.
        sSQL = "select code,        description,        Name " & _
                "From JewelryType " & _
                "Where isActive = 1 "

        dt = mBase.GetSQLQuery(sSQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Header, footer and pager rows are skipped, so only data rows get the hover highlight;
        ' mouse-out sets the row to white.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' Takes the text of the selected row's second cell as the record code for the detail form.
        Dim mBranch As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = mBranch
        Response.Redirect("JewelryTypeForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        Session("code") = ""
        Response.Redirect("JewelryTypeForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new page index must be set before rebinding, or the grid would show the old page
        ' again.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
End Class
