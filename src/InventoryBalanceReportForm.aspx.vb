' Builds an inventory balance report that lists, for one or more branches, each item with its
' count of serial rows in osri whose status is 0, and renders the results into a server-side
' table. On first load the branch dropdown is filled from the branch table, with extra fixed
' choices when the session branch is "000". The refresh button runs PopulateList, which turns the
' selection into a set of branches and queries each one's item counts. Session values set
' elsewhere (user code, names, branch code, database name) drive both the master page labels and
' every query, and values put into SQL text pass through SqlValue.
Imports System.Data
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class InventoryBalanceReportForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Runs on Init, so the master page labels and links are set before Load fills the dropdown.
    ''' </summary>
    Private Sub InventoryBalanceReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Inventory Balance Report")
    End Sub

    ''' <summary>
    ''' An empty title shows the change password and logout links and hides the main menu link; any
    ''' other title does the reverse.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' With no user code in session the visitor goes to the login page, and the one-argument
        ' Response.Redirect ends the response before the label code runs.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' The master page must hold controls with these IDs, since FindControl returns Nothing
        ' otherwise and setting Text would throw.
        Dim mlblPersonnel As New Label
        mlblPersonnel = CType(Page.Master.FindControl("lblName"), Label)
        mlblPersonnel.Text = Session("usernm")

        mlblPersonnel = CType(Page.Master.FindControl("lblBranch"), Label)
        mlblPersonnel.Text = Session("brnme")

        mlblPersonnel = CType(Page.Master.FindControl("lblDepartment"), Label)
        mlblPersonnel.Text = Session("departmentName")

        mlblPersonnel = CType(Page.Master.FindControl("lblModule"), Label)
        mlblPersonnel.Text = mTitle

        Dim mlnkBtn As New LinkButton
        If mTitle = "" Then
            mlnkBtn = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            mlnkBtn.Visible = False
            mlnkBtn = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            mlnkBtn.Visible = True
            mlnkBtn = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            mlnkBtn.Visible = True
        Else
            mlnkBtn = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            mlnkBtn.Visible = True
            mlnkBtn = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            mlnkBtn.Visible = False
            mlnkBtn = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            mlnkBtn.Visible = False
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Fills the list only on the first request, because refilling on a postback would clear
        ' the items and reset the user's selection.
        If Not IsPostBack Then
            PopulateBranch()
            Session("transNo") = ""
        End If
    End Sub
    ''' <summary>
    ''' Users whose session branch is "000" get an enabled list of fixed entries and qualifying
    ''' branches, while every other user sees only their own branch and cannot change it.
    ''' </summary>
    Public Sub PopulateBranch()

        Dim dtBranch As New DataTable
        Dim db As New BasePage
        Dim sqlString As String = ""
        If Session("brcode") = "000" Then
            ' The CASE ranks 9999 as 0, 000 as 1, 999 as 2 and 998 as 3, so the fixed entries lead
            ' in that order and real branches (rank 4) follow by name.
            sqlString = "(select '9999' as brCode, 'All Branches' as brnme) " &
                        "Union (select '000' as brCode, 'Head Office' as brnme)" &
                        "Union (select '999' as brCode, 'IN-TRANSIT' as brnme)" &
                        "Union (select '998' as brCode, 'HEAD OFFICE - REPAIR' as brnme)" &
                        "Union ( select brCode,brnme from branch where brCode<>'" & SqlValue(Session("brcode")) & "' " &
                        "       and (Type='Branch' or (Type='HO' and brnme like '%VARIANCE') ) " &
                        ") Order by case brCode when '9999' then 0 when '000' then 1 when '999' then 2 when '998' then 3 else 4 end, brnme "
            cboBranch.Enabled = True
        Else
            sqlString = "select brCode,brnme " +
                        "from branch where brCode = '" & SqlValue(Session("brcode")) & "' " &
                        "Order by brnme "

            cboBranch.Enabled = False
        End If

        dtBranch = db.GetSQLQuery(sqlString, Session("dbName"))

        ' Clearing first keeps a repeat call from adding duplicates; each item shows brnme and
        ' carries brCode as its value, which PopulateList reads back.
        cboBranch.Items.Clear()
        For Each row In dtBranch.Rows
            cboBranch.Items.Add(New ListItem(row("brnme"), row("brCode")))
        Next

    End Sub

    ''' <summary>
    ''' For each resolved branch with counted items, appends a bold header row with code and name, a
    ''' column heading row, and one row per item whose quantity is a link.
    ''' </summary>
    Public Sub PopulateList()
        Dim sqlString As String
        Dim mydataTable, dt As New DataTable()

        Dim db As New BasePage

        sqlString = ""
        Dim sqlString1 As String = ""

        ' Choosing 9999 expands to Head Office plus every Branch-type or HO variance branch;
        ' IN-TRANSIT and repair are not included. The other cases look up only the selected code,
        ' so a code with no Branch row yields no section.
        If Session("brcode") = "000" And cboBranch.SelectedValue = "9999" Then
            sqlString = "(select '000' as brCode, 'Head Office' as brnme) " &
                                    "Union ( select brCode,brnme from branch where brCode<>'" & SqlValue(Session("brcode")) & "' " &
                                    "       and (Type='Branch' or (Type='HO' and brnme like '%VARIANCE') ) " &
                                    "Order by brnme) "
        ElseIf Session("brcode") = "000" And cboBranch.SelectedValue = "000" Then
            sqlString = "Select brcode,        brnme From Branch where brcode='" + SqlValue(cboBranch.SelectedValue) + "'"
        ElseIf Session("brcode") = "000" And cboBranch.SelectedValue = "999" Then
            sqlString = "Select brcode,        brnme From Branch where brcode='" + SqlValue(cboBranch.SelectedValue) + "'"
        ElseIf Session("brcode") = "000" And cboBranch.SelectedValue = "998" Then
            sqlString = "Select brcode,        brnme From Branch where brcode='" + SqlValue(cboBranch.SelectedValue) + "'"
        Else
            sqlString = "Select brcode,        brnme From Branch where /*Type='Branch'    and*/ brcode='" + SqlValue(cboBranch.SelectedValue) + "'"
        End If

        mydataTable = db.GetSQLQuery(sqlString, Session("dbName"))

        For Each mRow In mydataTable.Rows
            ' The WHERE on osri columns means only items with at least one status 0 row for this
            ' branch appear, each with that row count.
            sqlString = "Select I.itmCode, " +
                        "      I.itmnme, " +
                        "      count(o.serialNo) as qty " +
                        "From Item I left join osri o on I.itmCode=o.itemCode " +
                        "where o.`status`=0 " +
                        "       and o.brcode='" & SqlValue(mRow("brcode")) & "' " &
                        "group By I.itmCode "

            dt = db.GetSQLQuery(sqlString, Session("dbName"))

            ' Branches with no counted items add nothing, so the table can stay empty.
            If dt.Rows.Count > 0 Then
                Dim trBranch As New TableRow
                Dim tdBranchCode, TdBranchName As New TableCell
                tdBranchCode.Font.Bold = True
                TdBranchName.Font.Bold = True
                TdBranchName.ColumnSpan = 4
                tdBranchCode.Text = "Branch Code:" & mRow("brcode")
                TdBranchName.Text = "Branch Name:" & Server.HtmlEncode(Convert.ToString(mRow("brnme")))
                trBranch.Cells.Add(tdBranchCode)
                trBranch.Cells.Add(TdBranchName)
                tblInventoryBalanceReport.Rows.Add(trBranch)

                Dim trColumn As New TableRow
                Dim tdTransNo, tdTransDate, tdColumnCount As New TableCell
                tdTransNo.Text = "Item Code"
                tdTransDate.Text = "Item Description"
                tdColumnCount.Text = "Qty"
                trColumn.Cells.Add(tdTransNo)
                trColumn.Cells.Add(tdTransDate)
                trColumn.Cells.Add(tdColumnCount)
                tblInventoryBalanceReport.Rows.Add(trColumn)
                For Each row In dt.Rows
                    Dim tr As New TableRow
                    Dim td1, td2, td3 As New TableCell
                    td3.HorizontalAlign = HorizontalAlign.Right
                    td1.Text = row("itmCode")
                    td2.Text = row("itmnme")
                    Dim lnBtn As New LinkButton
                    lnBtn.Text = row("qty")
                    ' Clicking the quantity calls the client-side OpenDetails with branch and item
                    ' code and returns false, so no postback occurs.
                    lnBtn.OnClientClick = "OpenDetails('" & mRow("brcode") & "','" & row("itmCode") & "'); return false;"
                    td3.Controls.Add(lnBtn)

                    tr.Cells.Add(td1)
                    tr.Cells.Add(td2)
                    tr.Cells.Add(td3)

                    tblInventoryBalanceReport.Rows.Add(tr)
                Next

            End If
        Next
    End Sub

    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        ' Each click runs the queries again for whatever branch is selected at that moment.
        PopulateList()
    End Sub

    ''' <summary>
    ''' Converts any value to a string, with Nothing becoming empty, then escapes it with
    ''' MySqlHelper.EscapeString so it can sit inside the single-quoted literals built above.
    ''' </summary>
    Private Shared Function SqlValue(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
End Class
