Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.Image


Public Class ItemClassListForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Runs at Init so the master page labels and links are set before Load, on first requests and
    ''' on postbacks alike.
    ''' </summary>
    Private Sub ItemClassListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Item Classification List")
    End Sub

    Public Sub InitiatePageDisplay(mTitle As String)
        ' A one-argument Response.Redirect ends the response, so a request with no user code in
        ' the session never reaches the label setup below.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

        Dim lbl As New Label
        ' Each master label is found by its ID and filled from session values set elsewhere.
        lbl = CType(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = CType(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = CType(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle

        Dim lnkBtn As New LinkButton
        ' An empty title shows change-password and logout and hides the main-menu link; any other
        ' title, such as the one passed from Init, does the reverse.
        If mTitle = "" Then
            lnkBtn = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnkBtn.Visible = False
            lnkBtn = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnkBtn.Visible = True
            lnkBtn = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnkBtn.Visible = True
        Else
            lnkBtn = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnkBtn.Visible = True
            lnkBtn = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnkBtn.Visible = False
            lnkBtn = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnkBtn.Visible = False
        End If
    End Sub


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Rebinds the grid on every load, postbacks included.
        PopulateList()
    End Sub

    Public Sub PopulateList()
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim sqlQuery As String = ""
        sqlQuery = "select code, " &
                    "       description, " &
                    "       Name " &
                    "From itemClass " &
                    "Where isActive = 1 "
        ' Only rows with isActive = 1 are returned, queried against the database named in the
        ' session.
        dt = bp.GetSQLQuery(sqlQuery, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub
    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Header, footer and pager rows are skipped, so only data rows get the hover colours.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"

            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"

        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Takes the text of the selected row's second cell and hands it to the form page through
        ' the session.
        Dim selVal As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = selVal
        Response.Redirect("ItemClassForm.aspx")
    End Sub
    Protected Sub btnNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNew.Click
        ' Clears any code left from an earlier selection before opening the same form.
        Session("code") = ""
        Response.Redirect("ItemClassForm.aspx")
    End Sub
    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' The new page index only shows once the grid is bound again.
        PopulateList()
    End Sub

End Class
