Imports QCore.QTransactionProcess
Imports QCore

Imports VBDBHelper
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Newtonsoft.Json
Imports System.Data.SqlClient

''' <summary>
''' Web page listing service records that match the search, newest added first. It opens
''' ServicesForm.aspx with the chosen transNo in Session, or an empty one for a new record.
''' </summary>
Public Class ServicesListForm
    Inherits System.Web.UI.Page

    Private Sub ServicesListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Services List")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label

        lbl = CType(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")

        lbl = CType(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")

        lbl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = CType(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle

    End Sub

    ''' <summary>
    ''' Both session keys are cleared on every request. The list is bound only on the first load;
    ''' later binds come from the search and paging handlers.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Session("transNo") = ""
        Session("transType") = ""
        If Not IsPostBack Then
            PopulateList()
        End If

    End Sub

    Sub PopulateList()
        Dim dt As New DataTable
        Dim clsBase As New BasePage
        Dim sQuery As String = ""
        ' Same escaping as the itinerary list. An empty search gives '%%' patterns, so every row
        ' with a non-null transNo, hserNo or hitemcd is listed.
        Dim sSearch As String = Replace(Replace(Trim(txtSearch.Text), "\", "\\\\"), "'", "''")

        sQuery = "select transno," & _
                   "        transDate," & _
                   "        hitemcd," & _
                   "        rcustname," & _
                   "        lastBranch," & _
                   "        lastStatus From Service S " & _
                   "Where S.transNo like '%" & sSearch & "%'" & _
                   "        OR        S.hserNo like '%" & sSearch & "%'" & _
                   "        OR        S.hitemcd like '%" & sSearch & "%' Order by S.dtAdded DESC "

        dt = clsBase.GetSQLQuery(sQuery, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' The second cell (index 1) is taken as the transNo, so this relies on the grid's column
        ' order.
        Dim transNo As String = gvList.SelectedRow.Cells(1).Text

        Session("transNo") = transNo

        Response.Redirect("ServicesForm.aspx")
    End Sub

    ''' <summary>
    ''' Empties transNo before opening the same form that a row selection opens with a number.
    ''' </summary>
    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click
        Session("transNo") = ""
        Response.Redirect("ServicesForm.aspx")
    End Sub

    ''' <summary>
    ''' The page index is set first so the rebind, which uses the current search text, shows the
    ''' requested page.
    ''' </summary>
    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewPageEventArgs)

        gvList.PageIndex = e.NewPageIndex
        PopulateList()

    End Sub
    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        PopulateList()

    End Sub
End Class
