' Lists the current branch's procurement plans that are not closed, and opens a chosen plan or a
' blank one in the plan form through session state. Init fills the master page header from the
' session and sends users with no user code to the login page. Load clears the session transaction
' keys and runs the query only on the first request. Selecting a row stores its number and status
' in session before redirecting. Paging re-runs the query, because the grid is rebound from the
' database each time.
Imports System.Data
Imports System.Web.UI.WebControls
Public Class ProcurementPlanListForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Returns an empty string for non-numeric input; otherwise applies the session's quantity
    ''' format string, so with a format such as {0:N2}, "3.5" becomes "3.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
    End Function
    Private Sub ProcurementPlanListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Procurement Plan List")
    End Sub
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Runs during Init, before Load, so a session without a user code is redirected before any
        ' query; the master page must contain all four labels or the assignments below fail on
        ' Nothing.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblTitle As New Label
        lblTitle = Page.Master.FindControl("lblName")
        lblTitle.Text = Session("usernm")

        lblTitle = Page.Master.FindControl("lblBranch")
        lblTitle.Text = Session("brnme")

        lblTitle = Page.Master.FindControl("lblDepartment")
        lblTitle.Text = Session("departmentName")

        lblTitle = Page.Master.FindControl("lblModule")
        lblTitle.Text = mTitle

    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Cleared on every request, postbacks included; the selection handler runs after Load and
        ' sets the number again just before redirecting.
        Session("transNo") = ""
        Session("transType") = ""

        If Not IsPostBack Then

            PopulateList()

        End If

    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value stays inside a quoted MySQL literal, e.g.
    ''' ab'c becomes ab''c; Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As Object) As String
        Dim text As String = Convert.ToString(value)
        Return text.Replace("\", "\\").Replace("'", "''")
    End Function

    Sub PopulateList()

        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""

        ' Draft plans are shown by their draft number and the rest by their transaction number,
        ' newest first; MySQL FORMAT turns a total of 1234.5 into the text 1,234.50.
        sql = "select (case p.`status` when 'Draft' then p.draftNo else p.transNo end) as transNo,  " & _
          "       date_format(p.transdate,'%m/%d/%Y') as transdate, " & _
          "       ifnull(p.budgetYear,'') as budgetYear, " & _
          "       ifnull(v.departmentName,'') as departmentName, " & _
          "       format(p.totalPaymentDue,2) as totalPaymentDue, " & _
          "       ifnull(p.`status`,'') as stat From procurementh p " & _
          "Left Join Department V on p.departmentCode = V.departmentCode " & _
          "Where p.brcode='" & EscapeSql(Session("brcode")) & "'" & _
          "   and p.`status` <> 'Closed' " & _
          "Order by p.dtAdded desc "

        dt = bp.GetSQLQuery(sql, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()

    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound

        If e.Row.RowType = DataControlRowType.DataRow Then

            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If

    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged

        ' The second cell must hold the displayed number and the seventh the status, so column
        ' order in the grid markup has to match these indexes.
        Dim transno As String = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = transno

        Session("stat") = gvList.SelectedRow.Cells(6).Text

        Response.Redirect("ProcurementPlanForm.aspx")


    End Sub

    Protected Sub btnNewBranch_Click(sender As Object, e As EventArgs) Handles btnNewBranch.Click

        Session("transNo") = ""
        Session("stat") = ""
        Response.Redirect("ProcurementPlanForm.aspx")

    End Sub

    ''' <summary>
    ''' Sets the new page and queries again, as the data source is not kept between postbacks.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

End Class
