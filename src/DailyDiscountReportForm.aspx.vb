' Shows a printable list of posted sale lines that carry a discount, for a date range and branch
' passed in the query string. Init sends requests with no logged-in user to the login page. On the
' first request, Page_Load reads the dates, branch code and branch name, and replaces any invalid
' date with today's date. It stores the branch code in brcde and then calls PopulateList, which
' uses that value to build the query and bind the result to gvList.
Imports System.Data

Partial Public Class DailyDiscountReportForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Branch code from the "b" query-string value. It is set only on the first request, so it must
    ''' be filled before PopulateList runs.
    ''' </summary>
    Dim brcde As String = ""

    Private Sub DailyDiscountReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Runs before Load, so the report is never built without a user in session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            lblStartDate.Text = Request.QueryString("s")
            lblEndDate.Text = Request.QueryString("e")
            brcde = Request.QueryString("b")
            ' The branch name comes straight from the URL, so it is HTML-encoded before being
            ' shown.
            lblBranch.Text = Server.HtmlEncode(Request.QueryString("bn"))

            ' A missing or unparsable date becomes today's date, so CDate in PopulateList always
            ' gets a valid value. For example, an empty "s" gives a range starting today.
            If Not IsDate(lblStartDate.Text) Then
                lblStartDate.Text = Format(Now, "MM/dd/yyyy")
            End If

            If Not IsDate(lblEndDate.Text) Then
                lblEndDate.Text = Format(Now, "MM/dd/yyyy")
            End If

            PopulateList()
            PanelTransferOut.Visible = True
        End If
    End Sub

    Sub PopulateList()
        Dim flxData As New DataTable
        Dim clsBase As New BasePage
        Dim strSQL As String = ""
        Dim filterBrcode As String = ""

        ' Head-office users (brcode "000") get the branch from the query string, or no branch
        ' filter when it is "999". All other users are limited to their own session branch,
        ' whatever the URL says.
        If Session("brcode") = "000" Then
            If brcde <> "999" Then
                filterBrcode = "   and d.brcode='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(brcde, "")) & "'"
            End If
        Else
            filterBrcode = "   and d.brcode='" & Session("brcode") & "'"
        End If

        ' Appending 23:59:59 to the end date makes the range cover the whole last day, even when
        ' transDate holds times.
        strSQL = "select i.transNo," +
                        "       date_format(i.transDate, '%m/%d/%Y') as transdate," +
                        "       ifnull(b.brnme,'') as brnme," +
                        "       ifnull(d.serno,'') as serno," +
                        "       ifnull(d.itemnm,'') as itemnm," +
                        "       format(ifnull(d.price,0),2) as price," +
                        "       format(ifnull(d.discount,0),2) as discount," +
                        "       ifnull(d.usercd,'') as usercd," +
                        "       ifnull(s.sempnm,'') as sempnm," +
                        "       ifnull(i.discountApprovedBy,'') as discountApprovedBy" +
                        " From invl d" +
                        " Left Join invh i on d.transno=i.transNo" +
                        " Left Join Branch b on d.brcode=b.brcode" +
                        " Left Join salesemp s on i.saleper=s.sempcd" +
                        " Where i.`status` = 'Posted'" +
                        "    and ifnull(d.discount,0) > 0 " & filterBrcode &
                        "   and i.transDate between '" & Format(CDate(lblStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(lblEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" +
                        "Order by i.transDate desc, i.transno desc "

        ' BasePage runs the SQL against the database named in the session and returns a DataTable.
        flxData = clsBase.GetSQLQuery(strSQL, Session("dbName"))

        gvList.DataSource = flxData
        gvList.DataBind()
    End Sub

End Class
