' Renders a sales report of posted invoices over a date range. Page_Load reads the range and
' branch from the query string, then calls PopulateList once on first load. PopulateList builds
' one branch filter and date window shared by three queries run through BasePage.GetSQLQuery. It
' binds the line items and per-payment-type sums to two grids and adds up cash, other and total
' amounts into labels.
Imports MySql.Data.MySqlClient

Public Class DailySalesReportForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set in Page_Load from the b query value and read by PopulateList. It is empty on postbacks,
    ''' but PopulateList only runs on first load.
    ''' </summary>
    Dim brcde As string = ""

    Private Sub DailySalesReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Runs at Init, before Load, so a request without a user code never reaches the queries.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then

            lblStartDate.Text = Request.QueryString("s")
            lblEndDate.Text = Request.QueryString("e")
            brcde = Request.QueryString("b")
            lblBranch.Text = Server.HtmlEncode(Request.QueryString("bn"))

            ' PopulateList parses these labels with CDate. Any value IsDate rejects is replaced
            ' with today's date so that conversion cannot fail.
            If Not IsDate(lblStartDate.Text) Then
                lblStartDate.Text = Format(Now(), "MM/dd/yyyy")
            End If

            If Not IsDate(lblEndDate.Text) Then
                lblEndDate.Text = Format(Now(), "MM/dd/yyyy")
            End If

            PopulateList()

            PanelTransferOut.Visible = True

        End If
    End Sub

    Sub PopulateList()

        Dim dt As New DataTable
        Dim base As New BasePage

        Dim sqlQuerystring As String = ""
        Dim brncd As String = ""

        ' Users of branch 000 choose a branch through b, and 999 leaves the filter empty so every
        ' branch is reported. Any other user is held to their own session branch whatever b says.
        If Session("brcode") = "000" Then 'main warehouse
            If brcde <> "999" Then
                brncd = "   and i.brcode='" & MySqlHelper.EscapeString(brcde & "") & "'"
            End If
        Else
            brncd = "   and i.brcode='" & MySqlHelper.EscapeString(CStr(Session("brcode")) & "") & "'"
        End If

        ' The end bound has 23:59:59 appended, so transactions throughout the end day are included
        ' rather than only those at midnight.
        sqlQuerystring = "select i.transNo, " & _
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
                         "Where i.`status` = 'Posted' " & brncd & _
                         "   and i.transDate between '" & Format(CDate(lblStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(lblEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" & _
                         "Order by i.transDate, i.transno "

        dt = base.GetSQLQuery(sqlQuerystring, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()

        Dim dtp As New DataTable

        ' Groups payments by type. The Having clause drops types whose summed amount is not
        ' positive.
        sqlQuerystring = "select ifnull(PT.paynm,'') as paynm, " &
                         "       format(ifnull(sum(p.payamnt),0), 2) as payamnt " &
                         "From invh i " &
                         "Left Join inpay1 p on i.transNo=p.transNo " &
                         "Left Join payType PT on P.payType = PT.paycd " &
                         "Where i.`status` = 'Posted' " & brncd &
                         "   and i.transDate between '" & Format(CDate(lblStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(lblEndDate.Text), "yyyy-MM-dd") & " 23:59:59' " &
                         "Group By p.payType " &
                         "Having payamnt > 0 " &
                         "Order by PT.`Type`, PT.paynm "

        dtp = base.GetSQLQuery(sqlQuerystring, Session("dbName"))

        gripPay.DataSource = dtp
        gripPay.DataBind()

        ' The totals are kept in the label text itself and read back with CDbl on each row.
        lblTotalCash.Text = 0
        lblTotalOther.Text = 0
        lblTotalSales.Text = 0

        sqlQuerystring = "select i.transNo, " &
                         "       date_format(i.transDate, '%m/%d/%Y') as transdate, " &
                         "       ifnull(p.payType,'') as payType, " &
                         "       ifnull(p.payamnt,0) as payamnt " &
                         "From invh i " &
                         "Left Join inpay1 p on i.transNo=p.transNo " &
                         "Where i.`status` = 'Posted' " & brncd &
                         "   and i.transDate between '" & Format(CDate(lblStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(lblEndDate.Text), "yyyy-MM-dd") & " 23:59:59' "

        dt = base.GetSQLQuery(sqlQuerystring, Session("dbName"))

        For Each row In dt.Rows
            ' UCase makes the match case-insensitive. Invoices with no payment row come back with
            ' an empty type and zero amount, so they go to Other without changing it. Example:
            ' rows CASH 100 and card 50 give Cash 100.00, Other 50.00 and Sales 150.00.
            If UCase(row("payType")) = "CASH" Then
                lblTotalCash.Text = CDbl(lblTotalCash.Text) + CDbl(row("payamnt"))
            Else
                lblTotalOther.Text = CDbl(lblTotalOther.Text) + CDbl(row("payamnt"))
            End If
            lblTotalSales.Text = CDbl(lblTotalSales.Text) + CDbl(row("payamnt"))
        Next

        lblTotalCash.Text = FormatNumber(CDbl(lblTotalCash.Text), 2)
        lblTotalOther.Text = FormatNumber(CDbl(lblTotalOther.Text), 2)
        lblTotalSales.Text = FormatNumber(CDbl(lblTotalSales.Text), 2)

    End Sub

End Class
