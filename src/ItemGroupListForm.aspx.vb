' Lists active item groups in a paged grid, filtered by a search box, and sends the user on to the
' edit page. Init fills the master page's header labels from session values, or redirects to login
' when no user code is in session. Every load, search and page change calls PopulateList, which
' builds a LIKE query over code, description and short name and binds the result. Selecting a row
' or clicking New stores a code in Session("code") before redirecting to ItemGroupForm.aspx.
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports BeldeTix.VBDBHelper
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Web.Services
Imports System.Net.Mime.MediaTypeNames
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Public Class ItemGroupListForm
    Inherits System.Web.UI.Page

    Private Sub ItemGroupListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Item Group List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the response here, so the label code below runs only when a user
        ' is in session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblNm As New Label
        lblNm = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblNm.Text = Session("usernm")


        lblNm = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblNm.Text = Session("brnme")

        lblNm = DirectCast(Page.Master.FindControl("lblDepartment"), Label)

        lblNm.Text = Session("departmentName")

        lblNm = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblNm.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()

    End Sub


    Public Sub PopulateList()
        Dim myDB As New BasePage
        Dim mydt As New DataTable
        Dim cmd As String = ""

        ' An empty search box gives '%%' in each LIKE, so every active group is returned.
        cmd = "select code, " & _
              "       description, " & _
              "       shortName " & _
              "From itemGroup " & _
              "Where isActive = 1 AND" & _
              " (code LIKE '%" & EscapeSql(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " & _
              "     OR description LIKE '%" & EscapeSql(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " & _
              "     OR shortName LIKE '%" & EscapeSql(Trim(txtSearch.Text).Replace("\", "\\")) & "%') "

        ' The query runs against the database named in Session("dbName").
        mydt = myDB.GetSQLQuery(cmd, Session("dbName"))
        gvList.DataSource = mydt
        gvList.DataBind()

    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes, and turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then

            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"



        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The second column's rendered text is taken as the group code for the edit page.
        Dim code As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = code
        Response.Redirect("ItemGroupForm.aspx")
    End Sub
    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        Session("code") = ""
        Response.Redirect("ItemGroupForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' Set the new index before rebinding, because Page_Load has already bound the grid at the
        ' old page.
        gvList.PageIndex = e.NewPageIndex


        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub

End Class
