' Builds a sales report that lists posted sales by item, then by branch, then by single
' transaction line, all in one server table. Init fills the master page's header and sends users
' with no session user code to the login form. The first Load fills the branch dropdown and sets
' both dates to today. Each refresh calls BasePage.GetSQLQuery against the session's database name
' at three nested levels: once for item totals, once per item for branch subtotals, and once per
' branch for detail lines. A session branch code of "000" unlocks the branch choice and the date
' boxes, and any other code pins both to the user's own branch.
Imports System.Data
Imports System.Data.SqlClient
Public Class SalesReportperItemForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Runs at Init, so the master page header is filled on every request, postbacks included,
    ''' before Load runs.
    ''' </summary>
    Private Sub SalesReportperItemForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Sales Report per Item Report")

    End Sub

    ''' <summary>
    ''' Writes the session user, branch and department into master page labels, HTML-encoded, and
    ''' shows the title as the module label. An empty title shows Change Password and Logout and
    ''' hides Main Menu, and any other title does the reverse. Each FindControl result is cast and
    ''' used directly, so the master page has to supply all six controls.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)

        ' Response.Redirect with a single argument ends the response, so nothing below runs for a
        ' user without a user code.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblMasterLbl As New Label
        lblMasterLbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblMasterLbl.Text = Server.HtmlEncode(Session("usernm"))

        lblMasterLbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblMasterLbl.Text = Server.HtmlEncode(Session("brnme"))

        lblMasterLbl = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblMasterLbl.Text = Server.HtmlEncode(Session("departmentName"))

        lblMasterLbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblMasterLbl.Text = mTitle

        Dim lnkMasterLinkBut As New LinkButton
        If mTitle = "" Then
            lnkMasterLinkBut = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnkMasterLinkBut.Visible = False

            lnkMasterLinkBut = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnkMasterLinkBut.Visible = True

            lnkMasterLinkBut = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnkMasterLinkBut.Visible = True

        Else

            lnkMasterLinkBut = DirectCast(Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnkMasterLinkBut.Visible = True

            lnkMasterLinkBut = DirectCast(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnkMasterLinkBut.Visible = False

            lnkMasterLinkBut = DirectCast(Page.Master.FindControl("LogoutLink"), LinkButton)
            lnkMasterLinkBut.Visible = False

        End If


    End Sub
    ''' <summary>
    ''' Runs only on the first request, so later postbacks keep the user's branch choice and dates.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then

            PopulateBranch()
            txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
            txtEndDate.Text = Format(Now(), "MM/dd/yyyy")
            Session("transNo") = ""

            ' Users outside branch "000" get read-only date boxes, so in the browser their range
            ' stays at today.
            If Session("brcode") <> "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Head office ("000") gets a synthetic '999' "All Branches" row joined by UNION to every other
    ''' branch. Branches whose names mark transit, service, variance or repair stock are left out.
    ''' The CASE in ORDER BY puts '999' first and sorts the rest by name. For example, branches
    ''' "North", "Alpha" and "Service" list as All Branches, Alpha, North. Every other user gets
    ''' only their own branch, with the dropdown locked.
    ''' </summary>
    Public Sub PopulateBranch()
        Dim BasePage As New BasePage
        Dim dt As New DataTable
        Dim SQL As String = ""
        If Session("brcode") = "000" Then
            SQL = "(select '999' as brCode, 'All Branches' as brnme) Union " & _
                  "( select brCode,brnme from branch where brCode<>'" & Session("brcode") & "' " & _
                  "       and brnme <> 'In - Transit'" & _
                  "       and brnme <> 'Service'" & _
                  "       and brnme <> 'In-Transit'" & _
                  "       and brnme not like '%VARIANCE'" & _
                  "       and brnme not like '%Repair'" & _
                  ") Order by case when brCode='999' then 0 else 1 end, brnme "
            cboBranch.Enabled = True
        Else
            SQL = "select brCode,brnme from branch where brCode = '" & Session("brcode") & "' " & _
                  "Order by brnme "
            cboBranch.Enabled = False
        End If
        dt = BasePage.GetSQLQuery(SQL, Session("dbName"))

        ' Clearing first keeps repeated calls from duplicating entries. Each item shows brnme and
        ' carries brCode as its value.
        cboBranch.Items.Clear()
        For Each drow In dt.Rows
            cboBranch.Items.Add(New System.Web.UI.WebControls.ListItem(drow("brnme"), drow("brCode")))
        Next
    End Sub

    Sub PopulateList()
        Dim dtItemLoc As New DataTable
        Dim dtItem As New DataTable
        Dim dtTrans As New DataTable
        Dim BasePage As New BasePage
        Dim SQL As String = ""
        Dim tmpSQL As String = ""

        ' tmpSQL is the branch filter shared by the item and branch queries. It is empty when head
        ' office picks '999', which covers all branches. It uses the selected code for any other
        ' head-office choice. For other users it always uses the session branch, whatever the
        ' dropdown holds.
        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                ' Backslashes and single quotes are doubled so the selected value stays inside its
                ' quoted literal.
                tmpSQL = "   and ln.brcode='" & Replace(Replace(cboBranch.SelectedValue, "\", "\\"), "'", "''") & "'"
            End If
        Else
            tmpSQL = "   and ln.brcode='" & Session("brcode") & "'"
        End If
        ' A non-date entry is replaced by today's date, both in the box and in the query, so the
        ' CDate calls below get a parseable value.
        If Not IsDate(txtStartDate.Text) Then txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtEndDate.Text) Then txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

        ' Item level: counts posted lines per itemCd whose name contains the trimmed search text.
        ' Backslashes are quadrupled because the string literal and the LIKE pattern each strip
        ' one level of escaping. The end date gets 23:59:59 appended, so a one-day range covers
        ' that whole day.
        SQL = "Select " & _
            "       ln.itemCd, " & _
            "       ln.itemnm, " & _
            "       count(ln.itemCd) as qty " & _
            "From invl ln " & _
            "left join invh h on ln.transNo = h.transNo " & _
            "where h.`status`= 'Posted' " & _
            "   and ln.itemnm like '%" & Replace(Replace(Trim(txtItem.Text), "\", "\\\\"), "'", "''") & "%'" & tmpSQL & _
            "       and h.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59' " & _
            "Group By ln.itemCd "
        dtItem = BasePage.GetSQLQuery(SQL, Session("dbName"))

        ' Each item opens with a bold row: the name across five columns, the date range, and the
        ' item's total count.
        If dtItem.Rows.Count > 0 Then
            For Each rowItem In dtItem.Rows
                Dim tmpRow As New TableRow
                Dim tmpCell1 As New TableCell
                Dim tmpCell2 As New TableCell
                Dim tmpCell3 As New TableCell

                tmpCell1.Font.Bold = True
                tmpCell2.Font.Bold = True
                tmpCell3.Font.Bold = True

                tmpCell1.ColumnSpan = 5
                tmpCell3.HorizontalAlign = HorizontalAlign.Right


                tmpCell1.Text = Server.HtmlEncode(rowItem("itemnm"))
                tmpCell2.Text = Format(CDate(txtStartDate.Text), "MM-dd-yyyy") & " to " & Format(CDate(txtEndDate.Text), "MM-dd-yyyy")
                tmpCell3.Text = "Total: " & rowItem("qty")


                tmpRow.Cells.Add(tmpCell1)
                tmpRow.Cells.Add(tmpCell2)
                tmpRow.Cells.Add(tmpCell3)
                tblSalesReport.Rows.Add(tmpRow)

                ' Branch level: the same filters narrowed to this item's code and grouped by the
                ' line's branch code. The branch name comes from the header's branch. Reusing
                ' tmpSQL means a single chosen branch yields at most one subtotal row.
                SQL = "Select " & _
                    "       ln.brcode, " & _
                    "       b.brnme, " & _
                    "       count(ln.itemCd) as qty " & _
                    "From invl ln " & _
                    "left join invh h on ln.transNo = h.transNo " & _
                    "left join branch b on b.brcode = h.brcode " & _
                    "where h.`status`= 'Posted' " & _
                    "       and ln.itemCd = '" & Replace(rowItem("itemCd"), "'", "''") & "' " & tmpSQL & _
                    "       and h.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59' " & _
                    "Group By ln.brcode "
                dtItemLoc = BasePage.GetSQLQuery(SQL, Session("dbName"))
                For Each rowItemLoc In dtItemLoc.Rows
                    Dim tmpRow2 As New TableRow
                    Dim tmpCell3a As New TableCell
                    Dim tmpCell4a As New TableCell
                    Dim tmpCell5a As New TableCell

                    tmpCell4a.ColumnSpan = 5
                    tmpCell5a.HorizontalAlign = HorizontalAlign.Right


                    ' The blank first cell indents branch rows under their item heading.
                    tmpCell3a.Text = "     "
                    tmpCell4a.Text = Server.HtmlEncode(Trim(rowItemLoc("brnme")))
                    tmpCell5a.Text = "Sub Total: " & rowItemLoc("qty")

                    tmpRow2.Cells.Add(tmpCell3a)
                    tmpRow2.Cells.Add(tmpCell4a)
                    tmpRow2.Cells.Add(tmpCell5a)
                    tblSalesReport.Rows.Add(tmpRow2)

                    '------ Serial No
                    Dim aRow1 As New TableRow
                    ' A seven-cell caption row is repeated above every branch's detail lines, so
                    ' each branch block reads on its own.
                    Dim aCell1 As New TableCell
                    Dim aCell2 As New TableCell
                    Dim aCell3 As New TableCell
                    Dim aCell4 As New TableCell
                    Dim aCell5 As New TableCell
                    Dim aCell6 As New TableCell
                    Dim aCell7 As New TableCell

                    aCell7.HorizontalAlign = HorizontalAlign.Right

                    aCell1.Text = "     "
                    aCell2.Text = "Trans. Date"
                    aCell3.Text = "Trans. No"
                    aCell4.Text = "Serial No"
                    aCell5.Text = "Invoice No"
                    aCell6.Text = "OR No"
                    aCell7.Text = "Qty   "

                    aRow1.Cells.Add(aCell1)
                    aRow1.Cells.Add(aCell2)
                    aRow1.Cells.Add(aCell3)
                    aRow1.Cells.Add(aCell4)
                    aRow1.Cells.Add(aCell5)
                    aRow1.Cells.Add(aCell6)
                    aRow1.Cells.Add(aCell7)

                    tblSalesReport.Rows.Add(aRow1)
                    'End of Labels

                    SQL = "Select " & _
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
                        "       and ln.itemCd = '" & Replace(rowItem("itemCd"), "'", "''") & "' " & _
                        "       and ln.brcode = '" & rowItemLoc("brcode") & "' " & _
                        "       and h.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59' " & _
                        "Order By h.transDate,ln.serNo "
                    ' Detail level: one row per posted line for this item and branch, ordered by
                    ' transaction date and then serial. ifnull turns missing branch, invoice and
                    ' OR values into empty strings.
                    dtTrans = BasePage.GetSQLQuery(SQL, Session("dbName"))

                    For Each btrow In dtTrans.Rows

                        Dim bRow1 As New TableRow
                        Dim bCell1 As New TableCell
                        Dim bCell2 As New TableCell
                        Dim bCell3 As New TableCell
                        Dim bCell4 As New TableCell
                        Dim bCell5 As New TableCell
                        Dim bCell6 As New TableCell
                        Dim bCell7 As New TableCell

                        bCell1.Text = "     "

                        bCell7.HorizontalAlign = HorizontalAlign.Right

                        ' Values are HTML-encoded because they come straight from the database
                        ' into cell markup.
                        bCell2.Text = Server.HtmlEncode(btrow("transDate"))
                        bCell3.Text = Server.HtmlEncode(btrow("transNo"))
                        bCell4.Text = Server.HtmlEncode(btrow("serno"))
                        bCell5.Text = Server.HtmlEncode(btrow("invNo"))
                        bCell6.Text = Server.HtmlEncode(btrow("orno"))
                        ' Each line counts as one unit, matching count(ln.itemCd) above. So a
                        ' branch with three detail rows shows "Sub Total: 3".
                        bCell7.Text = 1

                        bRow1.Cells.Add(bCell1)
                        bRow1.Cells.Add(bCell2)
                        bRow1.Cells.Add(bCell3)
                        bRow1.Cells.Add(bCell4)
                        bRow1.Cells.Add(bCell5)
                        bRow1.Cells.Add(bCell6)
                        bRow1.Cells.Add(bCell7)

                        tblSalesReport.Rows.Add(bRow1)
                    Next
                Next


            Next
        Else
            ' With no matching item, a single bold row spans all seven columns instead.
            Dim aRow2 As New TableRow
            Dim aCell8 As New TableCell

            aCell8.Font.Bold = True
            aCell8.ColumnSpan = 7


            aCell8.Text = "No Record Found!"

            aRow2.Cells.Add(aCell8)

            tblSalesReport.Rows.Add(aRow2)
        End If


    End Sub


    ''' <summary>
    ''' Every click runs the full three-level query chain again to rebuild the report.
    ''' </summary>
    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub
End Class
