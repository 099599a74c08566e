Imports System.IO
Imports MySql.Data.MySqlClient

''' <summary>
''' Cheques for deposit: the dated cheques taken at the point of sale (inpay1, paytype CHK-D) of
''' posted sales, due on or before the chosen date and not yet deposited, that is with no deposit
''' line (depositl) of the same cheque number and bank.
''' </summary>
Public Class ChequeDueListForm
    Inherits System.Web.UI.Page

#Region "Custom Subs and Functions"

    Private Sub ChequeDueListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Cheque for Deposit Report")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' When the session holds no user code the visitor is sent to the login page, and
        ' Response.Redirect ends the request there, so the master-page labels below are filled
        ' only for a logged-in user.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

        Dim txt As New Label
        txt = CType(Page.Master.FindControl("lblName"), Label)
        txt.Text = Session("usernm")
        txt = CType(Page.Master.FindControl("lblBranch"), Label)
        txt.Text = Session("brnme")
        txt = CType(Page.Master.FindControl("lblDepartment"), Label)
        txt.Text = Session("departmentName")
        txt = CType(Page.Master.FindControl("lblModule"), Label)
        txt.Text = mTitle

        Dim lnk As New LinkButton
        lnk = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
        lnk.Visible = True
        lnk = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
        lnk.Visible = False
        lnk = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
        lnk.Visible = False
    End Sub

    Public Sub PopulateBranch()
        Dim obj As New BasePage
        Dim dtb As New DataTable
        Dim strSQLQuery As String = ""
        ' Head office (branch 000) gets every real branch plus a made-up '999' All Branches row,
        ' leaving out in-transit, variance and repair branches. The ORDER BY puts 999 first and
        ' sorts the rest by name, and only this case leaves the list enabled.
        If Session("brcode") = "000" Then
            strSQLQuery = "(select '999' as brCode, 'All Branches' as brnme) " _
                    & "Union ( select brCode,brnme from branch where brCode<>'000' " _
                    & "       and brnme <> 'In - Transit'" _
                    & "       and brnme <> 'In-Transit'" _
                    & "       and brnme not like '%VARIANCE'" _
                    & "       and brnme not like '%Repair'" _
                    & ") Order by case when brCode='999' then 0 else 1 end, brnme "
            dtb = obj.GetSQLQuery(strSQLQuery, Session("dbName"))
            cboBranch.Enabled = True
        Else
            ' Any other user gets only the own-branch row, bound as a parameter, and the list is
            ' disabled; PopulateList uses the session branch for these users whatever the list
            ' shows.
            Using conn = obj.GetConnection(Session("dbName")), da As New MySqlDataAdapter("select brCode,brnme from branch where brCode = @brcode Order by brnme ", conn)
                da.SelectCommand.Parameters.AddWithValue("@brcode", Session("brcode"))
                da.Fill(dtb)
            End Using
            cboBranch.Enabled = False
        End If

        cboBranch.Items.Clear()
        For Each row In dtb.Rows
            ' Each item shows the branch name and carries the branch code as its value, which
            ' PopulateList reads through SelectedValue.
            cboBranch.Items.Add(New ListItem(row("brnme"), row("brCode")))
        Next
    End Sub

    Public Sub PopulateList()
        Dim dtb As New DataTable
        Dim obj As New BasePage
        Dim brcde As String = ""

        ' A missing or invalid date falls back to today, as in the cheque transaction report's print.
        If Not IsDate(txtDueDate.Text) Then txtDueDate.Text = Format(Now(), "MM/dd/yyyy")

        ' Head office may choose a branch (999 is all of them); other users see their own branch.
        If Session("brcode") <> "000" Then
            brcde = Session("brcode")
        ElseIf cboBranch.SelectedValue <> "999" Then
            ' When head office picks 999, brcde stays empty, and the query's (@brcode = '' or ...)
            ' test then drops the branch filter.
            brcde = cboBranch.SelectedValue
        End If

        ' The Posted test on invh also removes payments with no matching sale, so the left join
        ' keeps only posted sales. Amount and date come back as preformatted text for display.
        Dim strSQLQuery As String = "select d.isbank, " _
                & "       date_format(d.dtCheck, '%m/%d/%Y') as dtCheck, " _
                & "       ifnull(d.transCode,'') as transCode, " _
                & "       ifnull(d.checkBranch,'') as checkBranch, " _
                & "       format(ifnull(d.payamnt,0),2) as payamnt " _
                & "From inpay1 d Left Join invh i on d.transno=i.transNo " _
                & "Where i.`status` = 'Posted' " _
                & "   and d.paytype = 'CHK-D' " _
                & "   and (@brcode = '' or d.brcode = @brcode) " _
                & "   and d.dtCheck <= @dueDate " _
                & "   and not exists (select 1 from depositl l where l.chequeNo = d.transCode and l.bank = d.isbank) " _
                & "Order by d.dtCheck, d.isbank "

        Using conn = obj.GetConnection(Session("dbName")), da As New MySqlDataAdapter(strSQLQuery, conn)
            da.SelectCommand.Parameters.AddWithValue("@brcode", brcde)
            ' The chosen day is pushed to its last second, so a chosen day D becomes D 23:59:59
            ' and cheques stamped with any time on D still count. CDate is safe here because the
            ' date was checked and defaulted above.
            da.SelectCommand.Parameters.AddWithValue("@dueDate", CDate(txtDueDate.Text).Date.AddDays(1).AddSeconds(-1))
            da.Fill(dtb)
        End Using
        gvList.DataSource = dtb
        gvList.DataBind()
    End Sub

#End Region

#Region "FORM EVENTS"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The list is built only on the first request; later postbacks rebuild it only through
        ' paging, refresh or export.
        If Not (IsPostBack) Then
            PopulateBranch()
            txtDueDate.Text = Format(Now(), "MM/dd/yyyy")
            PopulateList()
            ' Non-head-office users cannot change the due date, so they always see cheques due up
            ' to today.
            If Session("brcode") <> "000" Then txtDueDate.Enabled = False
        End If
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The grid keeps no data source between requests, so each page change runs the query
        ' again.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        ' Going back to page 0 keeps the grid from asking for a page that the new filter may no
        ' longer have.
        gvList.PageIndex = 0
        PopulateList()
    End Sub

    Protected Sub ExportToExcel(sender As Object, e As EventArgs)
        ' With paging off, one bind renders every row, and that HTML is sent as the .xls download;
        ' Response.End stops the rest of the page from being appended.
        gvList.AllowPaging = False
        PopulateList()
        Response.Clear()
        Response.AddHeader("content-disposition", "attachment; filename=ChequeDueList.xls")
        Response.ContentType = "application/vnd.ms-excel"
        Response.Charset = ""
        Dim sw As New StringWriter()
        Dim hw As New HtmlTextWriter(sw)

        gvList.RenderControl(hw)
        Response.Output.Write(sw.ToString())
        Response.End()
    End Sub

    ''' <summary>
    ''' Leaving the override empty skips the base check that throws when a control is rendered
    ''' outside a server form.
    ''' </summary>
    Overrides Sub VerifyRenderingInServerForm(control As Control)
        ' The export renders the grid outside the form.
    End Sub

#End Region

End Class
