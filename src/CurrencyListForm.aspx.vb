Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Public Class CurrencyListForm
    Inherits System.Web.UI.Page

    Private Sub CurrencyListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Currency List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblname As New Label
        lblname = CType(Page.Master.FindControl("lblName"), Label)
        lblname.Text = CStr(Session("usernm"))

        lblname = CType(Page.Master.FindControl("lblBranch"), Label)
        lblname.Text = CStr(Session("brnme"))

        lblname = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblname.Text = CStr(Session("departmentName"))

        lblname = CType(Page.Master.FindControl("lblModule"), Label)
        lblname.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The list is rebuilt on every load, postbacks included, so search, paging and selection
        ' handlers run after a bind has already taken place.
        PopulateList()
    End Sub
    Public Sub PopulateList()
        Dim oBase As New BasePage
        Dim rsData As New DataTable
        Dim mySQL As String = ""

        ' Code and name are both matched anywhere in the text. Backslashes are doubled before
        ' escaping so LIKE reads them as plain characters, and an empty search lists every active
        ' currency.
        mySQL = "select currencyCode as code, " _
              & "      currencyName as Name " _
              & "From Currencies Where isActive = 1 " _
              & "AND (currencyCode LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%' " _
              & "     OR currencyName LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%') "

        rsData = oBase.GetSQLQuery(mySQL, Session("dbName"))
        gvList.DataSource = rsData
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = System.Web.UI.WebControls.DataControlRowType.DataRow Then
            ' Mouse-out always sets white rather than restoring the row's earlier color.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' Cell index 1 follows the grid's column layout; moving the columns changes which value is
        ' read.
        Dim code As String = gvList.SelectedRow.Cells(1).Text

        ' The chosen code is handed to CurrencyForm.aspx through this session key, where btnNew
        ' puts an empty string instead.
        Session("currencyCode") = code
        Response.Redirect("CurrencyForm.aspx")
    End Sub
    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        Session("currencyCode") = ""
        Response.Redirect("CurrencyForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub

End Class
