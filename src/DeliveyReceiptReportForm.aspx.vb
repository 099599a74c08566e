' Shows a delivery receipt report page that lists posted transfer-out records by destination
' branch and date range. Init sets the master page's header labels and menu links from the
' session. The first load fills the branch list, defaults both dates to today, queries, and clears
' Session("transNo"). Paging and refresh re-run the same query. Selecting a row stores its
' transaction number in the session and redirects to a print page. Export re-binds the grid
' without paging and streams its rendered HTML as an Excel download.
Imports QCore.BaseClass
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports MySql.Data.MySqlClient

Public Class DeliveyReceiptReportForm
    Inherits System.Web.UI.Page

    Private Sub DeliveyReceiptReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Delivery Receipt")
    End Sub


    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' With a single argument, Response.Redirect ends the response, so no Exit Sub is needed
        ' here.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

        Dim mLabel As New Label
        mLabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        mLabel.Text = Session("usernm")
        mLabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        mLabel.Text = Session("brnme")
        mLabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        mLabel.Text = Session("departmentName")
        mLabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        mLabel.Text = mTitle
        Dim plink As New LinkButton
        ' An empty title shows the password and logout links and hides the main menu, while any
        ' other title does the reverse. Init always passes a non-empty title.
        If mTitle = "" Then
            plink = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            plink.Visible = False
            plink = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            plink.Visible = True
            plink = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            plink.Visible = True
        Else
            plink = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            plink.Visible = True
            plink = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            plink.Visible = False
            plink = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            plink.Visible = False
        End If

    End Sub
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If IsPostBack = False Then
            PopulateBranch()
            txtStartDate.Text = VB.Format(Now, "MM/dd/yyyy")
            txtEndDate.Text = VB.Format(Now, "MM/dd/yyyy")
            PopulateList()

            Session("transNo") = ""

        End If
    End Sub

    Sub PopulateBranch()
        Dim dt As New DataTable

        Dim sql As String = ""
        Dim bfunc As New BasePage

        ' A "000" session gets a synthetic "All Branches" row with code 999. The ORDER BY case
        ' expression keeps it at the top. It also gets every branch except its own and
        ' "In-Transit". Any other session sees only its own branch, with the list disabled.
        If Session("brcode") = "000" Then
            sql = "(select '999' as brCode, 'All Branches' as brnme) " &
                    "Union ( select brCode,brnme from branch where brCode<>'" & MySqlHelper.EscapeString(CStr(Session("brcode")) & "") & "' " &
                    "       and brnme <> 'In-Transit'" &
                    ") Order by case when brCode='999' then 0 else 1 end, brnme "
            cboBranch.Enabled = True
        Else
            sql = "select brCode,brnme from branch where brCode = '" & MySqlHelper.EscapeString(CStr(Session("brcode")) & "") & "' " &
                    "Order by brnme "
            cboBranch.Enabled = False

        End If
        dt = bfunc.GetSQLQuery(sql, Session("dbName"))

        ' The list is cleared before refilling, so calling this again does not duplicate entries.
        cboBranch.Items.Clear()
        For Each sdr In dt.Rows
            cboBranch.Items.Add(New ListItem(sdr("brnme"), sdr("brCode")))
        Next
    End Sub

    Sub PopulateList()
        Dim dt As New DataTable

        Dim sql As String = ""
        Dim bfunc As New BasePage

        Dim crit As String = ""

        ' A selected value of "999" adds no destination filter. Non-"000" sessions are always
        ' limited to their own branch, regardless of the dropdown.
        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                crit = "   and t.tobrncd='" & MySqlHelper.EscapeString(cboBranch.SelectedValue & "") & "'"
            End If
        Else
            crit = "   and t.tobrncd='" & MySqlHelper.EscapeString(CStr(Session("brcode")) & "") & "'"
        End If

        ' Invalid text is reset to today both on screen and before CDate below, so the conversion
        ' cannot fail.
        If Not IsDate(txtStartDate.Text) Then txtStartDate.Text = VB.Format(Now, "MM/dd/yyyy")
        If Not IsDate(txtEndDate.Text) Then txtEndDate.Text = VB.Format(Now, "MM/dd/yyyy")

        sql = "select t.transno,        date_format(t.transDate, '%m/%d/%Y') as transDate,        b.brnme as 'Origin',        t.ttlqty as qty,        t.nobox,        t.remarks" &
                " From trout t" &
                " Left Join branch B on t.brCode=B.brcode" &
                " Where t.`status` = 'Posted' " & crit &
                "   and t.transDate between '" & VB.Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & VB.Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" &
                 "Order by t.transDate, t.transno "

        dt = bfunc.GetSQLQuery(sql, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()

    End Sub


    Protected Sub gvList_RowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs) Handles gvList.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Only data rows get hover highlighting. Header and footer rows are left unchanged.
            e.Row.Attributes("onmouseover") = "this.style.backgroundColor='#80cbc4';"
            e.Row.Attributes("onmouseout") = "this.style.backgroundColor='white';"
        End If
    End Sub
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        Dim row As GridViewRow = gvList.SelectedRow

        ' The second cell's text is taken as the transaction number, so reordering the grid's
        ' columns changes what is printed.
        Dim custID = row.Cells(1).Text

        Session("transNo") = custID
        ' The value is URL-encoded so that special characters in the number survive in the query
        ' string.
        Response.Redirect("~/Transactions/Printpage.aspx?m=to&id=" & HttpUtility.UrlEncode(Session("transNo")))
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The new page index must be set before re-binding, or the grid would show the old page
        ' again.
        gvList.PageIndex = e.NewPageIndex
        PopulateList()
    End Sub
    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub

    Protected Sub ExportToExcel(sender As Object, e As EventArgs)
        Response.Clear()
        Response.Buffer = True
        Response.AddHeader("content-disposition", "inline;filename=GridViewExport.xls")
        Response.Charset = "utf-8"
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.ContentType = "application/vnd.ms-excel"
        Using sw As New StringWriter()
            Dim hw As New HtmlTextWriter(sw)

            'To Export all pages
            gvList.AllowPaging = False
            Call PopulateList()

            ' Explicit colors are set so the spreadsheet shows the grid's styles without a
            ' stylesheet.
            gvList.HeaderRow.BackColor = Color.White
            For Each cell As TableCell In gvList.HeaderRow.Cells
                cell.BackColor = gvList.HeaderStyle.BackColor
            Next
            For Each row As GridViewRow In gvList.Rows
                row.BackColor = Color.White
                For Each cell As TableCell In row.Cells
                    ' Rows with an even RowIndex, starting at 0, take the alternating color, and
                    ' odd ones take the normal row color.
                    If row.RowIndex Mod 2 = 0 Then
                        cell.BackColor = gvList.AlternatingRowStyle.BackColor
                    Else
                        cell.BackColor = gvList.RowStyle.BackColor
                    End If
                    cell.CssClass = "textmode"
                Next
            Next
            gvList.RenderControl(hw)

            ' This defines the textmode class that each exported cell was given above.
            Dim style As String = "<style> .textmode { } </style>"
            Response.Write(style)
            Response.Output.Write(sw.ToString())
            Response.Flush()
            ' Ending the response stops the rest of the page markup from being appended to the
            ' exported file.
            Response.[End]()
        End Using
    End Sub

    ''' <summary>
    ''' Left empty so that the check for a server form is skipped. This lets gvList.RenderControl
    ''' render the grid into the export writer outside the page's form.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(control As Control)
    End Sub


End Class
