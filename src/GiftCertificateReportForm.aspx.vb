' A gift certificate report lists posted payment rows whose paytype is 'GC' for a date range and
' branch. It supports paging, selecting a row to open a print page, and export to Excel. The first
' load fills the branch list, sets both dates to today and binds the grid. Refresh, paging and
' export all rebuild the grid through PopulateList, which reads the current control values each
' time. Users whose session branch is "000" can choose any branch and date range; other users are
' fixed to their own branch.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports MySql.Data.MySqlClient
Public Class GiftCertificateReportForm
    Inherits System.Web.UI.Page

    Private Sub GiftCertificateReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Gift Certificate Report")
    End Sub
    ''' <summary>
    ''' Redirects to the login page when no user code is in the session. It copies the session user,
    ''' branch and department into the master page labels. An empty title shows the password and
    ''' logout links and hides the main menu link; any other title does the reverse, as for the
    ''' non-empty title passed from Init.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim label As New Label
        label = Page.Master.FindControl("lblName")
        label.Text = Session("usernm")
        label = Page.Master.FindControl("lblBranch")
        label.Text = Session("brnme")
        label = Page.Master.FindControl("lblDepartment")
        label.Text = Session("departmentName")
        label = Page.Master.FindControl("lblModule")
        label.Text = mTitle

        Dim lbLink As New LinkButton

        If mTitle = "" Then
            lbLink = Page.Master.FindControl("MainMenuLink")
            lbLink.Visible = False
            lbLink = Page.Master.FindControl("ChangePasswordLink")
            lbLink.Visible = True
            lbLink = Page.Master.FindControl("LogoutLink")
            lbLink.Visible = True
        Else
            lbLink = Page.Master.FindControl("MainMenuLink")
            lbLink.Visible = True
            lbLink = Page.Master.FindControl("ChangePasswordLink")
            lbLink.Visible = False
            lbLink = Page.Master.FindControl("LogoutLink")
            lbLink.Visible = False
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateBranch()

            txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
            txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

            PopulateList()
            Session("transNo") = ""

            ' Users outside "000" cannot edit the dates, so their report always covers the
            ' defaults set above.
            If Session("brcode") <> "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If

        End If
    End Sub
    Sub PopulateBranch()
        Dim bp As New BasePage
        Dim htBranch As New DataTable
        Dim strSQL As String = ""

        If Session("brcode") = "000" Then
            ' For "000" users, a synthetic '999' "All Branches" row is unioned in and sorted first
            ' by the CASE, followed by real branches by name. "000" itself and the transit,
            ' variance and repair branches are left out.
            strSQL = "(select '999' as brCode, 'All Branches' as brnme) " _
            & "Union ( select brCode,brnme from branch where brCode<>'" & Session("brcode") & "' " _
            & "       and brnme <> 'In - Transit'" _
            & "       and brnme <> 'In-Transit'" _
            & "       and brnme not like '%VARIANCE'" _
            & "       and brnme not like '%Repair'" _
            & ") Order by case when brCode='999' then 0 else 1 end, brnme "

            cboBranch.Enabled = True
        Else
            strSQL = "select brCode,brnme from branch where brCode = '" & Session("brcode") & "' " _
           & "Order by brnme "

            cboBranch.Enabled = False
        End If
        htBranch = bp.GetSQLQuery(strSQL, Session("dbName"))
        cboBranch.Items.Clear()
        ' Each row becomes an item with brnme as its text and brCode as its value. With no
        ' explicit selection, the first item counts as selected, so a "000" user starts on All
        ' Branches.
        For Each objRow As Object In htBranch.Rows
            cboBranch.Items.Add(New ListItem(objRow("brnme"), objRow("brCode")))
        Next
    End Sub
    Sub PopulateList()
        Dim htData As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        Dim strbranch As String = ""

        ' Unparsable dates are reset to today before the CDate calls below, so those conversions
        ' receive a valid date.
        If Not IsDate(txtStartDate.Text) Then txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtEndDate.Text) Then txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

        If Session("brcode") = "000" Then
            ' "999" adds no branch condition, so every branch's rows are returned.
            If cboBranch.SelectedValue <> "999" Then
                strbranch = "   and d.brcode='" & MySqlHelper.EscapeString(If(cboBranch.SelectedValue, "")) & "'"
            End If
        Else
            strbranch = "   and d.brcode='" & Session("brcode") & "'"
        End If

        strSQL = "select d.transno, " _
       & "       d.isbank, " _
       & "       ifnull(d.transCode,'') as transCode, " _
       & "       date_format(d.dtCheck, '%m/%d/%Y') as dtCheck, " _
       & "       format(ifnull(d.payamnt,0),2) as payamnt " _
       & "From inpay1 d " _
       & "Left Join invh i on d.transno=i.transNo " _
       & "Left Join Branch b on d.brcode=b.brcode " _
       & "Where i.`status` = 'Posted' " _
       & "   and d.paytype = 'GC' " _
       & strbranch _
       & "   and i.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' " _
       & "and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" _
       & "Order by d.isbank "

        htData = bp.GetSQLQuery(strSQL, Session("dbName"))

        gvList.DataSource = htData
        gvList.DataBind()
    End Sub


    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim transNo As String

        ' The second cell's text is taken as the transaction number, so reordering the grid's
        ' columns changes what is passed to the print page.
        transNo = gvList.SelectedRow.Cells(1).Text

        Session("transNo") = transNo
        ' The number is URL-encoded and sent with m=to.
        Response.Redirect("~/Transactions/Printpage.aspx?m=to&id=" & HttpUtility.UrlEncode(Session("transNo")))

    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)

        ' The grid is bound by hand, so it must be re-queried after the page index changes.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub


    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub

    Protected Sub ExportToExcel(sender As Object, e As EventArgs)
        ' With paging off, PopulateList binds every row, so the export contains the whole result
        ' rather than the current page.
        gvList.AllowPaging = False


        PopulateList()

        Response.Clear()
        Response.AddHeader("content-disposition", "attachment; filename=ReportList.xls")
        Response.ContentType = "application/vnd.ms-excel"
        Response.Charset = ""
        Dim sw As New StringWriter()
        Dim hw As New HtmlTextWriter(sw)

        'To Export all pages
        gvList.RenderControl(hw)

        ' The grid's rendered HTML table becomes the body of the attachment, sent with an Excel
        ' content type.
        Response.Output.Write(sw.ToString())
        Response.End()
    End Sub

    ''' <summary>
    ''' This empty override keeps ASP.NET from throwing when ExportToExcel renders gvList outside
    ''' the server form.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(control As Control)
    End Sub

End Class
