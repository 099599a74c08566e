' Lists the active contacts of the customer whose code is held in session, filtered by an optional
' search box, in a grid that leads to a contact detail page. Init checks the session and fills the
' master-page labels. Every load, search click and page change rebuilds the grid through
' PopulateList. Selecting a row or clicking New passes a contact id to the detail page through
' Session("contactid"), with an empty string when New is clicked.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports BeldeTix.BasePage

Public Class CustomerContactListForm
    Inherits System.Web.UI.Page

    Private Sub CustomerContactListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Customer List")
    End Sub

    Public Sub InitiatePageDisplay(mTitle As String)
        ' Response.Redirect ends the response by default, so a user without a login never reaches
        ' the session reads below.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        ' The query filters on this customer code, so without one the user is sent back to pick a
        ' customer.
        If Session("code") = Nothing Then
            Response.Redirect("~/CustomerListForm.aspx")
        End If
        ' Each FindControl result is cast to Label; a master page lacking one of these IDs returns
        ' Nothing and the Text assignment throws.
        Dim lbl As New Label
        lbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")
        lbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateList()
    End Sub

    Sub PopulateList()
        Dim mBP As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim mSearch As String = ""

        ' Matches the trimmed text exactly against code or as a substring of name. For LIKE,
        ' backslashes are doubled before escaping: "a\b" becomes "a\\b", then "a\\\\b" in the
        ' literal, which LIKE reads as a literal backslash. % and _ are not escaped, so they still
        ' act as wildcards.
        If Trim(txtSearch.Text) <> "" Then
            mSearch = " and (" +
                      "      code='" + MySqlHelper.EscapeString(Trim(txtSearch.Text)) + "'" +
                      "           or " +
                      "      name like '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%'" +
                      "      ) "
        End If

        strSQL = "select contactID, " +
                 "       customerCode,name,ifnull(title,'') title,ifnull(position,'') position,ifnull(tel1,'') tel1,ifnull(tel2,'') tel2 From customercontact " & _
                 "Where customerCode = '" + MySqlHelper.EscapeString(CStr(Session("code"))) + "' and isactive = 1 " &
                 mSearch &
                 "Order by code desc "
        dt = mBP.GetSQLQuery(strSQL, Session("dbName"))

        ' Page_Load has no IsPostBack check, so the grid is bound on every request and bound again
        ' by the search or paging handler.
        Me.gvList.DataSource = dt
        Me.gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        ' Only data rows get the hover colours; header, footer and pager rows are left alone.
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = _
              "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = _
              "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The text of the second rendered column is taken as the contact id.
        Dim mCode As String = gvList.SelectedRow.Cells(1).Text
        Session("contactid") = mCode
        Response.Redirect("CustomerContactForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        Session("contactid") = ""
        Response.Redirect("CustomerContactForm.aspx")
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("CustomerForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new index must be set before rebinding, or the grid redraws the old page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateList()
    End Sub
End Class
