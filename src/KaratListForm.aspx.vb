' Shows the active Karat records in a paged grid and lets the user open one or start a new record.
' On Init, the page sends a visitor with no "usercd" in the session to the login page. It then
' fills the master page's user, branch, department and module labels from the session. On every
' Load, it queries the database named in Session("dbName") and rebinds the grid. Choosing a row or
' clicking New puts a code in Session("code") and redirects to KaratForm.aspx.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl

Public Class KaratListForm
    Inherits System.Web.UI.Page

    Private Sub KaratListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Karat List")
    End Sub


    Public Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label()
        lblName = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")

        lblName = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = Session("brnme")

        lblName = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = Session("departmentName")

        lblName = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle

        Dim labelLink As New LinkButton()
        ' An empty title shows the change-password and logout links and hides the main-menu link;
        ' any other title does the reverse, so this page always takes the Else branch.
        If mTitle = "" Then
            labelLink = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            labelLink.Visible = False
            labelLink = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            labelLink.Visible = True
            labelLink = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            labelLink.Visible = True
        Else
            labelLink = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            labelLink.Visible = True
            labelLink = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            labelLink.Visible = False
            labelLink = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            labelLink.Visible = False
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' This also runs on postbacks, and Load comes before the grid's selection and paging
        ' events, so those handlers see freshly bound rows.
        PopulateList()


    End Sub

    Public Sub PopulateList()
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim sSQL As String = ""

        sSQL = "select code, " & _
               "       description, " & _
               "       Name " & _
               "From Karat " & _
               "Where isActive = 1 "
        dt = bp.GetSQLQuery(sSQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) _
       Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"

            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"

        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)

        Dim codeID As String
        ' Takes the text of the selected row's second cell and uses it as the record code.
        codeID = gvList.SelectedRow.Cells(1).Text
        Session("code") = codeID
        Response.Redirect("KaratForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' Clearing the code keeps an earlier selection from carrying over into the new-record
        ' redirect.
        Session("code") = ""
        Response.Redirect("KaratForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The page index must be set before rebinding, or the grid redraws the old page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
End Class
