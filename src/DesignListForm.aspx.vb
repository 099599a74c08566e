' Lists the active Design records in a grid and sends the user to DesignForm.aspx to open one or
' start a new one. On Init it redirects anyone with no session user code to the login page.
' Otherwise it fills the master page's header labels from session values and sets which header
' links show. On every Load, postbacks included, it reruns the query and rebinds the grid.
' Selecting a row and pressing New differ only in the value left in Session("code") before the
' redirect.
Imports System.Data
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class DesignListForm
    Inherits System.Web.UI.Page
    Private Sub DesignListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("Design List")


    End Sub

    ''' <summary>
    ''' An empty title shows the change-password and logout links and hides the main menu link. Any
    ''' other title, such as "Design List" here, does the reverse.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' The one-argument Redirect ends the response, so the label code below is not reached
        ' without a session user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")

        End If

        Dim lblName As New Label

        lblName = CType(Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")

        lblName = CType(Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = Session("brnme")

        lblName = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = Session("departmentName")

        lblName = CType(Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle

        Dim lnkButton As New LinkButton

        If mTitle = "" Then

            lnkButton = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnkButton.Visible = False

            lnkButton = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnkButton.Visible = True

            lnkButton = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnkButton.Visible = True


        Else

            lnkButton = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnkButton.Visible = True

            lnkButton = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnkButton.Visible = False

            lnkButton = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnkButton.Visible = False

        End If


    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call PopulateList()

    End Sub

    Public Sub PopulateList()
        Dim x As New BasePage
        Dim TransTbl As New DataTable

        Dim strSQLQueryString As String = ""

        strSQLQueryString = "select code, " & _
                                  "       description, " & _
                                  "       Name " & _
                                  "From Design " & _
                          "Where isActive = 1 "

        ' The query runs against the database named in Session("dbName").
        TransTbl = x.GetSQLQuery(strSQLQueryString, Session("dbName"))

        gvList.DataSource = TransTbl
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' Cells(1) is the row's second cell, so the code passed on depends on the grid's column
        ' order.
        Dim mCellText As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = mCellText

        Response.Redirect("DesignForm.aspx")
    End Sub

    Protected Sub btnNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNew.Click
        Session("code") = ""

        Response.Redirect("DesignForm.aspx")

    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)

        ' The new page index must be set before rebinding so the grid shows that page.
        gvList.PageIndex = e.NewPageIndex
        Call PopulateList()

    End Sub
End Class
