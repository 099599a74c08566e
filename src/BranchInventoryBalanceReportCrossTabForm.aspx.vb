' Builds a cross-tab report of how many items with status 0 each branch holds, with one grid row
' per item code and one column per branch. Init fills the master page header from session values,
' and Load fills the branch dropdown once. The refresh button then builds the grid. PopulateList
' first derives the branch columns, then walks items in code order between the From and To codes.
' For each item it queries each branch and keeps a running totals row, which it appends last. A
' session branch code of "000" can pick any branch, while other users are locked to their own.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls
Partial Class BranchInventoryBalanceReportCrossTabForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Init runs before Load, so the session check and redirect happen before any query in Load or
    ''' the button handler.
    ''' </summary>
    Private Sub BranchInventoryBalanceReportCrossTabForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Inventory Balance Report per Branch")
    End Sub
    Sub InitiatePageDisplay(ByVal mTitle As String)

        ' The single-argument Redirect ends the response, so a request without a user code never
        ' reaches the label setup below.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label
        lblName = CType(Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")

        lblName = CType(Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = Session("brnme")

        lblName = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = Session("departmentName")

        lblName = CType(Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle

        Dim LinkName As New LinkButton

        ' An empty title shows the password and logout links, and any other title shows only the
        ' main menu link; this page always passes a non-empty title.
        If mTitle = "" Then
            LinkName = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            LinkName.Visible = False
            LinkName = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            LinkName.Visible = True
            LinkName = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            LinkName.Visible = True
        Else
            LinkName = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            LinkName.Visible = True
            LinkName = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            LinkName.Visible = False
            LinkName = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            LinkName.Visible = False
        End If

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateBranch()
            txtStartDate.Text = Format(Now, "MM/dd/yyyy")
            txtEndDate.Text = Format(Now, "MM/dd/yyyy")
            Session("transNo") = ""
            ' Users whose branch is not "000" cannot edit the two date boxes.
            If Not Session("brcode") = "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If

        End If
    End Sub

    Sub PopulateBranch()

        Dim clsBasePage As New BasePage
        Dim sqlStr As String = ""
        Dim tblAccounts As New DataTable

        ' The "000" branch gets a made-up "All Branches" entry with code 999, followed by every
        ' other branch except its own code and the transit, variance and repair entries. The CASE
        ' in ORDER BY keeps 999 first, with the rest sorted by name.
        If Session("brcode") = "000" Then
            sqlStr = "(select '999' as brCode, 'All Branches' as brnme) " &
                     "Union ( select brCode,brnme from branch " &
                     "where brCode<>'" & SqlText(Session("brcode")) & "' " &
                     "       and brnme <> 'In - Transit'" &
                     "       and brnme <> 'In-Transit'" &
                     "       and brnme not like '%VARIANCE'" &
                     "       and brnme not like '%Repair'" &
                     ") Order by case when brCode='999' then 0 else 1 end, brnme "
            cboBranch.Enabled = True
        Else
            ' Other users see only their own branch, and the dropdown is disabled so the choice
            ' stays fixed.
            sqlStr = "select brCode,brnme from branch " &
                     "where brCode = '" & SqlText(Session("brcode")) & "' " &
                     "Order by brnme "
            cboBranch.Enabled = False
        End If

        tblAccounts = clsBasePage.GetSQLQuery(sqlStr, Session("dbName"))

        cboBranch.Items.Clear()
        ' Each item shows the branch name and carries the code as its value, which PopulateList
        ' reads through SelectedValue.
        For Each rsAccounts In tblAccounts.Rows
            cboBranch.Items.Add(New ListItem(rsAccounts("brnme"), rsAccounts("brCode")))
        Next

    End Sub

    Sub PopulateList()

        Dim clsBasePage As New BasePage
        Dim sqlStr As String = ""
        Dim strWhere As String = ""
        Dim tblBranch As New DataTable
        Dim tblItems As New DataTable
        Dim tblHeader As New DataTable
        Dim tblPivot As New DataTable
        Dim tblDetl As New DataTable

        ' Choosing 999 leaves strWhere empty, so every listed branch becomes a column; otherwise
        ' only one branch column is produced.
        If Session("brcode") = "000" Then
            If Not cboBranch.SelectedValue = "999" Then
                strWhere = "   and ln.brcode='" & SqlText(cboBranch.SelectedValue) & "'"
            End If
        Else
            strWhere = "   and ln.brcode='" & SqlText(Session("brcode")) & "'"
        End If

        ' Branch names become DataTable column names, so two branches with the same name would
        ' make Columns.Add throw.
        tblHeader.Columns.Add("ITEM", GetType(System.String))

        sqlStr = "Select brcode, " &
            "       brnme " &
            "From branch ln " &
            "where brnme <> 'In - Transit' " &
            "      and brnme <> 'In-Transit' " &
            "      and brnme not like '%VARIANCE' " &
            "      and brnme not like '%Repair'" &
            strWhere &
            "Order by brnme "
        tblBranch = clsBasePage.GetSQLQuery(sqlStr, Session("dbName"))
        For Each b In tblBranch.Rows
            tblHeader.Columns.Add(CStr(b("brnme")), GetType(System.String))
        Next
        tblHeader.Columns.Add("TOTAL", GetType(System.String))


        ' tblPivot has the same columns as the grid and holds only the running totals row.
        tblPivot.Columns.Add("ITEM", GetType(System.String))
        For Each b In tblBranch.Rows
            tblPivot.Columns.Add(CStr(b("brnme")), GetType(System.String))
        Next
        tblPivot.Columns.Add("TOTAL", GetType(System.String))

        Dim rsPivot As DataRow

        ' Every totals cell starts at 0 so the CDbl additions below always have a number to add
        ' to.
        rsPivot = tblPivot.NewRow
        rsPivot("item") = "TOTAL"
        For Each b In tblBranch.Rows
            rsPivot.Item(b("brnme")) = 0
        Next
        rsPivot("TOTAL") = 0
        tblPivot.Rows.Add(rsPivot)
        rsPivot = Nothing

        ' beginTransfer turns on when an item code matches the From box and turns off after the To
        ' item is processed. Both matches trim the values and ignore case. For example, with codes
        ' A, B, C, D, From=B and To=C, rows B and C are produced. If From matches nothing, no item
        ' rows appear; if To matches nothing, output runs to the last code.
        Dim beginTransfer As Boolean = False
        Dim sumStoreItem As Integer = 0
        Dim sumStoreTotal As Double = 0

        sqlStr = "Select " &
                   "   i.itmcode as itemCode, " &
                   "   i.itmnme as itemName " &
                   "from item i " &
                   "order by itemCode "

        tblItems = clsBasePage.GetSQLQuery(sqlStr, Session("dbName"))
        For Each r In tblItems.Rows

            sumStoreItem = 0
            sumStoreTotal = 0

            If beginTransfer = False Then
                If UCase(Trim(r("itemCode"))) = UCase(Trim(txtFromItem.Text)) Then
                    beginTransfer = True
                End If
            End If

            If beginTransfer = True Then

                Dim itemCode As String = r("itemCode")
                Dim rsDetl As DataRow = tblHeader.NewRow
                rsDetl("item") = itemCode

                ' There is only one pivot row, and the Exit For below ensures this body runs once
                ' per item.
                For Each rsPivot In tblPivot.Rows
                    For Each b In tblBranch.Rows

                        ' The query returns the branch name as a literal, so the result lands in
                        ' that branch's column. GROUP BY on the single branch yields either one
                        ' row or none.
                        sqlStr = "Select '" & SqlText(b("brnme")) & "' as brnme,   " &
                                    "       ifNull(sum(P.price),0) as tAmount, " &
                                    "       count(ln.serialNo) as NoofItems " &
                                    "From OSRI ln " &
                                    "Left JOIN  prclst P on ln.itemcode=P.itemcode and P.listname = 'LPP' " &
                                    "Where ln.`status`=0 and ln.itemcode='" & Replace(itemCode, "'", "''") & "' " &
                                    "   and ln.brcode = '" & SqlText(b("brcode")) & "'" &
                                    "Group by ln.brcode"

                        tblDetl = clsBasePage.GetSQLQuery(sqlStr, Session("dbName"))
                        If tblDetl.Rows.Count > 0 Then
                            For Each rsDetl2 In tblDetl.Rows
                                rsDetl.Item(rsDetl2("brnme")) = rsDetl2("NoofItems")
                                rsPivot.Item(b("brnme")) = CDbl(rsPivot.Item(b("brnme"))) + CDbl(rsDetl2("NoofItems"))
                                sumStoreItem = sumStoreItem + CInt(rsDetl2("NoofItems"))
                            Next
                        Else
                            ' A branch with no matching rows shows 0 rather than an empty cell.
                            rsDetl.Item(b("brnme")) = 0
                            sumStoreItem = sumStoreItem + 0
                            rsPivot.Item(b("brnme")) = CDbl(rsPivot.Item(b("brnme"))) + 0
                        End If
                    Next

                    ' The row total is the sum across branches; for example, 3 in one branch and 2
                    ' in another gives 5, which is also added to the grand total.
                    rsDetl("TOTAL") = sumStoreItem
                    rsPivot("TOTAL") = CDbl(rsPivot("TOTAL")) + sumStoreItem
                    tblHeader.Rows.Add(rsDetl)
                    Exit For
                Next

            End If

            ' The To check comes after the item is processed, which keeps the To item itself in
            ' the report.
            If beginTransfer = True Then
                If UCase(Trim(r("itemCode"))) = UCase(Trim(txtToItem.Text)) Then
                    beginTransfer = False
                End If
            End If

        Next

        ' The accumulated totals row is copied in after all item rows, so it appears last in the
        ' grid.
        For Each rsPivot In tblPivot.Rows
            Dim rsDetl As DataRow = tblHeader.NewRow
            rsDetl("item") = "TOTAL"
            For Each b In tblBranch.Rows
                rsDetl.Item(b("brnme")) = rsPivot.Item(b("brnme"))
            Next
            rsDetl("TOTAL") = rsPivot("TOTAL")
            tblHeader.Rows.Add(rsDetl)
            Exit For
        Next

        GridViewItems.DataSource = tblHeader
        GridViewItems.DataBind()

    End Sub

    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub

    ''' <summary>
    ''' Converts the value to a string and escapes it with MySqlHelper so it can sit inside the
    ''' single-quoted literals built above. The item code at the OSRI query doubles its quotes with
    ''' Replace instead.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
End Class
