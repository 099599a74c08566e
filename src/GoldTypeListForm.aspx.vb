' Lists active gold types in a paged grid and passes a chosen code to GoldTypeForm.aspx through
' the session. On Init the page sends users with no "usercd" session value to the login page, then
' fills the master page's header labels and links. On Load it queries the GoldType table and binds
' the rows. Row selection and the New button both set Session("code") before redirecting.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class GoldTypeListForm
    Inherits System.Web.UI.Page
    Private Sub GoldTypeListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Gold Type List")
    End Sub
    ''' <summary>
    ''' Each FindControl result is assigned to a Label or LinkButton and used at once, so the master
    ''' page must contain every named control. A non-empty title shows only the main-menu link,
    ''' while an empty one shows the change-password and logout links instead.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblName As New Label
        lblName = Page.Master.FindControl("lblName") : lblName.Text = Session("usernm")
        lblName = Page.Master.FindControl("lblBranch") : lblName.Text = Session("brnme")
        lblName = Page.Master.FindControl("lblDepartment") : lblName.Text = Session("departmentName")
        lblName = Page.Master.FindControl("lblModule") : lblName.Text = mTitle
        Dim lblLink As New LinkButton
        If mTitle = "" Then
            lblLink = Page.Master.FindControl("MainMenuLink") : lblLink.Visible = False
            lblLink = Page.Master.FindControl("ChangePasswordLink") : lblLink.Visible = True
            lblLink = Page.Master.FindControl("LogoutLink") : lblLink.Visible = True
        Else
            lblLink = Page.Master.FindControl("MainMenuLink") : lblLink.Visible = True
            lblLink = Page.Master.FindControl("ChangePasswordLink") : lblLink.Visible = False
            lblLink = Page.Master.FindControl("LogoutLink") : lblLink.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' This runs on every request, postbacks included, so the grid is rebound before paging or
    ''' selection events fire.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub
    Sub PopulateList()
        Dim dbF As New BasePage()
        Dim dt As New DataTable
        Dim sqlstr As String = ""
        sqlstr = "select code, " &
                "       description, " &
                "       Name " &
                "From GoldType " &
                "Where isActive = 1 "
        ' The query runs against the database named in Session("dbName") and returns only rows
        ' with isActive = 1.
        dt = dbF.GetSQLQuery(sqlstr, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub
    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim strCode As String
        ' The code is read from the second cell of the selected row, so the grid's column order
        ' decides which value is passed on.
        strCode = gvList.SelectedRow.Cells(1).Text
        Session("code") = strCode
        Response.Redirect("GoldTypeForm.aspx")
    End Sub
    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' This overwrites any code left by an earlier row selection before the form opens.
        Session("code") = ""
        Response.Redirect("GoldTypeForm.aspx")
    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new index is set before rebinding so the grid draws the requested page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
End Class
