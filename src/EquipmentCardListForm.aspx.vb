' Lists equipment cards in a grid and passes the chosen card's id to the edit form through session
' state. On init, the master page labels are filled from session values and the page title; if no
' user code is in session, the visitor is redirected to the login page. Each load clears the card
' id. The grid is filled on the first request and again on search or paging. Selecting a row
' stores its id and redirects, while the new button redirects with the id left empty.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class EquipmentCardListForm
    Inherits System.Web.UI.Page

    Private Sub EquipmentCardListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("Equipment Card List")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A missing user code sends the visitor to login before the master labels are read. Each
        ' label lookup result is used directly, so all four labels must exist on the master page.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim nlblUserName As New Label
        Dim nlblBranchName As Label
        Dim nlblDepartment As Label
        Dim nlblModule As Label

        nlblUserName = CType(Page.Master.FindControl("lblName"), Label)
        nlblUserName.Text = Session("usernm")
        nlblBranchName = CType(Page.Master.FindControl("lblBranch"), Label)
        nlblBranchName.Text = Session("brnme")
        nlblDepartment = CType(Page.Master.FindControl("lblDepartment"), Label)
        nlblDepartment.Text = Session("departmentName")
        nlblModule = CType(Page.Master.FindControl("lblModule"), Label)
        nlblModule.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This is cleared on every request, including postbacks, so an id only reaches the edit
        ' form when a row click sets it just before the redirect.
        Session("insID") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            Call PopulateList()
        End If
    End Sub

    Public Sub PopulateList()
        Dim BASE As New BasePage
        Dim dt As DataTable = New DataTable
        Dim str As String = ""
        Dim filters As String = ""

        ' Blank or whitespace-only search text leaves filters empty, so the query returns the
        ' newest 1000 cards unfiltered.
        If Trim(txtSearch.Text) <> "" Then
            ' The trimmed text is escaped and wrapped in % on both sides, so it matches anywhere
            ' inside any of the five columns. For example, typing AB matches a serial XAB12.
            Dim search As String = MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\"))
            filters = "Where (manufSN like '%" + search + "%'" + _
            "       or       " + _
            "internalSN like '%" + search + "%'" + _
            "       or       " + _
            "itemCode like '%" + search + "%'" + _
            "       or       " + _
            "itemName like '%" + search + "%'" + _
            "       or       " + _
            "custmrName like '%" + search + "%'" + _
            "      ) "
        End If

        ' Rows are sorted newest first by dtAdded and capped at 1000, and the grid pages through
        ' this set.
        str = "SELECT insID, " + _
            "       manufSN, " + _
            "       internalSN, " + _
            "       itemCode, " + _
            "       itemName, " + _
            "       custmrName, " + _
            "       `status` " + _
            "From equipmentcard " + _
            filters + _
            "Order by dtAdded DESC Limit 1000 "

        dt = BASE.GetSQLQuery(str, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then

            ' A data row is highlighted on hover and set back to white on leave; header and footer
            ' rows keep their styling.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"

            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"

        End If

    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The text of the selected row's first cell is taken as the card id.
        Dim insID As String = gvList.SelectedRow.Cells(0).Text
        Session("insID") = insID
        Response.Redirect("EquipmentCardForm.aspx")
    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As System.EventArgs) Handles btnNewBranch.Click
        ' The id is stored empty so that no earlier selection carries over into the form.
        Session("insID") = ""
        Response.Redirect("EquipmentCardForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new index is set before the requery because the grid is rebound from a fresh query
        ' on every call.
        gvList.PageIndex = e.NewPageIndex
        Call PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Call PopulateList()
    End Sub
End Class
