' Lists active items matching a search text in a grid with sorting and paging, and sends the user
' to the item editor page. Session carries the page index, the search text and the selected code
' across redirects to and from the editor, while ViewState keeps the sort column and direction
' across postbacks. Every load queries and binds again, and the sort, page and search handlers run
' after Load and bind once more with the new settings.
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Public Class ItemListForm
    Inherits System.Web.UI.Page

    Private Sub ItemListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("Item Master Setup")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the response by default, so users who are not logged in never
        ' reach the label code below.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label

        ' Each label must exist on the master page, or setting Text fails.
        lbl = CType(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = CType(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")
        lbl = CType(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call PopulateList()
    End Sub

#Region "Sorting"
    Private Property SortDirection() As String
        Get
            ' With nothing stored yet, the direction is taken as ASC.
            Return IIf(ViewState("SortDirection") IsNot Nothing,
                   Convert.ToString(ViewState("SortDirection")),
                   "ASC")
        End Get
        Set(ByVal value As String)
            ViewState("SortDirection") = value
        End Set
    End Property

    ''' <summary>
    ''' Each header click flips the stored direction, even when the column changes, so the first
    ''' click on a column sorts DESC.
    ''' </summary>
    Protected Sub OnSorting(sender As Object, e As GridViewSortEventArgs)
        Call PopulateList(e.SortExpression)
    End Sub

#End Region

#Region "List"

    Sub PopulateList(Optional sortExpression As String = Nothing)
        ' Restores the saved page so that coming back from the editor shows the same page.
        gvList.PageIndex = Session("pagesession")
        ' Search text saved before going to the editor is put back once and then cleared, so later
        ' loads use the textbox as typed.
        If Session("Searchcode") <> "" Then
            txtSearch.Text = Session("Searchcode")
            Session("Searchcode") = ""
        End If
        Dim dt As New DataTable
        Dim vSql As String = ""
        Dim db As New BasePage
        ' The same text is matched against the item name, the exact item code and the manufacturer
        ' description, and the column aliases are the names that sort expressions must use.
        Dim vSearch As String = MySqlHelper.EscapeString(Trim(txtSearch.Text))

        vSql = "select S.itmcode as sempcd, " &
                "       S.itmnme as sempnm, " &
                "       ifnull(ig.description,'') as groupName " &
                 "From ITEM S " &
                 "Left Join Itemgroup ig on ig.code=s.itmsgrpcod " &
                  "Left Join manufacturer mf on S.firmcode = mf.code " &
                 "Where S.isActive = 1 and (S.itmnme like '%" & vSearch & "%' " &
                 "       or S.itmcode = '" & vSearch & "' " &
                 "       or mf.description like '%" & vSearch & "%') " &
                 "Order by S.itmnme "

        dt = db.GetSQLQuery(vSql, Session("dbName"))

        If sortExpression IsNot Nothing Then
            Dim dv As DataView = dt.AsDataView()
            Me.SortDirection = If(Me.SortDirection = "ASC", "DESC", "ASC")
            ViewState("SortExpression") = sortExpression
            dv.Sort = sortExpression & " " & Me.SortDirection
            gvList.DataSource = dv
        ElseIf ViewState("SortExpression") IsNot Nothing Then
            Dim dv As DataView = dt.AsDataView()
            dv.Sort = Convert.ToString(ViewState("SortExpression")) & " " & Me.SortDirection
            gvList.DataSource = dv
        Else
            gvList.DataSource = dt
        End If
        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If

    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim vCode As String
        ' The item code is read from the second grid column, and the editor page gets it from
        ' Session rather than from the query string.
        vCode = gvList.SelectedRow.Cells(1).Text
        Session("code") = vCode
        Session("Searchcode") = txtSearch.Text

        Response.Redirect("ItemForm.aspx?c=")
    End Sub


    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click

        Session("code") = ""
        Response.Redirect("ItemForm.aspx?c=")
    End Sub


    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        ' Stored in Session so the page survives the trip to the editor.
        Session("pagesession") = e.NewPageIndex()
        Call PopulateList()
    End Sub

#End Region

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        ' A new search starts again on the first page.
        Session("pagesession") = 0
        Call PopulateList()
    End Sub

    Protected Sub btnCreateNewTop_Click(sender As Object, e As EventArgs) Handles btnCreateNewTop.Click
        Session("code") = ""
        Response.Redirect("ItemForm.aspx?c=")
    End Sub

End Class
