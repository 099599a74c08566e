' Shows a daily sales report of posted invoices for a branch and date range, with detail rows,
' per-payment-type sums and cash/other/total figures. Init checks the session and fills the master
' page header. The first load fills the branch list, sets both dates to today and builds the
' report. PopulateList runs three queries that share one branch filter and one date range, and
' every grid event or button runs it again. Session values "usercd", "brcode" and "dbName" drive
' access, filtering and the target database.
Imports System.IO
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class SaleReportForm
    Inherits System.Web.UI.Page
    Private Sub SaleReportForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.InitiatePageDisplay("Daily Sales Report")
    End Sub
    ''' <summary>
    ''' Sends the visitor to the login page when "usercd" is missing from the session, then copies
    ''' the user, branch and department names from the session into the master page labels. An empty
    ''' title shows the change-password and logout links and hides the main-menu link. Any other
    ''' title does the reverse.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        'Checks Session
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

        Dim oMainMenu As New LinkButton

        ' Init passes "Daily Sales Report", so this page takes the Else branch.
        If mTitle = "" Then
            oMainMenu = Page.Master.FindControl("MainMenuLink")
            oMainMenu.Visible = False
            oMainMenu = Page.Master.FindControl("ChangePasswordLink")
            oMainMenu.Visible = True
            oMainMenu = Page.Master.FindControl("LogoutLink")
            oMainMenu.Visible = True
        Else
            oMainMenu = Page.Master.FindControl("MainMenuLink")
            oMainMenu.Visible = True
            oMainMenu = Page.Master.FindControl("ChangePasswordLink")
            oMainMenu.Visible = False
            oMainMenu = Page.Master.FindControl("LogoutLink")
            oMainMenu.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Runs only on the first request. PopulateBranch must run before PopulateList, because
    ''' PopulateList reads cboBranch.SelectedValue for head-office users.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If IsPostBack = False Then
            PopulateBranch()

            txtStartDate.Text = Format(Now, "MM/dd/yyyy")
            txtEndDate.Text = Format(Now, "MM/dd/yyyy")

            PopulateList()

            ' Clears any transaction number left by an earlier row selection.
            Session("transNo") = ""
            ' Only users of branch "000" can edit the dates. Everyone else stays on today's
            ' defaults.
            If Session("brcode") <> "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If
        End If
    End Sub
    
    ''' <summary>
    ''' Head office ("000") gets a pseudo entry '999' "All Branches" first, followed by every other
    ''' branch sorted by name. Its own code and the transit, service, variance and repair branches
    ''' are left out. Any other branch sees only itself, in a disabled list.
    ''' </summary>
    Sub PopulateBranch()
        Dim [myBase] As New BasePage
        Dim dt As New DataTable
        Dim sqlstr As String = ""

        If Session("brcode") = "000" Then
            sqlstr = "(select '999' as brCode, 'All Branches' as brnme) " _
                    & "Union " _
                    & "( select brCode,brnme from branch " _
                    & "where brCode<>'" & MySqlHelper.EscapeString(CStr(Session("brcode"))) & "' " _
                    & "       and brnme <> 'In - Transit'" _
                    & "       and brnme <> 'Service'" _
                    & "       and brnme <> 'In-Transit'" _
                    & "       and brnme not like '%VARIANCE'" _
                    & "       and brnme not like '%Repair'" _
                    & ") Order by case when brCode='999' then 0 else 1 end, brnme "
            cboBranch.Enabled = True
        Else
            sqlstr = "select brCode,brnme from branch " _
                    & "where brCode = '" & MySqlHelper.EscapeString(CStr(Session("brcode"))) & "' " _
                    & "Order by brnme "
            cboBranch.Enabled = False
        End If
        dt = [myBase].GetSQLQuery(sqlstr, Session("dbName"))
        ' Clearing first keeps entries from doubling if this method runs again.
        cboBranch.Items.Clear()
        For Each r In dt.Rows
            cboBranch.Items.Add(New ListItem(r("brnme"), r("brCode")))
        Next
    End Sub
    ''' <summary>
    ''' Builds the branch filter in txt. Head office with '999' adds no filter and so covers all
    ''' branches. Choosing "012" appends "and i.brcode='012'". Other users are always limited to
    ''' their session branch.
    ''' </summary>
    Sub PopulateList()
        Dim dt As New DataTable
        Dim sqlstr As String = ""
        Dim [myBase] As New BasePage
        Dim txt As String = ""

        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                txt = "   and i.brcode='" & MySqlHelper.EscapeString(cboBranch.SelectedValue) & "'"
            End If
        Else
            txt = "   and i.brcode='" & MySqlHelper.EscapeString(CStr(Session("brcode"))) & "'"
        End If
        If Not IsDate(txtStartDate.Text) Then txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtEndDate.Text) Then txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

        ' The end date gets 23:59:59 so its whole day is included; a one-day range runs from
        ' midnight to 23:59:59 of that date. A box that holds no date falls back to today.
        sqlstr = _
            "select i.transNo, " & _
            "       date_format(i.transDate, '%m/%d/%Y') as transdate, " & _
            "       ifnull(i.invNo,'') as invNo, " & _
            "       ifnull(i.orNo,'') as orNo, " & _
            "       ifnull(s.sempnm,'') as sempnm, " & _
            "       format(ifnull(p.amntpaid,0),2) as amntpaid, " & _
            "       ifnull(d.serno,'') as serno, " & _
            "       ifnull(d.itemnm,'') as itemnm, " & _
            "       format(ifnull(d.price,0),2) as price, " & _
            "       format(ifnull(d.discount,0),2) as discount, " & _
            "       ifnull(i.payType,'') as payType " & _
            "From invl d " & _
            "Left Join invh i on d.transno=i.transNo " & _
            "Left Join inpay2 p on i.transNo=p.transNo " & _
            "Left Join salesemp s on i.saleper=s.sempcd " & _
            "Where i.`status` = 'Posted' " & _
            txt & _
            "   and i.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" & _
            "Order by i.transDate, i.transno "
        ' Detail lines are joined to their headers and to inpay2. An invoice with several lines or
        ' several inpay2 rows appears once for each combination.
        dt = [myBase].GetSQLQuery(sqlstr, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()

        Dim dtpay As New DataTable
        ' Sums inpay1 amounts by payment type and orders the groups by the type's Type column,
        ' then by its name.
        sqlstr = _
            "select ifnull(PT.paynm,'') as paynm, " & _
            "       format(ifnull(sum(p.payamnt),0), 2) as payamnt " & _
            "From invh i " & _
            "Left Join inpay1 p on i.transNo=p.transNo " & _
            "Left Join payType PT on P.payType = PT.paycd " & _
            "Where i.`status` = 'Posted' " & _
            txt & _
            "   and i.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59' " & _
            "Group By p.payType " & _
            "Having payamnt > 0 " & _
            "Order by PT.`Type`, PT.paynm "
        dtpay = [myBase].GetSQLQuery(sqlstr, Session("dbName"))
        gripPay.DataSource = dtpay
        gripPay.DataBind()

        ' The label texts serve as running totals. VB turns "0" + 150.5 into the number 150.5, so
        ' each += adds numerically.
        lblTotalCash.Text = 0
        lblTotalOther.Text = 0
        lblTotalSales.Text = 0
        sqlstr = _
            "select i.transNo, " & _
            "       date_format(i.transDate, '%m/%d/%Y') as transdate, " & _
            "       ifnull(p.payType,'') as payType, " & _
            "       ifnull(p.payamnt,0) as payamnt " & _
            "From invh i " & _
            "Left Join inpay1 p on i.transNo=p.transNo " & _
            "Where i.`status` = 'Posted' " & _
            txt & _
            "   and i.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59' "
        dt = [myBase].GetSQLQuery(sqlstr, Session("dbName"))
        For Each r In dt.Rows
            ' The comparison ignores case, so "cash" or "Cash" counts as cash. Any other type goes
            ' to other, including the empty type of an invoice with no inpay1 row, which adds 0.
            Select Case UCase(r("payType"))
                Case "CASH"
                    lblTotalCash.Text += CDbl(r("payamnt"))
                Case Else
                    lblTotalOther.Text += CDbl(r("payamnt"))
            End Select
            ' Every row also adds to the total, so the total equals cash plus other.
            lblTotalSales.Text += CDbl(r("payamnt"))
        Next
        
        ' With the sums done, the labels are shown with two decimals, so 1234.5 becomes "1,234.50"
        ' under a culture that groups by thousands.
        lblTotalCash.Text = FormatNumber(CDbl(lblTotalCash.Text), 2)
        lblTotalOther.Text = FormatNumber(CDbl(lblTotalOther.Text), 2)
        lblTotalSales.Text = FormatNumber(CDbl(lblTotalSales.Text), 2)
   
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound

    End Sub
    ''' <summary>
    ''' Reads the transaction number from the second cell of the chosen row, keeps it in the session
    ''' and opens the print page with it URL-encoded.
    ''' </summary>
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim transNo As String = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = transNo
        Response.Redirect("~/Transactions/Printpage.aspx?m=to&id=" & HttpUtility.UrlEncode(Session("transNo")))
    End Sub
    ''' <summary>
    ''' The data is not kept between requests, so the grid is rebuilt from the database after the
    ''' page index changes.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        Me.PopulateList()
    End Sub
    ''' <summary>
    ''' Rebuilds the report from the current branch and date values.
    ''' </summary>
    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub
    ''' <summary>
    ''' Paging is turned off first, so PopulateList binds every row. The grid's HTML is then sent as
    ''' an .xls attachment. Response.End stops the rest of the page from being written after the
    ''' file.
    ''' </summary>
    Protected Sub ExportToExcel(sender As Object, e As EventArgs)
        gvList.AllowPaging = False
        PopulateList()

        Response.Clear()
        Response.AddHeader("content-disposition", "attachment; filename=ReportList.xls")
        Response.ContentType = "application/vnd.ms-excel"
        Response.Charset = ""
        Dim sw As New StringWriter()
        Dim hw As New HtmlTextWriter(sw)
        gvList.RenderControl(hw)
        Response.Output.Write(sw.ToString())
        Response.End()
      End Sub
    ''' <summary>
    ''' Left empty so that RenderControl in ExportToExcel can render the grid outside the page's
    ''' server form without ASP.NET's form check throwing.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(control As Control)
    End Sub
End Class
