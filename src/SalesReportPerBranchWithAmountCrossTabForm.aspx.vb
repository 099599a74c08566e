' Builds a web cross-tab report of item sales per branch over a date range and an item-code range:
' one row per item code, one column per branch name, and a TOTAL column. On first load the page
' fills the branch dropdown and sets both dates to today. Each refresh runs PopulateList, which
' reads branches, then items, then runs one sales query per item and branch, and binds the
' resulting DataTable to the grid. The session values usercd, brcode and dbName control access and
' data: brcode "000" may choose any branch or the '999' "All Branches" entry, while other users
' are locked to their own branch and dates. PopulateList2 builds a count-only version of the same
' grid.
Imports System.Data
Imports System
Imports VB = Microsoft.VisualBasic
Imports QCore.DBHandler
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class SalesReportPerBranchWithAmountCrossTabForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Init fires before Load, so the login check in InitiatePageDisplay runs before any report
    ''' query.
    ''' </summary>
    Private Sub SalesReportPerBranchWithAmountCrossTabForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Sales Report per Branch (with Amount)")
    End Sub
    ''' <summary>
    ''' mTitle sets the module label and also decides which master-page links appear: an empty title
    ''' shows Change Password and Logout, and any other title shows only Main Menu. The master page
    ''' must contain every control ID looked up here.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        Dim lbl As New Label
        Dim lnkbutton As New LinkButton

        If Session("usercd") = Nothing Then
            ' Redirect with the default endResponse stops the request, so the label code below
            ' never runs for a session without a user code.
            Response.Redirect("~/LoginForm.aspx")
        End If

        lbl = Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")
        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")
        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")
        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle

        If mTitle = "" Then
            lnkbutton = Page.Master.FindControl("MainMenuLink")
            lnkbutton.Visible = False
            lnkbutton = Page.Master.FindControl("ChangePasswordLink")
            lnkbutton.Visible = True
            lnkbutton = Page.Master.FindControl("LogoutLink")
            lnkbutton.Visible = True
        Else
            lnkbutton = Page.Master.FindControl("MainMenuLink")
            lnkbutton.Visible = True
            lnkbutton = Page.Master.FindControl("ChangePasswordLink")
            lnkbutton.Visible = False
            lnkbutton = Page.Master.FindControl("LogoutLink")
            lnkbutton.Visible = False
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateBranch()
            ' Both dates use the MM/dd/yyyy text format that PopulateList later checks with IsDate
            ' and converts with CDate.
            txtStartDate.Text = Format(Now, "MM/dd/yyyy")
            txtEndDate.Text = Format(Now, "MM/dd/yyyy")
            Session("transNo") = ""
            ' Only brcode "000" can edit the dates. Other users report on the dates filled in on
            ' first load, which keep their values across postbacks.
            If Not Session("brcode") = "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Doubles backslashes and single quotes so a value can sit inside a single-quoted SQL literal,
    ''' e.g. O'Neil\ becomes O''Neil\\; a Nothing value becomes an empty string.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return Replace(Replace(Convert.ToString(value), "\", "\\"), "'", "''")
    End Function
    Sub PopulateBranch()
        Dim lVBHelper As New BasePage
        Dim dt As New DataTable
        Dim SQLString As String = ""

        ' Head office gets a synthetic '999' "All Branches" row, which the CASE in ORDER BY puts
        ' first. The other branches follow by name, excluding its own code and the transit,
        ' service, variance and repair branches.
        If Session("brcode") = "000" Then
            SQLString = "(select '999' as brCode, 'All Branches' as brnme)" & _
                        " Union " & _
                        "( select brCode,brnme from branch where brCode<>'" & SqlText(Session("brcode")) & "' " & _
                        "       and brnme <> 'In - Transit'" & _
                        "       and brnme <> 'Service'" & _
                        "       and brnme <> 'In-Transit'" & _
                        "       and brnme not like '%VARIANCE'" & _
                        "       and brnme not like '%Repair'" & _
                        ") Order by case when brCode='999' then 0 else 1 end, brnme "
            cboBranch.Enabled = True
        Else
            ' A branch user sees only its own branch, and the dropdown is disabled so the
            ' selection cannot change.
            SQLString = "select brCode,brnme from branch where brCode = '" & SqlText(Session("brcode")) & "' " & _
                        "Order by brnme "
            cboBranch.Enabled = False
        End If

        dt = lVBHelper.GetSQLQuery(SQLString, Session("dbName"))

        cboBranch.Items.Clear()
        For Each row In dt.Rows
            ' Display text is the branch name and value is brCode, which PopulateList reads back
            ' through SelectedValue.
            cboBranch.Items.Add(New ListItem(row("brnme"), row("brCode")))
        Next
    End Sub
    Sub PopulateList()
        Dim lVBHelper As New BasePage
        Dim SQLString As String = ""
        Dim branchList As String = ""
        Dim dtBranch As New DataTable
        Dim dtItem As New DataTable
        Dim dtSales As New DataTable

        Dim dtCrossTabReport As New DataTable

        ' branchList stays empty for "All Branches", so every non-excluded branch becomes a
        ' column; otherwise only the chosen branch, or the user's own branch, is kept.
        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                branchList = "   and ln.brcode='" & SqlText(cboBranch.SelectedValue) & "'"
            End If
        Else
            branchList = "   and ln.brcode='" & SqlText(Session("brcode")) & "'"
        End If
        ' Invalid dates are replaced with today so the CDate calls in the sales query cannot fail.
        If Not IsDate(txtStartDate.Text) Then txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtEndDate.Text) Then txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

        ' Branch columns are named by brnme, which is why each sales query returns the branch name
        ' as a literal: it selects the matching cell.
        dtCrossTabReport.Columns.Add("ITEM", GetType(String))
        SQLString = "Select brcode, " & _
                    "       brnme " & _
                    "From branch ln where brnme <> 'In - Transit'" & _
                    "       and brnme <> 'In-Transit'" & _
                    "       and brnme not like '%VARIANCE'" & _
                    "       and brnme not like '%Repair'" & _
                    branchList & "Order by brnme "

        dtBranch = lVBHelper.GetSQLQuery(SQLString, Session("dbName"))
        For Each row In dtBranch.Rows
            dtCrossTabReport.Columns.Add(CStr(row("brnme")), GetType(String))
        Next
        dtCrossTabReport.Columns.Add("TOTAL", GetType(String))

        ' dtSalesTot holds one accumulator row with two columns per branch: the branch name for
        ' the item count and the name plus "2" for the amount. TOTAL and TOTAL2 hold the grand
        ' totals.
        Dim dtSalesTot As New DataTable
        Dim rowTot As DataRow
        dtSalesTot.Columns.Add("ITEM", GetType(String))
        For Each row In dtBranch.Rows
            dtSalesTot.Columns.Add(CStr(row("brnme")), GetType(String))
            dtSalesTot.Columns.Add(CStr(row("brnme")) & "2", GetType(String))
        Next
        dtSalesTot.Columns.Add("TOTAL", GetType(String))
        dtSalesTot.Columns.Add("TOTAL2", GetType(String))

        rowTot = dtSalesTot.NewRow
        rowTot("item") = "TOTAL"
        For Each row In dtBranch.Rows
            rowTot(row("brnme")) = 0
            rowTot(row("brnme") & "2") = 0
        Next
        rowTot("TOTAL") = 0
        rowTot("TOTAL2") = 0
        dtSalesTot.Rows.Add(rowTot)
        rowTot = Nothing

        Dim isStarted As Boolean = False
        Dim ctr As Integer = 0
        Dim tAmount As Double = 0
        SQLString = "Select " & _
                    "   i.itmcode as itemCode," & _
                    "   i.itmnme as itemName" & _
                    " from item i order by itemCode "

        dtItem = lVBHelper.GetSQLQuery(SQLString, Session("dbName"))

        ' Items come ordered by code. isStarted turns on at the first code matching txtFromItem
        ' (trimmed, case-insensitive) and turns off after the row matching txtToItem has been
        ' added, so both ends are included. For example, codes A1, A2, A3 with From A2 and To A3
        ' give rows A2 and A3.
        For Each row In dtItem.Rows
            ctr = 0
            tAmount = 0
            If Not isStarted Then
                If UCase(Trim(row("itemCode"))) = UCase(Trim(txtFromItem.Text)) Then
                    isStarted = True
                End If
            End If
            If isStarted Then
                Dim item As String
                item = row("itemCode")
                Dim rNew As DataRow
                rNew = dtCrossTabReport.NewRow
                rNew("item") = item

                ' dtSalesTot has exactly one row, so this loop binds rowTot to the accumulator
                ' once before the Exit For.
                For Each rowTot In dtSalesTot.Rows
                    For Each row3 In dtBranch.Rows
                        ' The end date gets " 23:59:59" so sales on the whole last day are
                        ' counted. Because of GROUP BY brcode, a branch with no matching lines
                        ' returns no row at all rather than a zero row.
                        SQLString = "Select '" & SqlText(row3("brnme")) & "' as brnme,   " & _
                                    "       ifNull(sum(l.linettl),0) as tAmount, " & _
                                    "       ifNull(count(l.serno),0) as NoofItems " & _
                                    "From invl l " & _
                                    "Left Join invh h on l.transNo=h.transNo " & _
                                    "Where l.transNo<>'' and l.itemcd='" & Replace(item, "'", "''") & "' " & _
                                    "   and h.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59' " & _
                                    "   and l.brcode = '" & SqlText(row3("brcode")) & "'" & _
                                    "Group by l.brcode"
                        dtSales = lVBHelper.GetSQLQuery(SQLString, Session("dbName"))
                        If dtSales.Rows.Count > 0 Then
                            For Each row4 In dtSales.Rows
                                ' Each cell reads "count = amount", e.g. 3 lines totalling 1500
                                ' give "3 = 1,500.00" under a culture with comma grouping. The
                                ' same figures also go into the branch accumulators and the item's
                                ' running ctr and tAmount.
                                rNew.Item(row4("brnme")) = row4("NoofItems") & " = " & _
                                                      FormatNumber(row4("tAmount"), 2, , , )
                                rowTot.Item(row3("brnme")) = CDbl(rowTot.Item(row3("brnme"))) + CDbl(row4("NoofItems"))
                                rowTot.Item(row4("brnme") & "2") = CDbl(rowTot.Item(row4("brnme") & "2")) + CDbl(row4("tAmount"))
                                ctr = ctr + CInt(row4("NoofItems"))
                                tAmount = tAmount + CDbl(row4("tAmount"))
                            Next
                        Else
                            ' A branch with no sales shows a plain 0 instead of the "count =
                            ' amount" text.
                            rNew.Item(row3("brnme")) = 0
                            ctr = ctr + 0
                            tAmount = tAmount + 0
                            rowTot.Item(row3("brnme")) = CDbl(rowTot.Item(row3("brnme"))) + 0
                            rowTot.Item(row3("brnme") & "2") = CDbl(rowTot.Item(row3("brnme") & "2")) + 0
                        End If
                    Next
                    ' The item's TOTAL cell combines counts and amounts across all branch columns,
                    ' in the same "count = amount" form.
                    rNew("TOTAL") = ctr & " = " & FormatNumber(tAmount, 2, , , )
                    rowTot("TOTAL") = CDbl(rowTot("TOTAL")) + ctr
                    rowTot("TOTAL2") = CDbl(rowTot("TOTAL2")) + tAmount
                    dtCrossTabReport.Rows.Add(rNew)
                    Exit For
                Next
            End If
            If isStarted Then
                If UCase(Trim(row("itemCode"))) = UCase(Trim(txtToItem.Text)) Then
                    isStarted = False
                End If
            End If
        Next

        ' add the total row 
        For Each rowTot In dtSalesTot.Rows
            ' Builds the final TOTAL row from the accumulator. A branch with a positive count
            ' shows "count = amount", and a zero count shows just 0, matching the per-item cells.
            Dim rowTotItem As DataRow
            rowTotItem = dtCrossTabReport.NewRow

            rowTotItem("item") = "TOTAL"
            For Each row2 In dtBranch.Rows
                If CDbl(rowTot(row2("brnme"))) > 0 Then
                    rowTotItem.Item(row2("brnme")) = rowTot.Item(row2("brnme")) & " = " & _
                                                  FormatNumber(CDbl(rowTot.Item(row2("brnme") & "2")), 2, , , )
                Else
                    rowTotItem.Item(row2("brnme")) = rowTot.Item(row2("brnme"))
                End If
            Next

            ' The grand total uses the same rule: "count = amount" only when the total count is
            ' above zero.
            If CDbl(rowTot("TOTAL")) > 0 Then
                rowTotItem("TOTAL") = rowTot("TOTAL") & " = " & _
                                      FormatNumber(CDbl(rowTot("TOTAL2")), 2, , , )
            Else
                rowTotItem("TOTAL") = rowTot("TOTAL")
            End If

            dtCrossTabReport.Rows.Add(rowTotItem)
            Exit For
        Next
        GridViewItems.DataSource = dtCrossTabReport
        GridViewItems.DataBind()
    End Sub

    ''' <summary>
    ''' Count-only variant of the report. It runs one query per item instead of one per item and
    ''' branch, and its cells hold plain counts with no amounts and no TOTAL row.
    ''' </summary>
    Sub PopulateList2()
        Dim lVBHelper As New BasePage
        Dim SQLString As String = ""
        Dim branchList As String = ""
        Dim dtBranch As New DataTable
        Dim dtItem As New DataTable
        Dim dtSales As New DataTable
        Dim dtCrossTabReport As New DataTable

        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                branchList = "   and ln.brcode='" & SqlText(cboBranch.SelectedValue) & "'"
            End If
        Else
            branchList = "   and ln.brcode='" & SqlText(Session("brcode")) & "'"
        End If

        dtCrossTabReport.Columns.Add("ITEM", GetType(String))
        SQLString = "Select brcode, " & _
                    "       brnme " & _
                    "From branch ln where brnme <> 'In - Transit'" & _
                    "       and brnme <> 'In-Transit'" & _
                    "       and brnme not like '%VARIANCE'" & _
                    "       and brnme not like '%Repair'" & _
                    branchList & "Order by brnme "

        dtBranch = lVBHelper.GetSQLQuery(SQLString, Session("dbName"))
        For Each row In dtBranch.Rows
            ' Column names have single quotes removed from the branch name.
            dtCrossTabReport.Columns.Add(Replace(row("brnme"), "'", ""), GetType(String))
        Next
        dtCrossTabReport.Columns.Add("TOTAL", GetType(String))

        Dim isStarted As Boolean = False
        Dim ctr As Integer = 0
        SQLString = "Select " & _
                    "   i.itmcode as itemCode," & _
                    "   i.itmnme as itemName" & _
                    " from item i order by itemCode "

        dtItem = lVBHelper.GetSQLQuery(SQLString, Session("dbName"))

        For Each row In dtItem.Rows
            ctr = 0
            If Not isStarted Then
                If UCase(Trim(row("itemCode"))) = UCase(Trim(txtFromItem.Text)) Then
                    isStarted = True
                End If
            End If
            If isStarted Then
                Dim item As String
                item = row("itemCode")
                Dim rNew As DataRow
                rNew = dtCrossTabReport.NewRow
                rNew("item") = item
                ' Left-joining branch to the filtered sales subquery returns every branch allowed
                ' by branchList. A branch with no sales gets a null serno, so count gives 0 and
                ' each branch column receives a number.
                SQLString = "Select B.brnme as brnme," & _
                            "       ifNull(count(ln.serno),0) as NoofItems " & _
                            "From branch B Left Join (Select l.brcode, " & _
                            "                    l.serNo " & _
                            "           From invl l" & _
                            "           Left Join invh h on l.transNo=h.transNo" & _
                            "           Where l.transNo<>'' and l.itemcd='" & Replace(item, "'", "''") & "'" & _
                            "                 and h.transDate between '" & _
                                              Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & _
                                         "' and '" & _
                                              Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & _
                                              " 23:59:59'" & _
                            "           ) as ln on ln.brCode=B.brCode where B.brnme <> 'In - Transit'" & _
                            "       and B.brnme <> 'In-Transit'" & _
                            "       and B.brnme not like '%VARIANCE'" & _
                            "       and B.brnme not like '%Repair'" & _
                            "               " & branchList & _
                            "Group by B.brcode " & _
                            "Order by B.brnme "
                dtSales = lVBHelper.GetSQLQuery(SQLString, Session("dbName"))

                For Each row2 In dtSales.Rows
                    rNew.Item(row2("brnme")) = row2("NoofItems")
                    ctr = ctr + CInt(row2("NoofItems"))
                Next
                ' TOTAL is the sum of the per-branch counts for this item.
                rNew("TOTAL") = ctr
                dtCrossTabReport.Rows.Add(rNew)
            End If
            If isStarted Then
                If UCase(Trim(row("itemCode"))) = UCase(Trim(txtToItem.Text)) Then
                    isStarted = False
                End If
            End If
        Next
        GridViewItems.DataSource = dtCrossTabReport
        GridViewItems.DataBind()
    End Sub

    ''' <summary>
    ''' Each refresh rebuilds the whole grid from the current branch, dates and item range.
    ''' </summary>
    Protected Sub btnRefresh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub
End Class
