' Builds an inventory balance report by branch, listing each item's count of status-0 serials
' followed by the serial numbers themselves. Init checks the session, fills the master page's
' user, branch, department and module labels, and sets which menu links show. On the first request
' the branch dropdown is filled: a head-office session (brcode "000") can choose among fixed
' entries and other branches, while any other session sees only its own branch with the dropdown
' disabled. The report is built only when Refresh is clicked. PopulateList picks a set of branches
' from the session and the selection, then runs one item-count query per branch and one serial
' query per item, all through BasePage.GetSQLQuery against Session("dbName").
Partial Public Class InventoryBalanceReportPerSerialForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs on every request, postbacks included, so the login check and master labels apply each
    ''' time.
    ''' </summary>
    Private Sub InventoryBalanceReportPerSerialForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("Inventory Balance Report")
    End Sub
    ''' <summary>
    ''' An empty mTitle shows Change Password and Logout and hides Main Menu; any other title does
    ''' the reverse. This page passes a non-empty title, so Main Menu shows.
    ''' </summary>
    Sub InitiatePageDisplay(mTitle As String)
        ' The redirect ends the response before the master-page controls are touched.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblTemp As New Label
        ' The master page must define each of these controls; FindControl returns Nothing for a
        ' missing one, and setting Text would then throw.
        lblTemp = CType(Page.Master.FindControl("lblName"), Label)
        lblTemp.Text = Session("usernm")
        lblTemp = CType(Page.Master.FindControl("lblBranch"), Label)
        lblTemp.Text = Session("brnme")
        lblTemp = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblTemp.Text = Session("departmentName")
        lblTemp = CType(Page.Master.FindControl("lblModule"), Label)
        lblTemp.Text = mTitle
        Dim itemLink As New LinkButton
        If mTitle = "" Then
            itemLink = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            itemLink.Visible = False
            itemLink = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            itemLink.Visible = True
            itemLink = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            itemLink.Visible = True
        Else
            itemLink = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            itemLink.Visible = True
            itemLink = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            itemLink.Visible = False
            itemLink = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            itemLink.Visible = False
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The dropdown is filled only on the first request, so a user's selection is not reset by
        ' the Refresh postback.
        If Not IsPostBack Then
            PopulateBranch()
            Session("transNo") = ""
        End If
    End Sub
    Sub PopulateBranch()
        Dim baseClass As BasePage = New BasePage
        Dim dtable As DataTable = New DataTable
        Dim mysql = ""
        ' "000" is the head-office code, the same one the first fixed entry below labels Head
        ' Office.
        If Session("brcode") = "000" Then
            ' Three fixed entries are joined with every Type 'Branch' row except 000. The CASE
            ' expression orders them 000, 999, 998, then the remaining branches by name.
            mysql = "(select '000' as brCode, 'Head Office' as brnme)" & _
                    "Union (select '999' as brCode, 'IN-TRANSIT' as brnme)" & _
                    "Union (select '998' as brCode, 'HEAD OFFICE - REPAIR' as brnme)" & _
                    "Union ( select brCode,brnme" & _
                    " from branch where brCode<>'" & EscapeSqlValue(Session("brcode")) & "' " & _
                    "       and Type='Branch') Order by case brCode when '000' then 0 when '999' then 1 when '998' then 2 else 3 end, brnme "
            Me.cboBranch.Enabled = True
        Else
            ' A non-head-office session sees only its own branch, and the disabled dropdown keeps
            ' that selection fixed.
            mysql = "select brCode,brnme from branch where brCode = '" & EscapeSqlValue(Session("brcode")) & "' " & _
                    "Order by brnme "
            Me.cboBranch.Enabled = False
        End If
        dtable = baseClass.GetSQLQuery(mysql, Session("dbName"))
        ' Clearing first means a repeated call replaces the items rather than duplicating them.
        cboBranch.Items.Clear()
        For Each drow In dtable.Rows
            ' The branch name is the visible text and brCode is the value PopulateList reads
            ' through SelectedValue.
            cboBranch.Items.Add(New ListItem(drow("brnme"), drow("brCode")))
        Next
    End Sub
    Sub PopulateList()
        'PopulateList
        Dim dt As DataTable = New DataTable
        Dim dtitem As DataTable = New DataTable
        Dim baseClass As BasePage = New BasePage
        Dim mySQL As String = ""
        Dim docDisplay As String = ""
        'Filling the Branch table
        If Session("brcode") = "000" And cboBranch.SelectedValue = "9999" Then
            ' With a head-office session and 9999 selected, the report covers Head Office plus
            ' every Type 'Branch' row.
            mySQL = "(select '000' as brCode, 'Head Office' as brnme) " & _
                    "Union ( select brCode,brnme" & _
                    " from branch where brCode<>'" & EscapeSqlValue(Session("brcode")) & "' " & _
                    "       and Type='Branch' Order by brnme) "
        ElseIf Session("brcode") = "000" And cboBranch.SelectedValue = "000" Then
            ' 000, 999 and 998 each look up that code in Branch. If Branch has no row for the
            ' code, dt is empty and the report stays blank.
            mySQL = "Select brcode, " & _
                    "       brnme " & _
                    "From Branch " & _
                    "where brcode='" & EscapeSqlValue(cboBranch.SelectedValue) & "'"
        ElseIf Session("brcode") = "000" And cboBranch.SelectedValue = "999" Then
            mySQL = "Select brcode, " & _
                    "       brnme " & _
                    "From Branch " & _
                    "where brcode='" & EscapeSqlValue(cboBranch.SelectedValue) & "'"
        ElseIf Session("brcode") = "000" And cboBranch.SelectedValue = "998" Then
            mySQL = "Select brcode, " & _
                    "       brnme " & _
                    "From Branch " & _
                    "where brcode='" & EscapeSqlValue(cboBranch.SelectedValue) & "'"
        Else
            ' Any other selection must also be of Type 'Branch'. For a non-head-office session
            ' this is the session's own code.
            mySQL = "Select brcode, " & _
                    "       brnme " & _
                    "From Branch " & _
                    "where Type='Branch'" & _
                    "    and brcode='" & EscapeSqlValue(cboBranch.SelectedValue) & "'"
        End If
        ' One pass of the outer loop per branch; every later query uses this row's brcode.
        dt = baseClass.GetSQLQuery(mySQL, Session("dbName"))
        For Each row In dt.Rows
            'Filling the Item table
            mySQL = "Select        I.itmCode," & _
                     "        I.itmnme," & _
                     "        count(o.serialNo) as qty " & _
                     "From Item I left join osri o on I.itmCode=o.itemCode " & _
                     "where o.`status`=0 " & _
                     "       and o.brcode='" & EscapeSqlValue(row("brcode")) & "' " & _
                     "Group By I.itmCode "
            ' Counts status-0 serials per item at this branch. Items with no such serial give no
            ' row.
            dtitem = baseClass.GetSQLQuery(mySQL, Session("dbName"))
            ' A branch with no counted items gets no header, so empty branches leave no trace in
            ' the table.
            If dtitem.Rows.Count > 0 Then
                Dim Trow As TableRow
                Dim TCell01 As TableCell
                Dim TCell02 As TableCell
                Trow = New TableRow
                TCell01 = New TableCell
                TCell02 = New TableCell
                TCell01.Font.Bold = True
                TCell02.Font.Bold = True
                ' The name cell spans four columns, so the header lines up with the item rows and
                ' five-column serial rows below it.
                TCell02.ColumnSpan = 4
                TCell01.Text = "Branch Code:" & row("brcode")
                TCell02.Text = "Branch Name:" & Server.HtmlEncode(Convert.ToString(row("brnme")))
                Trow.Cells.Add(TCell01)
                Trow.Cells.Add(TCell02)
                Me.tblInventoryBalanceReport.Rows.Add(Trow)

                Dim Tcell1 As TableCell
                Dim Tcell2 As TableCell
                Dim Tcell3 As TableCell
                Trow = New TableRow
                TCell1 = New TableCell
                TCell2 = New TableCell
                TCell3 = New TableCell
                ' Each item adds a bold row with code, name and count, followed by its serial
                ' lines.
                For Each kRow In dtitem.Rows
                    Trow = New TableRow
                    TCell1 = New TableCell
                    TCell2 = New TableCell
                    TCell3 = New TableCell
                    TCell3.HorizontalAlign = HorizontalAlign.Right
                    TCell1.Text = kRow("itmCode")
                    TCell2.Text = kRow("itmnme")
                    TCell3.Text = kRow("qty")
                    Trow.Cells.Add(TCell1)
                    Trow.Cells.Add(TCell2)
                    Trow.Cells.Add(TCell3)
                    Trow.BorderStyle = BorderStyle.None
                    Trow.Font.Bold = True
                    Me.tblInventoryBalanceReport.Rows.Add(Trow)

                    'Filling the Serial Number
                    Dim serialCntr As Integer = 1
                    Dim serialTxt As String = ""
                    Dim dtSerial As DataTable = New DataTable
                    ' Unlike the popup form, this query takes the item from the current kRow, so
                    ' each item lists only its own serials.
                    mySQL = "Select        o.serialNo " & _
                            "From osri o " & _
                            "where o.`status`=0 " & _
                            "       and o.brcode='" & EscapeSqlValue(row("brcode")) & "' " & _
                            "       and o.itemCode = '" & EscapeSqlValue(kRow("itmCode")) & "' "
                    dtSerial = baseClass.GetSQLQuery(mySQL, Session("dbName"))

                    ' Serials are grouped the same way as in the popup: with 7 serials, one row of
                    ' 5 is added here and the other 2 are left for the flush below.
                    For Each sRow In dtSerial.Rows
                        serialTxt = serialTxt & sRow("serialNo") & "     "
                        If serialCntr = 5 Then
                            Dim Trow1 As TableRow
                            Dim TcellSerial As TableCell
                            Trow1 = New TableRow
                            TcellSerial = New TableCell
                            TcellSerial.ColumnSpan = 5
                            TcellSerial.Text = serialTxt
                            Trow1.Cells.Add(TcellSerial)
                            Me.tblInventoryBalanceReport.Rows.Add(Trow1)
                            serialTxt = ""
                            serialCntr = 1
                        Else
                            serialCntr = serialCntr + 1
                        End If
                    Next
                    ' Adds the partial last line. It is skipped when the count is a multiple of
                    ' five.
                    If serialTxt <> "" Then
                        Dim Trow1 As TableRow
                        Dim TcellSerial As TableCell
                        Trow1 = New TableRow
                        TcellSerial = New TableCell
                        TcellSerial.ColumnSpan = 5
                        TcellSerial.Text = serialTxt
                        Trow1.Cells.Add(TcellSerial)
                        Me.tblInventoryBalanceReport.Rows.Add(Trow1)
                        serialTxt = ""
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' The report reflects whatever branch is selected in the dropdown when Refresh is clicked.
    ''' </summary>
    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        Call PopulateList()
    End Sub

    ''' <summary>
    ''' Same escaping as the popup form: Nothing or DBNull becomes an empty string before
    ''' MySqlHelper escapes it for a single-quoted literal.
    ''' </summary>
    Private Shared Function EscapeSqlValue(value As Object) As String
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
End Class
