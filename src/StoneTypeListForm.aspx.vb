' Lists active stone types in a paged grid and passes the user's choice to the stone type edit
' page. On Init the page requires a logged-in session and fills the master page header. On each
' Load it queries the stoneType table through BasePage and binds the grid. Selecting a row or
' pressing New sets Session("code") and redirects to StoneTypeForm.aspx.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic

Public Class StoneTypeListForm
    Inherits System.Web.UI.Page


    Private Sub StoneTypeListForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Stone Type List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' With no user code in session, the request goes to the login page before any header label
        ' is set.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblheaderpane As New Label
        lblheaderpane = Page.Master.FindControl("lblName")
        lblheaderpane.Text = Session("usernm")
        lblheaderpane = Page.Master.FindControl("lblBranch")
        lblheaderpane.Text = Session("brnme")
        lblheaderpane = Page.Master.FindControl("lblDepartment")
        lblheaderpane.Text = Session("departmentName")
        lblheaderpane = Page.Master.FindControl("lblModule")
        lblheaderpane.Text = mTitle

        Dim lbtnHome As New LinkButton
        ' An empty title shows the change-password and logout links and hides the main menu link;
        ' this page passes a title, so it gets the reverse.
        If mTitle = "" Then

            lbtnHome = Page.Master.FindControl("MainMenuLink")
            lbtnHome.Visible = False

            lbtnHome = Page.Master.FindControl("ChangePasswordLink")
            lbtnHome.Visible = True

            lbtnHome = Page.Master.FindControl("LogoutLink")
            lbtnHome.Visible = True
        Else
            lbtnHome = Page.Master.FindControl("MainMenuLink")
            lbtnHome.Visible = True

            lbtnHome = Page.Master.FindControl("ChangePasswordLink")
            lbtnHome.Visible = False

            lbtnHome = Page.Master.FindControl("LogoutLink")
            lbtnHome.Visible = False
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub

    Public Sub PopulateList()

        Dim objBase As New BasePage
        Dim dtb As New DataTable
        Dim sSQL As String = ""

        ' Only rows with isActive = 1 are listed.
        sSQL = "select code,        description,        Name " & _
                    "From stoneType " & _
                    "Where isActive = 1 "

        dtb = objBase.GetSQLQuery(sSQL, Session("dbName"))
        gvList.DataSource = dtb
        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The value comes from the second cell of the selected row, so changing the grid's column
        ' order changes what is passed on.
        Dim dataKey As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = dataKey
        Response.Redirect("StoneTypeForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As System.EventArgs) Handles btnNew.Click
        ' Storing an empty code replaces any code left from an earlier selection.
        Session("code") = ""
        Response.Redirect("StoneTypeForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new index is set before rebinding because DataBind uses PageIndex to pick the rows
        ' shown.
        gvList.PageIndex = e.NewPageIndex
        Me.PopulateList()
    End Sub


End Class
