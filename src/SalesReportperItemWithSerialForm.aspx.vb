' Builds a sales report page that lists, per item, how many posted invoice lines were sold, split
' by branch, with the serial numbers sold. Init checks the session and fills the master page
' header. The first load fills the branch list and sets both dates to today. Each Refresh click
' runs PopulateList, which runs one query for item totals, one per item for branch subtotals, and
' one per branch for serial numbers, adding rows to tblSalesReport as it goes. The session branch
' code decides what a user may see: "000" may pick any branch or all branches, and any other code
' is held to its own branch.
Imports System.Data
Imports System.Data.SqlClient
Imports VbPcHelper
Imports QCashiAppCode
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports System.Web
Imports System.Web.UI

Public Class SalesReportperItemWithSerialForm
    Inherits System.Web.UI.Page

    Private Sub SalesReportperItemWithSerialForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Sales Report per Item With Serial Report")
    End Sub

    ''' <summary>
    ''' With no "usercd" in session the user is sent to the login page, and Response.Redirect ends
    ''' the request before the labels are filled. A non-empty title shows the main menu link and
    ''' hides the change-password and logout links; an empty title does the reverse. This page
    ''' always passes a title.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim Labels As New Label
        Labels = Page.Master.FindControl("lblName")
        Labels.Text = Session("usernm")

        Labels = Page.Master.FindControl("lblBranch")
        Labels.Text = Session("brnme")

        Labels = Page.Master.FindControl("lblDepartment")
        Labels.Text = Session("departmentName")

        Labels = Page.Master.FindControl("lblModule")
        Labels.Text = mTitle

        Dim Button As New LinkButton
        If mTitle = "" Then
            Button = Page.Master.FindControl("MainMenuLink")
            Button.Visible = False
            Button = Page.Master.FindControl("ChangePasswordLink")
            Button.Visible = True
            Button = Page.Master.FindControl("LogoutLink")
            Button.Visible = True
        Else
            Button = Page.Master.FindControl("MainMenuLink")
            Button.Visible = True
            Button = Page.Master.FindControl("ChangePasswordLink")
            Button.Visible = False
            Button = Page.Master.FindControl("LogoutLink")
            Button.Visible = False
        End If

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs on the first load only, so dates a user edits are not reset on a Refresh postback.
        If Not IsPostBack Then
            PopulateBranch()

            txtStartDate.Text = Format(Now, "MM/dd/yyyy")
            txtEndDate.Text = Format(Now, "MM/dd/yyyy")
            Session("transNo") = ""

            ' Only branch "000" may change the dates. Any other branch is fixed to today's sales.
            If Session("brcode") <> "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills cboBranch from the branch table. The head-office query puts an "All Branches" row with
    ''' code 999 first through the ORDER BY case, then lists the other branches by name. It leaves
    ''' out the user's own branch and names that mark transit, service, variance or repair stock.
    ''' Any other branch gets only its own row, and the list is disabled so it cannot change.
    ''' </summary>
    Sub PopulateBranch()
        Dim Base As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""

        ' Branch codes come from session or the list and go through MySqlHelper.EscapeString
        ' before being put inside quotes in the SQL.
        If Session("brcode") = "000" Then
            sql = "(select '999' as brCode, 'All Branches' as brnme)" & _
                  " Union " & _
                  "( select brCode,brnme from branch where brCode<>'" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "' " & _
                  "       and brnme <> 'In - Transit'" & _
                  "       and brnme <> 'Service'" & _
                  "       and brnme <> 'In-Transit'" & _
                  "       and brnme not like '%VARIANCE'" & _
                  "       and brnme not like '%Repair'" & _
                  ") Order by case when brCode='999' then 0 else 1 end, brnme "
            cboBranch.Enabled = True
        Else
            sql = "select brCode,brnme from branch where brCode = '" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "' " & _
                  "Order by brnme "
            cboBranch.Enabled = False
        End If

        dt = Base.GetSQLQuery(sql, Session("dbName"))

        cboBranch.Items.Clear()
        For Each row In dt.Rows
            cboBranch.Items.Add(New ListItem(row("brnme"), row("brCode")))
        Next
    End Sub

    Sub PopulateList()
        Dim dt As New DataTable
        Dim dt_detail As New DataTable
        Dim dt_serial As New DataTable
        Dim Base As New BasePage
        Dim sql As String = ""
        Dim wClause As String = ""

        ' Sets the branch filter that the item and subtotal queries share. For head office, "999"
        ' leaves the filter empty so every branch is counted; any other pick limits to that
        ' branch. For other users the session branch is always used, whatever the list shows.
        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                wClause = "   and ln.brcode='" & MySqlHelper.EscapeString(cboBranch.SelectedValue) & "'"
            End If
        Else
            wClause = "   and ln.brcode='" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'"
        End If
        ' Both dates are checked here, before any query, because every query and the header text
        ' call CDate on the boxes. Text that is not a date would throw there.
        If Not IsDate(txtStartDate.Text) Then txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtEndDate.Text) Then txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

        ' Quantity is the count of posted lines per item code, so each line counts as one unit. An
        ' empty item box matches every name. The end date gets 23:59:59 so the whole last day is
        ' included. A date box that holds no date falls back to today.
        sql = "Select " & _
              "       ln.itemCd, " & _
              "       ln.itemnm, " & _
              "       count(ln.itemCd) as qty " & _
              "From invl ln " & _
              "left join invh h on ln.transNo = h.transNo " & _
              "where h.`status`= 'Posted' " & _
              "   and ln.itemnm like '%" & MySqlHelper.EscapeString(Trim(txtItem.Text).Replace("\", "\\")) & "%'" & _
              wClause & _
              "       and h.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59' " & _
              "Group By ln.itemCd "
        dt = Base.GetSQLQuery(sql, Session("dbName"))

        ' Builds three levels of rows. Each bold item row spans 5+1+1 columns, each branch
        ' subtotal row spans 6+1, and each serial row spans 7. All rows are seven columns wide. No
        ' matching items gives a single "No Record Found!" row.
        If dt.Rows.Count > 0 Then
            For Each row In dt.Rows
                Dim DataTableRow As New TableRow
                Dim DataTableCell_1 As New TableCell
                Dim DataTableCell_2 As New TableCell
                Dim DataTableCell_3 As New TableCell

                DataTableCell_1.Font.Bold = True
                DataTableCell_2.Font.Bold = True
                DataTableCell_3.Font.Bold = True
                DataTableCell_1.ColumnSpan = 5
                DataTableCell_3.HorizontalAlign = HorizontalAlign.Right

                DataTableCell_1.Text = row("itemnm")
                DataTableCell_2.Text = Format(CDate(txtStartDate.Text), "MM-dd-yyyy") & " to " & Format(CDate(txtEndDate.Text), "MM-dd-yyyy")
                DataTableCell_3.Text = "Total: " & row("qty")

                DataTableRow.Cells.Add(DataTableCell_1)
                DataTableRow.Cells.Add(DataTableCell_2)
                DataTableRow.Cells.Add(DataTableCell_3)

                tblSalesReport.Rows.Add(DataTableRow)

                ' Runs once for each item row. It regroups the same filtered lines by branch, so
                ' the subtotals for an item add up to that item's Total.
                sql = "Select " & _
                      "       ln.brcode, " & _
                      "       b.brnme, " & _
                      "       count(ln.itemCd) as qty " & _
                      "From invl ln " & _
                      "left join invh h on ln.transNo = h.transNo " & _
                      "left join branch b on b.brcode = h.brcode " & _
                      "where h.`status`= 'Posted' " & _
                      "       and ln.itemCd = '" & MySqlHelper.EscapeString(Convert.ToString(row("itemCd"))) & "' " & _
                      wClause & _
                      "       and h.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59' " & _
                      "Group By ln.brcode "
                dt_detail = Base.GetSQLQuery(sql, Session("dbName"))

                For Each row1 In dt_detail.Rows
                    Dim DataTableRow_1 As New TableRow
                    Dim DataTableCell_1_1 As New TableCell
                    Dim DataTableCell_2_1 As New TableCell

                    DataTableCell_1_1.ColumnSpan = 6
                    DataTableCell_2_1.HorizontalAlign = HorizontalAlign.Right
                    DataTableCell_1_1.Text = Server.HtmlEncode(Trim(row1("brnme")))
                    DataTableCell_2_1.Text = "Sub Total: " & row1("qty")

                    DataTableRow_1.Cells.Add(DataTableCell_1_1)
                    DataTableRow_1.Cells.Add(DataTableCell_2_1)
                    tblSalesReport.Rows.Add(DataTableRow_1)

                    Dim mCount As Integer = 1
                    Dim serialNo As String = ""

                    ' Filters on the branch from the current subtotal row instead of wClause, so
                    ' the serials listed match that subtotal. Sorting by date and then serial
                    ' keeps the order stable.
                    sql = "Select " & _
                          "       ln.itemCd, " & _
                          "       ln.itemnm, " & _
                          "       ifnull(b.brnme,'') as brname, " & _
                          "       h.transDate, " & _
                          "       h.transNo, " & _
                          "       ln.serno, " & _
                          "       ifnull(h.invNo,'') as invNo, " & _
                          "       ifnull(h.orno,'') as orno " & _
                          "From invl ln " & _
                          "left join invh h on ln.transNo = h.transNo " & _
                          "left join branch b on b.brcode = h.brcode " & _
                          "where h.`status`= 'Posted' " & _
                          "       and ln.itemCd = '" & MySqlHelper.EscapeString(Convert.ToString(row("itemCd"))) & "' " & _
                          "       and ln.brcode = '" & MySqlHelper.EscapeString(Convert.ToString(row1("brcode"))) & "' " & _
                          "       and h.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59' " & _
                          "Order By h.transDate,ln.serNo "

                    dt_serial = Base.GetSQLQuery(sql, Session("dbName"))

                    ' mCount counts the serials appended to the current line, starting at 1. When
                    ' the tenth is added the line is written and the counter resets, so each full
                    ' row holds ten serials. For example, 23 serials give rows of 10 and 10 in the
                    ' loop, and the last 3 are written by the check below.
                    For Each row2 In dt_serial.Rows
                        serialNo = serialNo & row2("serNo") & "     "
                        If mCount = 10 Then
                            Dim DataTableRow_2 As New TableRow
                            Dim DataTableCell_2_1_1 As New TableCell

                            DataTableCell_2_1_1.ColumnSpan = 7
                            DataTableCell_2_1_1.Text = serialNo
                            DataTableRow_2.Cells.Add(DataTableCell_2_1_1)
                            tblSalesReport.Rows.Add(DataTableRow_2)
                            serialNo = ""
                            mCount = 1
                        Else
                            mCount += 1
                        End If
                    Next

                    ' Writes any leftover serials, fewer than ten, that the loop did not write.
                    ' Because serialNo is cleared after each write, an exact multiple of ten gives
                    ' no empty extra row.
                    If serialNo <> "" Then
                        Dim DataTableRow_2 As New TableRow
                        Dim DataTableCell_2_1_1 As New TableCell

                        DataTableCell_2_1_1.ColumnSpan = 7
                        DataTableCell_2_1_1.Text = serialNo
                        DataTableRow_2.Cells.Add(DataTableCell_2_1_1)
                        tblSalesReport.Rows.Add(DataTableRow_2)
                        serialNo = ""
                    End If

                Next
            Next
        Else
            Dim DataTableRow As New TableRow
            Dim DataTableCell_1 As New TableCell
            DataTableCell_1.Font.Bold = True
            DataTableCell_1.ColumnSpan = 7
            DataTableCell_1.Text = "No Record Found!"
            DataTableRow.Cells.Add(DataTableCell_1)
            tblSalesReport.Rows.Add(DataTableRow)
        End If

    End Sub

    ''' <summary>
    ''' Each click builds the report again from the current branch, item and date values.
    ''' </summary>
    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub
End Class
