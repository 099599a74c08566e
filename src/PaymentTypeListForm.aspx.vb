' Lists every paytype row in a paged grid and hands off to PaymentTypeForm through
' Session("code"). Selecting a row stores its code and New stores an empty string, and each then
' redirects to the form. The grid is requeried and rebound on every request, including the
' postbacks for paging and selection.
Imports System
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class PaymentTypeListForm
    Inherits System.Web.UI.Page
    Private Sub PaymentTypeListForm_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Payment Type")
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Redirect ends the response, so a session with no user code goes to the login page before
        ' the labels are set.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")
        Dim lbl As New Label
        lbl = Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")
        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")
        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")
        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' There is no IsPostBack check, so the table is read and bound again on each request.
        PopulateList()
    End Sub
    Sub PopulateList()
        Dim mTable As New DataTable
        Dim objBase As New BasePage
        Dim mSQLQuery As String = ""

        mSQLQuery = "select paycd,        paynm,        Type,        pricelist,        hold From paytype "
        mTable = objBase.GetSQLQuery(mSQLQuery, Session("dbName"))

        gvList.DataSource = mTable
        gvList.DataBind()
    End Sub
    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The text of the selected row's second cell is taken as the payment code, and
        ' PaymentTypeForm reads it back from the session.
        Dim index As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = index
        Response.Redirect("PaymentTypeForm.aspx")
    End Sub
    Protected Sub btnNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNew.Click
        ' An empty string tells PaymentTypeForm to open a blank, editable new record.
        Session("code") = ""
        Response.Redirect("PaymentTypeForm.aspx")
    End Sub
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The page index must be set before rebinding, or the grid would show the previous page.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
End Class
