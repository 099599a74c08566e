' Runs the interactive discount report, listing posted sale lines with a discount above zero. Init
' checks the login and fills the master page's header labels and links from the session. On the
' first load, the page fills the branch dropdown, sets both dates to today and builds the grid.
' PopulateList reads the dropdown and date boxes, so PopulateBranch must run before it. Refresh,
' paging and Excel export all rebuild the list through PopulateList. Selecting a row stores its
' transaction number in the session and opens the print page.
Imports System.Data
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls


Partial Public Class DiscountReportForm
    Inherits System.Web.UI.Page

    Private Sub DiscountReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Discount Report")
    End Sub


    ''' <summary>
    ''' Called from Init so the master page's controls are set before Load. An empty title shows the
    ''' change-password and logout links and hides the main-menu link. Any other title, such as
    ''' "Discount Report", does the reverse.
    ''' </summary>
    Public Sub InitiatePageDisplay(mTitle As String)

        ' The redirect happens before the session values are copied into the master page's labels.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' FindControl returns the master page's own control, so the new Label is only a
        ' placeholder that gets replaced.
        Dim labelData As New Label
        labelData = Page.Master.FindControl("lblName")
        labelData.Text = Session("usernm")
        labelData = Page.Master.FindControl("lblBranch")
        labelData.Text = Session("brnme")
        labelData = Page.Master.FindControl("lblDepartment")
        labelData.Text = Session("departmentName")

        labelData = Page.Master.FindControl("lblModule")
        labelData.Text = mTitle

        Dim MainMenuButton As New LinkButton
        If mTitle = "" Then
            MainMenuButton = Page.Master.FindControl("MainMenuLink")
            MainMenuButton.Visible = False

            MainMenuButton = Page.Master.FindControl("ChangePasswordLink")
            MainMenuButton.Visible = True

            MainMenuButton = Page.Master.FindControl("LogoutLink")
            MainMenuButton.Visible = True
        Else
            MainMenuButton = Page.Master.FindControl("MainMenuLink")
            MainMenuButton.Visible = True

            MainMenuButton = Page.Master.FindControl("ChangePasswordLink")
            MainMenuButton.Visible = False

            MainMenuButton = Page.Master.FindControl("LogoutLink")
            MainMenuButton.Visible = False
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then
            PopulateBranch()

            txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
            txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

            PopulateList()

            ' Clears any transaction left over from an earlier row selection.
            Session("transNo") = ""

            ' Branch users keep the default range of today's date because they cannot edit either
            ' date box.
            If Session("brcode") <> "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If


        End If
    End Sub

    Sub PopulateBranch()
        Dim clsBase As New BasePage
        Dim flx As New DataTable
        Dim strSQL As String = ""

        ' Head office gets an "All Branches" row with code "999" at the top. It is followed by
        ' every other branch except its own, the in-transit branches, and the branches whose names
        ' end in VARIANCE or Repair. The CASE in ORDER BY keeps "999" first and sorts the rest by
        ' name.
        If Session("brcode") = "000" Then
            strSQL = "(select '999' as brCode, 'All Branches' as brnme) " +
            "Union " +
            "( select brCode,brnme from branch where brCode<>'" & Session("brcode") & "' " +
            "       and brnme <> 'In - Transit'" +
            "       and brnme <> 'In-Transit'" +
            "       and brnme not like '%VARIANCE'" +
            "       and brnme not like '%Repair') " +
            "Order by case when brCode='999' then 0 else 1 end, brnme "

            cboBranch.Enabled = True
        Else
            ' Branch users see only their own branch, and the dropdown is locked.
            strSQL = "select brCode,brnme from branch where brCode = '" & Session("brcode") & "' " +
               "Order by brnme "
            cboBranch.Enabled = False

        End If

        flx = clsBase.GetSQLQuery(strSQL, Session("dbName"))

        cboBranch.Items.Clear()

        ' Each item shows brnme and carries brCode as its value, which PopulateList reads through
        ' SelectedValue.
        For Each r In flx.Rows
            cboBranch.Items.Add(New ListItem(r("brnme"), r("brCode")))
        Next

    End Sub
    Sub PopulateList()
        Dim flxData As New DataTable
        Dim clsBase As New BasePage
        Dim strSQL As String = ""
        Dim filterBrcode As String = ""

        ' Invalid dates are reset to today, and the reset value is written back into the boxes so
        ' the user sees which range was used.
        If Not IsDate(txtStartDate.Text) Then txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtEndDate.Text) Then txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

        ' Only head office can pick a branch. "999" removes the filter, and branch users are
        ' always held to their session branch.
        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                filterBrcode = "   and d.brcode='" & MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(cboBranch.SelectedValue, "")) & "'"
            End If
        Else
            filterBrcode = "   and d.brcode='" & Session("brcode") & "'"
        End If

        ' Returns one row per discounted invoice line. The end date gets 23:59:59 so the whole
        ' last day is included, and rows are sorted newest first.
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
                        "   and i.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" +
                        "Order by i.transDate desc, i.transno desc "

        ' BasePage runs the query against the session's database.
        flxData = clsBase.GetSQLQuery(strSQL, Session("dbName"))

        gvList.DataSource = flxData
        gvList.DataBind()
    End Sub

    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound

    End Sub


    ''' <summary>
    ''' Cells(1) is the grid's second column, which is expected to hold the transaction number. The
    ''' number is URL-encoded and passed to the print page with m=to.
    ''' </summary>
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim row As GridViewRow
        row = gvList.SelectedRow
        Dim transNo As String = row.Cells(1).Text
        Session("transNo") = transNo


        Response.Redirect("~/Transactions/Printpage.aspx?m=to&id=" & HttpUtility.UrlEncode(Session("transNo")))
    End Sub

    ''' <summary>
    ''' A GridView does not keep its DataSource across postbacks, so the data is queried and bound
    ''' again after the page index changes.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub

    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub

    ''' <summary>
    ''' Turning off paging and rebinding puts every matching row into the export, not just the
    ''' current page. The grid is rendered as HTML and sent as an .xls attachment. Response.End
    ''' stops the rest of the page from being rendered into the file.
    ''' </summary>
    Protected Sub ExportToExcel(sender As Object, e As EventArgs)
        gvList.AllowPaging = False
        PopulateList()

        Response.Clear()
        Response.AddHeader("content-disposition", "attachment; filename=ReportList.xls")
        Response.ContentType = "application/vnd.ms-excel"
        Response.Charset = ""
        Dim sw As System.IO.StringWriter = New System.IO.StringWriter()
        Dim hw As System.Web.UI.HtmlTextWriter = New System.Web.UI.HtmlTextWriter(sw)
        gvList.RenderControl(hw)
        Response.Output.Write(sw.ToString())
        Response.End()
    End Sub

    ''' <summary>
    ''' Left empty so that RenderControl on gvList outside the server form does not throw the usual
    ''' ASP.NET exception during the export.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(control As Control)
    End Sub


End Class
