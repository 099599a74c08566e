' Report page for posted returns that can be filtered by branch and date range. Init fills the
' master page's user, branch, department and module labels and toggles its menu links. The first
' load fills the branch dropdown, defaults both dates to today and binds the grid. Refresh and
' paging rebuild the grid through PopulateList. Choosing a row stores its transaction number in
' Session("transNo") and opens the print page. ExportToExcel renders the whole grid as an .xls
' download.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Public Class ReturnReportForm
    Inherits System.Web.UI.Page

    Private Sub ReturnReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Daily Return Report")
    End Sub
    ''' <summary>
    ''' An empty title shows the change-password and logout links and hides the main-menu link. Any
    ''' non-empty title, such as the one Init passes, does the reverse. Each FindControl result is
    ''' used without a check, so the master page must contain every named control.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)

        ' Response.Redirect(url) ends the response, so the label code below does not run for a
        ' user who is not logged in.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblName As New Label
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")
        lblName = Page.Master.FindControl("lblBranch")
        lblName.Text = Session("brnme")
        lblName = Page.Master.FindControl("lblDepartment")
        lblName.Text = Session("departmentName")

        lblName = Page.Master.FindControl("lblModule")
        lblName.Text = mTitle

        Dim linkButton As New LinkButton
        If mTitle = "" Then
            linkButton = Page.Master.FindControl("MainMenuLink")
            linkButton.Visible = False
            linkButton = Page.Master.FindControl("ChangePasswordLink")
            linkButton.Visible = True
            linkButton = Page.Master.FindControl("LogoutLink")
            linkButton.Visible = True
        Else
            linkButton = Page.Master.FindControl("MainMenuLink")
            linkButton.Visible = True
            linkButton = Page.Master.FindControl("ChangePasswordLink")
            linkButton.Visible = False
            linkButton = Page.Master.FindControl("LogoutLink")
            linkButton.Visible = False
        End If

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' PopulateBranch must run before PopulateList because PopulateList reads
            ' cboBranch.SelectedValue. For "000" users, the first item selected by default is
            ' '999' (All Branches), because of the query's ordering.
            PopulateBranch()
            txtStartDate.Text = Format(Now, "MM/dd/yyyy")
            txtEndDate.Text = Format(Now, "MM/dd/yyyy")
            PopulateList()
            Session("transNo") = ""

            ' Users outside branch "000" get disabled date boxes, so their report stays on the
            ' default range of today.
            If Session("brcode") <> "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If
        End If
    End Sub
    Public Sub PopulateBranch()
        Dim oDBEngine As New BasePage
        Dim dtb As New DataTable
        Dim SSQL As String = ""
        ' A pseudo row '999' "All Branches" is unioned in, and the CASE in ORDER BY puts it first,
        ' with real branches following alphabetically. The query excludes the user's own "000"
        ' branch and the in-transit, variance and repair branches.
        If Session("brcode") = "000" Then
            SSQL = "(select '999' as brCode, 'All Branches' as brnme) " & _
                   "Union " & _
                   "( select brCode,brnme from branch where brCode<>'" & MySqlHelper.EscapeString(CStr(If(Session("brcode"), ""))) & "' " & _
                   "       and brnme <> 'In - Transit'" & _
                   "       and brnme <> 'In-Transit'" & _
                   "       and brnme not like '%VARIANCE'" & _
                   "       and brnme not like '%Repair'" & _
                   ") Order by case when brCode='999' then 0 else 1 end, brnme "
            cboBranch.Enabled = True
        Else
            ' Non-"000" users see only their own branch, and the dropdown is locked so they cannot
            ' change it.
            SSQL = "select brCode,brnme from branch where brCode = '" & MySqlHelper.EscapeString(CStr(If(Session("brcode"), ""))) & "' " & _
                   "Order by brnme "
            cboBranch.Enabled = False
        End If
        dtb = oDBEngine.GetSQLQuery(SSQL, Session("dbName"))
        cboBranch.Items.Clear()
        ' Each item shows brnme and carries brCode as its value, which PopulateList uses for the
        ' filter.
        For Each dro In dtb.Rows
            cboBranch.Items.Add(New ListItem(dro("brnme"), dro("brCode")))
        Next
    End Sub

    Public Sub PopulateList()
        Dim dtb As New DataTable
        Dim bp As New BasePage
        Dim strSQLQueryString As String = ""
        Dim cCode As String = ""

        ' Same branch rule as the daily report page. '999' means no branch filter, and non-"000"
        ' users are always tied to their session branch.
        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                cCode = "   and d.brcode='" & MySqlHelper.EscapeString(If(cboBranch.SelectedValue, "")) & "'"
            End If
        Else
            cCode = "   and d.brcode='" & MySqlHelper.EscapeString(CStr(If(Session("brcode"), ""))) & "'"
        End If
        ' Unparseable date text is replaced with today before CDate runs, so CDate cannot fail,
        ' and the corrected value also shows in the textbox.
        If Not IsDate(txtStartDate.Text) Then txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtEndDate.Text) Then txtEndDate.Text = Format(Now(), "MM/dd/yyyy")
        ' Appending " 23:59:59" to the end date includes every transaction on the last day of the
        ' range.
        strSQLQueryString = "select d.transNo," & _
                            "       date_format(d.transDate, '%m/%d/%Y') as transdate," & _
                            "       ifnull(b.brnme,'') as brnme," & _
                            "   ifnull((SELECT GROUP_CONCAT(distinct concat(ln.serNo,'-',ln.itemnm)" & _
                            "               SEPARATOR ' and ') " & _
                            "           FROM refndl ln " & _
                            "           Where ln.transNo = d.transNO),'') as reItem," & _
                            "       ifnull(d.rpayType,'') as rpayType," & _
                            "       FORMAT(ifnull(d.cancelAmount,0),2) as cancelAmount," & _
                            "       FORMAT(ifnull(d.cashOut,0),2) as cashOut," & _
                            "       FORMAT(ifnull(d.totalAmountRefund,0),2) as totalAmountRefund," & _
                            "       ifnull(d.reason,'') as reason" & _
                            " From refndh d" & _
                            " Left Join Branch b on d.brcode=b.brcode" & _
                            " Where d.`status` = 'Posted' " & cCode & _
                            "   and d.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" & _
                            "Order by d.transDate, d.transno "

        dtb = bp.GetSQLQuery(strSQLQueryString, Session("dbName"))

        gvList.DataSource = dtb
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
    End Sub
    Protected Sub OnSelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Takes the transaction number from the second cell of the selected row, so the grid's
        ' column order must keep transNo in that position.
        Dim transno As String = gvList.SelectedRow.Cells(1).Text

        Session("transNo") = transno

        ' The number is URL-encoded into the id parameter. Along with m=to, it is what the print
        ' page receives.
        Response.Redirect("~/Transactions/Printpage.aspx?m=to&id=" & HttpUtility.UrlEncode(Session("transNo")))
    End Sub

    Protected Sub OnPageIndexChanging(ByVal sender As Object, ByVal e As GridViewPageEventArgs)
        ' The grid keeps no data between postbacks, so after moving to the new page index it must
        ' be rebound.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()

    End Sub
    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub

    Protected Sub ExportToExcel(ByVal sender As Object, ByVal e As EventArgs)
        ' Paging is turned off before rebinding so that every matching row is exported, not just
        ' the current page.
        gvList.AllowPaging = False
        PopulateList()

        Response.Clear()
        Response.AddHeader("content-disposition", "attachment; filename=ReportList.xls")
        Response.ContentType = "application/vnd.ms-excel"
        Response.Charset = ""
        Dim sw As New System.IO.StringWriter
        Dim hw As New HtmlTextWriter(sw)
        gvList.RenderControl(hw)
        Response.Output.Write(sw.ToString())
        ' Response.End stops the normal page rendering, so the download contains only the grid's
        ' HTML.
        Response.End()
    End Sub

    ''' <summary>
    ''' The empty override lets gvList.RenderControl run outside the page's server form. Without it,
    ''' ASP.NET throws during the export.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(control As Control)
    End Sub
End Class
