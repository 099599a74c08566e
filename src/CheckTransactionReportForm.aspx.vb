Imports System.Data
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Builds a report of check payments (pay type CHK-D) on posted invoices for a date range and
''' branch, shows it in a grid, and offers a print page and an Excel download. On the first request,
''' PopulateBranch fills the branch dropdown and the date boxes default to today before PopulateList
''' queries and binds gvList. Refresh, paging and export all rebind through PopulateList, which
''' reads the current dropdown and date boxes. The session values usercd, brcode and dbName control
''' access and scope. Branch "000" may pick one branch or all of them ("999"), while every other
''' branch is locked to its own code and today's dates.
''' </summary>
Public Class CheckTransactionReportForm
    Inherits System.Web.UI.Page

#Region "Custom Subs and Functions"

    Private Sub CheckTransactionReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Init runs before Load, so the login check and the master-page labels are set before any
        ' query is built.
        InitiatePageDisplay("Check Transaction Report")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' When no user code is in the session, Redirect(url) ends the response, so the label code
        ' below does not run.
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
        ' An empty title shows the change-password and logout links, and any other title shows
        ' only the main-menu link, as it does here.
        If mTitle = "" Then
            lnk = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnk.Visible = False
            lnk = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnk.Visible = True
            lnk = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnk.Visible = True
        Else
            lnk = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnk.Visible = True
            lnk = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnk.Visible = False
            lnk = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnk.Visible = False
        End If
    End Sub

    Public Sub PopulateBranch()
        Dim obj As New BasePage
        Dim dtb As New DataTable
        Dim strSQLQuery As String = ""
        ' Branch "000" gets a made-up '999' "All Branches" row sorted first, then every other
        ' branch except in-transit, variance and repair entries, ordered by name. Other users get
        ' only their own branch, and the dropdown is disabled for them.
        If Session("brcode") = "000" Then
            strSQLQuery = "(select '999' as brCode, 'All Branches' as brnme) " _
                    & "Union ( select brCode,brnme from branch where brCode<>'" & Session("brcode") & "' " _
                    & "       and brnme <> 'In - Transit'" _
                    & "       and brnme <> 'In-Transit'" _
                    & "       and brnme not like '%VARIANCE'" _
                    & "       and brnme not like '%Repair'" _
                    & ") Order by case when brCode='999' then 0 else 1 end, brnme "
            cboBranch.Enabled = True
        Else
            strSQLQuery = "select brCode,brnme from branch where brCode = '" & Session("brcode") & "' " _
                       & "Order by brnme "
            cboBranch.Enabled = False
        End If

        dtb = obj.GetSQLQuery(strSQLQuery, Session("dbName"))

        cboBranch.Items.Clear()
        ' The branch name becomes the item text and the code becomes the value, which PopulateList
        ' reads as SelectedValue.
        For Each row In dtb.Rows
            cboBranch.Items.Add(New ListItem(row("brnme"), row("brCode")))
        Next
    End Sub

    Public Sub PopulateList()
        Dim dtb As New DataTable
        Dim obj As New BasePage
        Dim strSQLQuery As String = ""
        Dim brcde As String = ""
        ' For "000" with "All Branches" (999) selected, no branch filter is added. Otherwise rows
        ' are limited to the selected branch or the session branch.
        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                brcde = "   and d.brcode='" & cboBranch.SelectedValue & "'"
            End If
        Else
            brcde = "   and d.brcode='" & Session("brcode") & "'"
        End If

        ' Empty or unparseable date text is replaced with today, so the CDate conversions in the
        ' query always get a valid date.
        If Not IsDate(txtStartDate.Text) Then txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtEndDate.Text) Then txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

        ' Amounts come back as text formatted with two decimals. The end bound gets 23:59:59
        ' appended, so a start and end on the same day cover that whole day rather than only
        ' midnight.
        strSQLQuery = "select d.transno, " _
                & "       d.isbank, " _
                & "       date_format(d.dtCheck, '%m/%d/%Y') as dtCheck, " _
                & "       ifnull(d.transCode,'') as transCode, " _
                & "       ifnull(d.checkBranch,'') as checkBranch, " _
                & "       format(ifnull(d.payamnt,0),2) as payamnt " _
                & "From inpay1 d Left Join invh i on d.transno=i.transNo " _
                & "Left Join Branch b on d.brcode=b.brcode " _
                & "Where i.`status` = 'Posted' " _
                & "   and d.paytype = 'CHK-D' " _
                & "" & brcde _
                & "   and i.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" _
                & "Order by d.isbank "

        dtb = obj.GetSQLQuery(strSQLQuery, Session("dbName"))
        gvList.DataSource = dtb
        gvList.DataBind()

    End Sub

#End Region

#Region "FORM EVENTS"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' This runs only on the first request. Postbacks keep the dropdown and textbox values from
        ' view state, so the user's choices survive a refresh.
        If Not (IsPostBack) Then
            PopulateBranch()
            txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
            txtEndDate.Text = Format(Now(), "MM/dd/yyyy")
            PopulateList()
            ' Clears any transaction number left over from an earlier selection.
            Session("transNo") = ""
            ' Users outside branch "000" stay on today's dates, which matches their locked branch
            ' dropdown.
            If Session("brcode") <> "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If
        End If
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound
    End Sub

    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' Takes the text of the selected row's second cell as the transaction number, so this
        ' depends on the column order of gvList.
        Dim transNo As String = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = transNo
        Response.Redirect("~/Transactions/Printpage.aspx?m=to&id=" & HttpUtility.UrlEncode(Session("transNo")))
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The data is not cached, so the new page index must be set before PopulateList queries
        ' again and rebinds.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub

    Protected Sub ExportToExcel(sender As Object, e As EventArgs)
        ' Turning paging off before rebinding makes the export contain every row, not just the
        ' current page.
        gvList.AllowPaging = False
        PopulateList()
        Response.Clear()
        Response.AddHeader("content-disposition", "attachment; filename=ReportList.xls")
        Response.ContentType = "application/vnd.ms-excel"
        Response.Charset = ""
        Dim sw As New StringWriter()
        Dim hw As New HtmlTextWriter(sw)

        ' The grid's HTML is sent under an .xls name, and Response.End stops the rest of the page
        ' from being added to the file.
        gvList.RenderControl(hw)
        Response.Output.Write(sw.ToString())
        Response.End()
    End Sub


    ''' <summary>
    ''' An empty override stops ASP.NET from throwing when RenderControl renders the grid outside a
    ''' server-side form tag.
    ''' </summary>
    Overrides Sub VerifyRenderingInServerForm(control As Control)
        ' Verifies that the control is rendered 

    End Sub

#End Region

End Class
