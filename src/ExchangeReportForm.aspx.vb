Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Public Class ExchangeReportForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Init runs before Load, so the login check and master-page labels are in place before any
    ''' query runs.
    ''' </summary>
    Private Sub ExchangeReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init

        InitiatePageDisplay("Daily Exchange Report")

    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lb As New Label
        ' Each FindControl result is used without a Nothing check, so the master page must contain
        ' lblName, lblBranch, lblDepartment, lblModule and the three links.
        lb = CType(Page.Master.FindControl("lblName"), Label)
        lb.Text = Session("usernm")

        lb = CType(Page.Master.FindControl("lblBranch"), Label)
        lb.Text = Session("brnme")

        lb = CType(Page.Master.FindControl("lblDepartment"), Label)
        lb.Text = Session("departmentName")

        lb = CType(Page.Master.FindControl("lblModule"), Label)
        lb.Text = mTitle

        Dim lnk As New LinkButton
        ' An empty title shows the home-page links (change password, logout). Any other title
        ' shows only the main-menu link, which is the case for this page.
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

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then
            ' PopulateList reads cboBranch.SelectedValue, so the branch list has to be filled
            ' before the first query.
            PopulateBranch()
            txtStartDate.Text = Format(Now, "MM/dd/yyyy")
            txtEndDate.Text = Format(Now, "MM/dd/yyyy")
            PopulateList()
            ' The stored transaction number is cleared, so a selection from an earlier visit does
            ' not carry over.
            Session("transNo") = ""

            ' Branch users get a fixed date range of today; only head office can change the dates.
            If Session("brcode") <> "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If

        End If

    End Sub

    Sub PopulateBranch()

        Dim bp As New BasePage
        Dim dtb As New DataTable

        Dim mySQL As String = ""

        If Session("brcode") = "000" Then
            ' A "999"/All Branches row is added through UNION, and the CASE in ORDER BY puts it
            ' first, with the rest sorted by name. Head office's own code and transit, variance
            ' and repair branches are left out.
            mySQL = "(select '999' as brCode, 'All Branches' as brnme) " &
                      "Union " &
                      "( select brCode,brnme " &
                      "from branch " &
                      "where brCode<>'" & Session("brcode") & "' " &
                      "       and brnme <> 'In - Transit'" &
                      "       and brnme <> 'In-Transit'" &
                      "       and brnme not like '%VARIANCE'" &
                      "       and brnme not like '%Repair'" &
                      ") Order by case when brCode='999' then 0 else 1 end, brnme "

            cboBranch.Enabled = True
        Else
            mySQL = "select brCode,brnme from branch where brCode = '" & Session("brcode") & "' " &
                    "Order by brnme "
            ' A branch user sees only their own branch and cannot change it.
            cboBranch.Enabled = False
        End If

        dtb = bp.GetSQLQuery(mySQL, Session("dbName"))

        cboBranch.Items.Clear()

        For Each pRow As Object In dtb.Rows

            ' The branch name is shown, and the brCode becomes the value that PopulateList filters
            ' on.
            cboBranch.Items.Add(New ListItem(pRow("brnme"), pRow("brCode")))

        Next


    End Sub


    Public Sub PopulateList()

        Dim dtl As New DataTable
        Dim bp As New BasePage

        Dim mySQL As String = ""
        Dim brX As String = ""

        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                brX = "   and d.brcode='" & cboBranch.SelectedValue & "'"
            End If
        Else
            brX = "   and d.brcode='" & Session("brcode") & "'"
        End If


        ' The text boxes can be edited before a postback, so they are checked again here, keeping
        ' CDate below from throwing on bad input.
        If Not IsDate(txtStartDate.Text) Then txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtEndDate.Text) Then txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

        mySQL = "select d.transNo, " &
     "       date_format(d.transDate, '%m/%d/%Y') as transdate, " &
     "       ifnull(b.brnme,'') as brnme, " &
     "       ifnull(d.hserno,'') as hserno, " &
     "       ifnull(d.hitemnm,'') as hitemnm, " &
     "   ifnull((SELECT GROUP_CONCAT(distinct concat(ln.serNo,'-',ln.itemnm) " &
     "               SEPARATOR ' and ') " &
     "           FROM exchl ln " &
     "           Where ln.transNo = d.transNO),'') as exItem, " &
     "       ifnull(d.reason,'') as reason " &
     "From exch d " &
     "Left Join Branch b on d.brcode=b.brcode " &
     "Where d.`status` = 'Posted' " & brX & "  " &
     " and d.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" &
     "Order by d.transDate, d.transno "

        dtl = bp.GetSQLQuery(mySQL, Session("dbName"))

        gvList.DataSource = dtl
        gvList.DataBind()

    End Sub

    ''' <summary>
    ''' This handler does nothing; rows are bound unchanged.
    ''' </summary>
    Protected Sub gvList_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowDataBound

    End Sub


    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs)
        ' Get the current selected row using the SelectedRow property.
        Dim fID As String
        ' This reads the second cell of the row, so the grid markup must put the transaction
        ' number in column index 1.
        fID = gvList.SelectedRow.Cells(1).Text
        Session("transNo") = fID

        Response.Redirect("~/Transactions/Printpage.aspx?m=to&id=" & HttpUtility.UrlEncode(Session("transNo")))
    End Sub

    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        ' The grid keeps no data between requests, so the new page index has to be set and then
        ' the grid rebound.
        gvList.PageIndex = e.NewPageIndex
        Me.PopulateList()
    End Sub

    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub

    Protected Sub ExportToExcel(sender As Object, e As EventArgs)

        ' Paging is turned off before the rebind so that every row, not just the current page, is
        ' rendered into the file.
        gvList.AllowPaging = False

        Me.PopulateList()

        ' The buffered page output is discarded, and the headers make the browser save the grid's
        ' HTML as an .xls download.
        Response.Clear()
        Response.AddHeader("content-disposition", "attachment; filename=ReportList.xls")
        Response.ContentType = "application/vnd.ms-excel"
        Response.Charset = ""

        Dim sw As New StringWriter()
        Dim hw As New HtmlTextWriter(sw)

        gvList.RenderControl(hw)

        Response.Output.Write(sw.ToString())
        ' Response.End stops the rest of the page lifecycle, so only the grid HTML is sent.
        Response.End()
    End Sub


    ''' <summary>
    ''' This empty override lets gvList.RenderControl run outside the page's server form without the
    ''' usual exception.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)

    End Sub


End Class
