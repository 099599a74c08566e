' Lists active acquisition records in a paged grid and passes the chosen record to
' AcquisitionForm.aspx through the session. Init checks that a user is logged in and fills the
' master page's header labels. Load rebinds the grid on every request. Selecting a row stores its
' code in Session("code"), and the New button clears that value; both then redirect to the edit
' page.
Imports System.Web.UI.WebControls

Public Class AcquisitionListForm
    Inherits System.Web.UI.Page

    Private Sub AcquisitionListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Acquisition List")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A missing user code sends the visitor to the login page, and Redirect ends the response,
        ' so no label filling happens.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label()
        ' One variable is reused to fetch each of the four master-page labels by ID in turn.
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")
        lblName = Page.Master.FindControl("lblBranch")
        lblName.Text = Session("brnme")
        lblName = Page.Master.FindControl("lblDepartment")
        lblName.Text = Session("departmentName")
        lblName = Page.Master.FindControl("lblModule")
        lblName.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'PopulateList
        PopulateList()
    End Sub

    Sub PopulateList()
        Dim BP As New BasePage()
        Dim dt As New DataTable()
        Dim sql As String = ""

        sql = "select code, " & _
           "       description, " & _
           "       Name From acquisition Where isActive = 1 "
        ' The query runs against the database whose name is kept in Session("dbName").
        dt = BP.GetSQLQuery(sql, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' Cells(1) is read as the record's code, so the grid must keep the code in its second
        ' cell.
        Dim cd As String = gvList.SelectedRow.Cells(1).Text
        Session("code") = cd
        Response.Redirect("AcquisitionForm.aspx")
    End Sub

    Protected Sub btnNew_Click(sender As Object, e As EventArgs) Handles btnNew.Click
        ' Clearing the code first keeps an earlier selection from carrying over to the edit page.
        Session("code") = ""
        Response.Redirect("AcquisitionForm.aspx")
    End Sub

    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)
        ' The grid keeps no data between requests, so it is refilled after the new page index is
        ' set.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

End Class
