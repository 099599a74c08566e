' Builds a web report of posted pull-out transactions for a date range, grouped by originating
' branch, then by transaction, then by item line. On first load the page fills the branch dropdown
' and sets both dates to today. The report itself is built only when the refresh button calls
' PopulateList. PopulateList runs one query that joins transaction lines to their headers and
' branch names, then regroups the flat rows in memory with DataTable.Select to write heading and
' detail rows into tblReport. Session values (usercd, brcode, dbName and the display names) decide
' access, branch scope and the database queried.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class DailyPullOutReportForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Init runs before Load, so the login check and the master page labels are handled before any
    ''' data work on this page.
    ''' </summary>
    Private Sub DailyPullOutReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Daily Pull Out Report")
    End Sub

    ''' <summary>
    ''' Sends the user to the login page when no user code is in session. Otherwise it copies the
    ''' session's user, branch and department names, HTML-encoded, into the master page labels and
    ''' puts mTitle in the module label. An empty title shows the change-password and logout links
    ''' and hides the main-menu link, and any other title, such as the one this page passes, does
    ''' the opposite.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            ' Response.Redirect with only a URL ends the response, so the label code below does
            ' not run when the session has no user.
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblTemp As New Label
        ' FindControl returns the master's own label, which replaces the new Label created above,
        ' so the text lands on the master page.
        lblTemp = Me.Page.Master.FindControl("lblName")
        lblTemp.Text = Server.HtmlEncode(Session("usernm"))
        lblTemp = Me.Page.Master.FindControl("lblBranch")
        lblTemp.Text = Server.HtmlEncode(Session("brnme"))
        lblTemp = Me.Page.Master.FindControl("lblDepartment")
        lblTemp.Text = Server.HtmlEncode(Session("departmentName"))
        lblTemp = Me.Page.Master.FindControl("lblModule")
        lblTemp.Text = mTitle

        Dim cmdLink As New LinkButton
        If mTitle = "" Then
            cmdLink = Me.Page.Master.FindControl("MainMenuLink")
            cmdLink.Visible = False
            cmdLink = Me.Page.Master.FindControl("ChangePasswordLink")
            cmdLink.Visible = True
            cmdLink = Me.Page.Master.FindControl("LogoutLink")
            cmdLink.Visible = True
        Else
            cmdLink = Me.Page.Master.FindControl("MainMenuLink")
            cmdLink.Visible = True
            cmdLink = Me.Page.Master.FindControl("ChangePasswordLink")
            cmdLink.Visible = False
            cmdLink = Me.Page.Master.FindControl("LogoutLink")
            cmdLink.Visible = False
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only on the first request, so on a postback the chosen branch and the typed dates
        ' keep their posted values instead of being reset.
        If Not IsPostBack Then

            PopulateBranch()
            txtStartDate.Text = Format(Now, "MM/dd/yyyy")
            txtEndDate.Text = Format(Now, "MM/dd/yyyy")

            ' When the session branch is not 000, both date boxes are locked to today's date, so
            ' those users can only report the current day.
            If Session("brcode") <> "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If
            Session("transNo") = ""
        End If
    End Sub

    ''' <summary>
    ''' For the 000 session branch, lists a Head Office entry plus every other branch except
    ''' transit, variance and repair ones, and leaves the dropdown enabled. Any other branch gets
    ''' only its own entry with the dropdown disabled.
    ''' </summary>
    Sub PopulateBranch()
        Dim objDB As New BasePage()
        Dim dt As New DataTable
        Dim strSQL As String = ""

        If Session("brcode") = "000" Then
            ' The ORDER BY case gives code 000 the key 0 and every other code 1, so Head Office
            ' comes first and the rest follow by name.
            strSQL = "(select '000' as brCode, 'Head Office' as brnme) " _
                   & "Union " _
                   & "( select brCode,brnme from branch where brCode<>'" & Session("brcode") & "' " _
                   & "       and brnme <> 'In - Transit'" _
                   & "       and brnme <> 'In-Transit'" _
                   & "       and brnme not like '%VARIANCE'" _
                   & "       and brnme not like '%Repair'" _
                   & ") Order by case when brCode='000' then 0 else 1 end, brnme "
            cboBranch.Enabled = True
        Else
            strSQL = "select brCode,brnme from branch where brCode = '" & Session("brcode") & "' " _
                  & "Order by brnme "
            cboBranch.Enabled = False
        End If
        dt = objDB.GetSQLQuery(strSQL, Session("dbName"))

        ' Clearing first keeps a repeated call from adding duplicates. Each row becomes an item
        ' with brnme as its text and brCode as its value.
        cboBranch.Items.Clear()
        For Each dr In dt.Rows
            cboBranch.Items.Add(New ListItem(dr("brnme"), dr("brCode")))
        Next
    End Sub

    Sub PopulateList()
        Dim dt As New DataTable
        Dim objDB As New BasePage()
        Dim strSQL As String = ""
        Dim strCriteria As String = ""

        If Session("brcode") = "000" Then
            ' A selected value of 999 adds no branch condition, so every branch is included. Any
            ' other selection limits the query to that code, escaped before it is quoted. Users
            ' outside 000 are always limited to their session branch, whatever the dropdown shows.
            If cboBranch.SelectedValue <> "999" Then
                strCriteria = "   and t.brcode='" & MySqlHelper.EscapeString(cboBranch.SelectedValue) & "'"
            End If
        Else
            strCriteria = "   and t.brcode='" & Session("brcode") & "'"
        End If

        ' If either date fails IsDate, one "Invalid date" row is written and the method stops
        ' before the query, which protects the CDate calls below.
        If Not IsDate(txtStartDate.Text) OrElse Not IsDate(txtEndDate.Text) Then
            Dim errRow As New TableRow
            Dim errCell As New TableCell
            errCell.Font.Bold = True
            errCell.ColumnSpan = 4
            errCell.Text = "Invalid date"
            errRow.Cells.Add(errCell)
            tblReport.Rows.Add(errRow)
            Exit Sub
        End If

        ' The query returns one row per line item, so header fields repeat on every line. The end
        ' bound adds 23:59:59, so a start and end on the same day become 'yyyy-MM-dd' and
        ' 'yyyy-MM-dd 23:59:59', which covers the whole end day.
        strSQL = "select t.transno, " _
                & "       date_format(t.transDate, '%m/%d/%Y') as transDate, " _
                & "       b.brnme as 'Origin', " _
                & "       t.tobrnnm as 'Dest', " _
                & "       t.ttlqty as qty, " _
                & "       t.nobox, " _
                & "       t.remarks, " _
                & "       t.brcode, " _
                & "       ln.itemcd, " _
                & "       ln.itemnm, " _
                & "       ln.serno " _
                & "From troutln ln " _
                & "left Join trout t on t.transNo=ln.transNo " _
                & "Left Join branch B on t.brCode=B.brcode " _
                & "Where t.`status` = 'Posted' " _
                & strCriteria _
                & "   and t.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" _
                & "Order by b.brnme, t.transDate, t.transno "
        dt = objDB.GetSQLQuery(strSQL, Session("dbName"))

        ' ToTable with distinct set to True gives one row per origin name, in order of first
        ' appearance. That order follows the query's sort by branch name.
        Dim OriginDate As DataTable = dt.DefaultView.ToTable(True, "Origin")

        ' Zero distinct origins can only mean the query returned no rows at all.
        If OriginDate.Rows.Count = 0 Then
            Dim mRow As New TableRow
            Dim mCell As New TableCell
            mCell.Font.Bold = True
            mCell.ColumnSpan = 4
            mCell.Text = "No Record Found"
            mRow.Cells.Add(mCell)
            tblReport.Rows.Add(mRow)
        Else
            For Each drInvoice In OriginDate.Rows
                Dim mRow As New TableRow
                Dim mCell As New TableCell
                mCell.Font.Bold = True
                ' A span of 4 matches the four columns of the heading and detail rows written
                ' below it.
                mCell.ColumnSpan = 4
                mCell.Text = "Originating Branch: " & Server.HtmlEncode(drInvoice("Origin").ToString)
                mRow.Cells.Add(mCell)
                tblReport.Rows.Add(mRow)

                Dim cmdRow As New TableRow
                Dim cmdCellTransDate As New TableCell
                Dim cmdCellTransNo As New TableCell
                Dim cmdCellDest As New TableCell
                Dim cmdCellqty As New TableCell

                cmdCellTransDate.Text = "Date"
                cmdCellTransNo.Text = "Trans No"
                cmdCellDest.Text = "Destination"
                cmdCellqty.Text = "Total Qty"

                cmdRow.Cells.Add(cmdCellTransDate)
                cmdRow.Cells.Add(cmdCellTransNo)
                cmdRow.Cells.Add(cmdCellDest)
                cmdRow.Cells.Add(cmdCellqty)
                tblReport.Rows.Add(cmdRow)

                ' Apostrophes are doubled so that a branch name containing a quote still forms a
                ' valid Select filter expression.
                Dim longString As String = "Origin = '" & Replace(drInvoice("Origin"), "'", "''") & "'"
                Dim drTransNo() As DataRow = dt.Select(longString, vbNullString, DataViewRowState.CurrentRows)
                Dim mctr As Integer
                Dim TransNo As String = ""
                For mctr = 0 To drTransNo.Length - 1
                    ' Each row's transNo is compared with the previous one, so a transaction
                    ' heading is written once for each run of its lines. For example, lines T1,
                    ' T1, T2 produce headings for T1 and T2 only. This depends on a transaction's
                    ' lines being adjacent, which the query's ORDER BY on transno provides.
                    If Trim(TransNo) <> Trim(drTransNo(mctr)("transNo").ToString) Then
                        TransNo = Trim(drTransNo(mctr)("transNo").ToString)

                        Dim cmdRow_ As New TableRow
                        Dim cmdCellTransDate_ As New TableCell
                        Dim cmdCellTransNo_ As New TableCell
                        Dim cmdCellDest_ As New TableCell
                        Dim cmdCellqty_ As New TableCell

                        cmdCellTransDate_.Font.Bold = True
                        cmdCellTransNo_.Font.Bold = True
                        cmdCellDest_.Font.Bold = True
                        cmdCellqty_.Font.Bold = True

                        cmdCellTransDate_.Text = Server.HtmlEncode(drTransNo(mctr)("transDate").ToString)
                        cmdCellTransNo_.Text = Server.HtmlEncode(drTransNo(mctr)("transNo").ToString)
                        cmdCellDest_.Text = Server.HtmlEncode(drTransNo(mctr)("dest").ToString)
                        ' This is the header's stored total quantity (ttlqty), not a count of the
                        ' item rows listed below it.
                        cmdCellqty_.Text = Server.HtmlEncode(drTransNo(mctr)("qty").ToString)

                        cmdRow_.Cells.Add(cmdCellTransDate_)
                        cmdRow_.Cells.Add(cmdCellTransNo_)
                        cmdRow_.Cells.Add(cmdCellDest_)
                        cmdRow_.Cells.Add(cmdCellqty_)
                        tblReport.Rows.Add(cmdRow_)

                        Dim cmdRow__ As New TableRow
                        Dim cmdCellitemcd__ As New TableCell
                        Dim cmdCellitemdesc__ As New TableCell
                        Dim cmdCellserNo__ As New TableCell
                        Dim cmdCellqty__ As New TableCell

                        cmdCellitemcd__.Font.Bold = True
                        cmdCellitemdesc__.Font.Bold = True
                        cmdCellserNo__.Font.Bold = True
                        cmdCellqty__.Font.Bold = True

                        cmdCellitemcd__.Text = "Item Code"
                        cmdCellitemdesc__.Text = "Description"
                        cmdCellserNo__.Text = "Serial No"
                        cmdCellqty__.Text = "Qty"

                        cmdRow__.Cells.Add(cmdCellitemcd__)
                        cmdRow__.Cells.Add(cmdCellitemdesc__)
                        cmdRow__.Cells.Add(cmdCellserNo__)
                        cmdRow__.Cells.Add(cmdCellqty__)
                        tblReport.Rows.Add(cmdRow__)

                        Dim longString_ As String = "transNo = '" & Replace(TransNo, "'", "''") & "'"
                        Dim sortstring As String = "itemcd"
                        ' Fetches every line of this transaction from the whole result, sorted by
                        ' item code, so the item rows print once under the transaction heading.
                        Dim drSerial() As DataRow = dt.Select(longString_, sortstring, DataViewRowState.CurrentRows)
                        Dim mctr_ As Integer
                        For mctr_ = 0 To drSerial.Length - 1
                            Dim cmdRowSerial As New TableRow
                            Dim cmdCellitemcdSerial As New TableCell
                            Dim cmdCellitemdescSerial As New TableCell
                            Dim cmdCellserNoSerial As New TableCell
                            Dim cmdCellqtySerial As New TableCell

                            cmdCellitemcdSerial.Font.Bold = False
                            cmdCellitemdescSerial.Font.Bold = False
                            cmdCellserNoSerial.Font.Bold = False
                            cmdCellqtySerial.Font.Bold = False

                            cmdCellitemcdSerial.Text = Server.HtmlEncode(drSerial(mctr_)("itemcd").ToString)
                            cmdCellitemdescSerial.Text = Server.HtmlEncode(drSerial(mctr_)("itemnm").ToString)
                            cmdCellserNoSerial.Text = Server.HtmlEncode(drSerial(mctr_)("serNo").ToString)
                            ' Each line is one serial-numbered unit, so its quantity is shown as a
                            ' fixed 1.
                            cmdCellqtySerial.Text = "1"

                            cmdRowSerial.Cells.Add(cmdCellitemcdSerial)
                            cmdRowSerial.Cells.Add(cmdCellitemdescSerial)
                            cmdRowSerial.Cells.Add(cmdCellserNoSerial)
                            cmdRowSerial.Cells.Add(cmdCellqtySerial)
                            tblReport.Rows.Add(cmdRowSerial)
                        Next
                    End If
                Next


            Next

        End If
    End Sub

    ''' <summary>
    ''' Rows added to an asp:Table in code are not kept in view state, so each click rebuilds the
    ''' report from a fresh query before the table is shown.
    ''' </summary>
    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
        tblReport.Visible = True
    End Sub
End Class
