' Builds an on-screen report of posted stock transfers grouped by originating branch. The user's
' session drives everything: a missing user code sends the browser to the login page, the branch
' code decides which branches and dates can be chosen, and the database name tells each query
' where to run. The first load fills the branch list and sets both dates to today. Each refresh
' click runs one query for transfer lines and writes it into the table as an origin heading, then
' a bold summary per transfer, then one row per item line.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports BeldeTix.BasePage
Imports BeldeTix.MainModule
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Web
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports MySql.Data.MySqlClient
Public Class DailyExpectedTransferForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Init runs on every request, postbacks included, so the master page labels and links are set
    ''' before Load each time.
    ''' </summary>
    Private Sub DailyExpectedTransferForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Daily Expected Transfer Report")
    End Sub

    ''' <summary>
    ''' An empty title shows Change Password and Logout and hides Main Menu, and any other title
    ''' does the reverse. This page always passes a title, so only Main Menu is shown here.
    ''' </summary>
    Sub InitiatePageDisplay(mTitle As String)
        ' Response.Redirect with one argument ends the response, so the label code below is not
        ' reached for a user without a session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        ' The master page must contain each named control, or setting Text fails on Nothing; the
        ' Label created above is simply replaced by the found control.
        lbl = Me.Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")

        lbl = Me.Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")

        lbl = Me.Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")

        lbl = Me.Page.Master.FindControl("lblModule")
        lbl.Text = mTitle

        Dim lnkBtn As New LinkButton
        If mTitle = "" Then
            lnkBtn = Me.Page.Master.FindControl("MainMenuLink")
            lnkBtn.Visible = False
            lnkBtn = Me.Page.Master.FindControl("ChangePasswordLink")
            lnkBtn.Visible = True
            lnkBtn = Me.Page.Master.FindControl("LogoutLink")
            lnkBtn.Visible = True
        Else
            lnkBtn = Me.Page.Master.FindControl("MainMenuLink")
            lnkBtn.Visible = True
            lnkBtn = Me.Page.Master.FindControl("ChangePasswordLink")
            lnkBtn.Visible = False
            lnkBtn = Me.Page.Master.FindControl("LogoutLink")
            lnkBtn.Visible = False
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs only on the first request, so the branch and dates the user picked survive
        ' postbacks through view state.
        If Not IsPostBack Then
            PopulateBranch()
            txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
            txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

            ' Any branch other than head office ("000") cannot edit the dates, so its report is
            ' limited to today.
            If Session("brcode") <> "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If
            Session("transNo") = ""


        End If

    End Sub

    Sub PopulateBranch()
        Dim cls As New BasePage
        Dim dt As New DataTable
        Dim SQL As String = ""

        If Session("brcode") = "000" Then
            ' Head office gets a "Head Office" row that the CASE puts first, then all other
            ' branches by name, leaving out in-transit, variance and repair branches.
            SQL = "(select '000' as brCode, 'Head Office' as brnme) " _
                    & "Union ( select brCode,brnme from branch where brCode<>'" & EscapeSql(Session("brcode")) & "' " _
                    & "       and brnme <> 'In - Transit'" _
                    & "       and brnme <> 'In-Transit'" _
                    & "       and brnme not like '%VARIANCE'" _
                    & "       and brnme not like '%Repair'" _
                    & ") Order by case when brCode='000' then 0 else 1 end, brnme "
            cboBranch.Enabled = True
        Else
            ' Any other user sees only their own branch and cannot change it.
            SQL = "select brCode,brnme from branch where brCode = '" & EscapeSql(Session("brcode")) & "' " _
                    & "Order by brnme "
            cboBranch.Enabled = False
        End If

        dt = cls.GetSQLQuery(SQL, Session("dbName"))

        cboBranch.Items.Clear()
        For Each R In dt.Rows
            ' The branch name is shown and the branch code becomes the item value that
            ' PopulateList filters on.
            cboBranch.Items.Add(New ListItem(R("brnme"), R("brCode")))
        Next
    End Sub

    ''' <summary>
    ''' Queries and renders the report into tblReport, reading cboBranch, both date boxes and the
    ''' session branch code.
    ''' </summary>
    Sub PopulateList()
        Dim dt As New DataTable
        Dim cls As New BasePage
        Dim SQL As String = ""
        Dim sqlCondition As String = ""
        ' A date box holding text that is not a date falls back to today instead of raising an
        ' error in CDate below.
        If Not IsDate(txtStartDate.Text) Then txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtEndDate.Text) Then txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

        If Session("brcode") = "000" Then
            ' For head office a selected value of "999" leaves the destination unfiltered; any
            ' other value, "000" included, limits rows to that destination branch.
            If cboBranch.SelectedValue <> "999" Then
                sqlCondition = "   and t.tobrncd='" & EscapeSql(cboBranch.SelectedValue) & "'"
            End If
        Else
            ' Other branches always see only transfers addressed to themselves, whatever the list
            ' shows.
            sqlCondition = "   and t.tobrncd='" & EscapeSql(Session("brcode")) & "'"
        End If

        ' Returns one row per transfer line together with its header and origin name. The end date
        ' is given the time 23:59:59 so that transfers made later on the last day are included: a
        ' range from one day to the same day matches that whole day, not just its midnight.
        SQL = "select t.transno," & _
              "        date_format(t.transDate, '%m/%d/%Y') as transDate," & _
              "        b.brnme as 'Origin'," & _
              "        t.tobrnnm as 'Dest'," & _
              "        t.ttlqty as qty," & _
              "        t.nobox," & _
              "        t.remarks," & _
              "        t.brcode," & _
              "        ln.itemcd," & _
              "        ln.itemnm," & _
              "        ln.serno" & _
              " From troutln ln" & _
              " left Join trout t" & _
              " on t.transNo=ln.transNo" & _
              " Left Join branch B" & _
              " on t.brCode=B.brcode" & _
              " Where t.`status` = 'Posted' " & sqlCondition & _
              "   and t.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59'" & _
              "Order by b.brnme, t.transDate, t.transno "

        dt = cls.GetSQLQuery(SQL, Session("dbName"))
        'Group Data by Origin
        Dim dt9 As DataTable = dt.DefaultView.ToTable(True, "Origin")

        ' With no rows at all, a single bold message cell spans the four report columns.
        If dt9.Rows.Count = 0 Then
            Dim r2 As TableRow = New TableRow()
            Dim c2 As TableCell = New TableCell()
            c2.Font.Bold = True
            c2.ColumnSpan = 4
            c2.Text = "No Record Found"
            r2.Cells.Add(c2)
            tblReport.Rows.Add(r2)

        Else
            ' Distinct origins come out in first-seen order, which follows the query's sort by
            ' origin name.
            For Each R In dt9.Rows
                Dim org As DataRow = R
                Dim r6 As TableRow = New TableRow()
                Dim c6 As TableCell = New TableCell()
                c6.Font.Bold = True
                c6.ColumnSpan = 4
                c6.Text = "Originating Branch: " & org("Origin")
                r6.Cells.Add(c6)
                tblReport.Rows.Add(r6)

                Dim r8 As TableRow = New TableRow()
                Dim c8 As TableCell = New TableCell()

                Dim c As TableCell = New TableCell()
                Dim c3 As TableCell = New TableCell()
                Dim c4 As TableCell = New TableCell()
                c8.Text = "Date"
                c.Text = "Trans No"
                c3.Text = "Destination"
                c4.Text = "Total Qty"
                r8.Cells.Add(c8)
                r8.Cells.Add(c)
                r8.Cells.Add(c3)
                r8.Cells.Add(c4)
                tblReport.Rows.Add(r8)
                'Group data by transno
                Dim selectBranch As String = "Origin = '" & Replace(org("Origin"), "'", "''") & "'"
                Dim findRows() As DataRow
                ' With no sort given, the rows keep the order they were added in, which is the
                ' query order. The lines of one transfer therefore sit next to each other, and the
                ' change test below depends on that.
                findRows = dt.Select(selectBranch, "", DataViewRowState.CurrentRows)
                Dim cell As Integer
                Dim transNo As String = ""
                For cell = 0 To findRows.Length - 1
                    ' A header is written only when the transfer number changes. All lines of that
                    ' transfer are then printed at once, so the following rows with the same
                    ' number add nothing. For example, lines A, A, B give header A with two items,
                    ' then header B with one.
                    If Trim(transNo) <> Trim(findRows(cell)("transNo").ToString) Then
                        transNo = Trim(findRows(cell)("transNo").ToString)
                        Dim r1 As TableRow = New TableRow()
                        Dim c1 As TableCell = New TableCell()
                        Dim c2 As TableCell = New TableCell()
                        Dim c13 As TableCell = New TableCell()
                        Dim c14 As TableCell = New TableCell()
                        c1.Font.Bold = True
                        c2.Font.Bold = True
                        c13.Font.Bold = True
                        c14.Font.Bold = True
                        c1.Text = findRows(cell)("transDate").ToString
                        c2.Text = findRows(cell)("transNo").ToString
                        c13.Text = findRows(cell)("dest").ToString
                        ' This is the header's stored total quantity; it is not summed from the
                        ' lines shown under it.
                        c14.Text = findRows(cell)("qty").ToString
                        r1.Cells.Add(c1)
                        r1.Cells.Add(c2)
                        r1.Cells.Add(c13)
                        r1.Cells.Add(c14)
                        tblReport.Rows.Add(r1)
                        Dim r9 As TableRow = New TableRow()
                        Dim c9 As TableCell = New TableCell()

                        Dim cc As TableCell = New TableCell()
                        Dim cc3 As TableCell = New TableCell()
                        Dim cc4 As TableCell = New TableCell()
                        c9.Font.Bold = True
                        cc.Font.Bold = True
                        cc3.Font.Bold = True
                        cc4.Font.Bold = True
                        c9.Text = "Item Code"
                        cc.Text = "Description"
                        cc3.Text = "Serial No"
                        cc4.Text = "Qty"
                        r9.Cells.Add(c9)
                        r9.Cells.Add(cc)
                        r9.Cells.Add(cc3)
                        r9.Cells.Add(cc4)
                        tblReport.Rows.Add(r9)

                        Dim selectCriteria As String = "transNo = '" & Replace(transNo, "'", "''") & "'"
                        Dim sort As String = "itemcd"
                        Dim findRows2() As DataRow
                        ' Searches the whole result rather than only this origin, sorted by item
                        ' code. Each transfer number belongs to one header, so only this origin's
                        ' lines match.
                        findRows2 = dt.Select(selectCriteria, sort, DataViewRowState.CurrentRows)
                        Dim cell2 As Integer
                        For cell2 = 0 To findRows2.Length - 1
                            Dim r2 As TableRow = New TableRow()
                            Dim cc1 As TableCell = New TableCell()
                            Dim cc2 As TableCell = New TableCell()
                            Dim cc33 As TableCell = New TableCell()
                            Dim cc44 As TableCell = New TableCell()


                            cc1.Font.Bold = False
                            cc2.Font.Bold = False
                            cc33.Font.Bold = False
                            cc44.Font.Bold = False
                            cc1.Text = findRows2(cell2)("itemcd").ToString
                            cc2.Text = findRows2(cell2)("itemnm").ToString
                            cc33.Text = findRows2(cell2)("serNo").ToString
                            ' Each line is one serial-numbered unit, so its quantity is always
                            ' shown as 1.
                            cc44.Text = 1
                            r2.Cells.Add(cc1)
                            r2.Cells.Add(cc2)
                            r2.Cells.Add(cc33)
                            r2.Cells.Add(cc44)
                            tblReport.Rows.Add(r2)


                        Next cell2
                    End If

                Next cell

            Next
        End If
    End Sub

    ''' <summary>
    ''' Rows added in code are not restored on postback, so the table holds only what this click
    ''' builds, and it is made visible only afterwards.
    ''' </summary>
    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
        tblReport.Visible = True
    End Sub

    Private Function EscapeSql(ByVal value As Object) As String
        ' Converts the value to a string and escapes it for MySQL so it can be placed inside the
        ' quoted literals of the queries above.
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
End Class
