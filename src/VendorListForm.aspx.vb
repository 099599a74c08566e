' Lists active vendors from the session's database in a paged grid, optionally filtered by a
' search box, and passes the chosen vendor to the edit page through the "code" session value. Init
' checks the login session and fills master-page labels before Load; load, search and paging all
' rebuild the grid through PopulateList. Selecting a row stores its code, and the new buttons
' store an empty code, before redirecting.
Imports System.Web.UI
Imports System.Web.UI.WebControls


Public Class VendorListForm
    Inherits System.Web.UI.Page

    Private Sub VendorListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("Vendor List")
    End Sub

    Public Sub InitiatePageDisplay(mTitle As String)
        ' Redirect ends the response here, so the label fills below run only for a session with a
        ' user code.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblUser As New Label
        lblUser = Page.Master.FindControl("lblName")
        lblUser.Text = Session("usernm")

        lblUser = Page.Master.FindControl("lblBranch")
        lblUser.Text = Session("brnme")

        lblUser = Page.Master.FindControl("lblDepartment")
        lblUser.Text = Session("departmentName")

        lblUser = Page.Master.FindControl("lblModule")
        lblUser.Text = mTitle

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Call PopulateList()
    End Sub

    Public Sub PopulateList()

        Dim mBasePage As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim filter As String = ""

        If Trim(txtSearch.Text) <> "" Then
            ' The search matches an exact code or a name containing the text; the name part
            ' doubles backslashes before EscapeLiteral doubles them again, so a\b becomes a\\b in
            ' the code test and a\\\\b in the LIKE pattern.
            filter = " and (      code='" & EscapeLiteral(Trim(txtSearch.Text)) & "'           or       VendorName like '%" & EscapeLiteral(Trim(txtSearch.Text).Replace("\", "\\")) & "%'      ) "
        End If

        ' The filter sits between the active test and the ordering, so its leading and trailing
        ' spaces matter.
        sql = "select code,        VendorName,        ifnull(paymentTerms,'') as paymentTerms From Vendor Where isActive = 1 " & filter & "Order by code desc "


        dt = mBasePage.GetSQLQuery(sql, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()

    End Sub

    Private Shared Function EscapeLiteral(value As String) As String
        ' O'Hara becomes O''Hara.
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The vendor code is read from the second grid column, so reordering columns changes what
        ' is passed.
        Dim xParentID As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = xParentID
        Response.Redirect("VendorForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        Session("code") = ""
        Response.Redirect("VendorForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new page index must be set before rebinding so the grid shows that page.
        gvList.PageIndex = e.NewPageIndex
        Call PopulateList()
    End Sub

    Protected Sub btnCreateNewTop_Click(sender As Object, e As EventArgs) Handles btnCreateNewTop.Click
        Session("code") = ""
        Response.Redirect("VendorForm.aspx")
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Call PopulateList()
    End Sub

    Protected Sub btnPrintTop_Click(sender As Object, e As EventArgs) Handles btnPrintTop.Click
        ' Only the report type is stored; this handler redirects nowhere.
        Session("reportype") = "Vendors"
    End Sub

    Protected Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        Session("reportype") = "Vendors"
    End Sub

End Class
