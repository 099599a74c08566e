Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Partial Public Class BranchInventoryBalanceWithAmountReportCrossTabForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs in the Init stage, before Page_Load, so the session check and the header labels are
    ''' handled before any report data is loaded.
    ''' </summary>
    Private Sub BranchInventoryBalanceWithAmountReportCrossTabForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("Inventory Balance Report per Branch (with Amount)")
    End Sub

    ''' <summary>
    ''' Sends users with no user code in session to the login page. It then copies the user name,
    ''' branch and department from session into labels on the master page. A blank title shows the
    ''' change-password and logout links and hides the main menu link, and any other title does the
    ''' reverse.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        'Set the screen's title and userLabels:
        Dim myLabel As New Label
        ' Each control is looked up by ID on the master page. If the master lacks one, CType
        ' yields Nothing and the next Text or Visible assignment throws.
        myLabel = CType(Page.Master.FindControl("lblName"), Label)
        myLabel.Text = Session("usernm")
        myLabel = CType(Page.Master.FindControl("lblBranch"), Label)
        myLabel.Text = Session("brnme")
        myLabel = CType(Page.Master.FindControl("lblDepartment"), Label)
        myLabel.Text = Session("departmentName")
        myLabel = CType(Page.Master.FindControl("lblModule"), Label)
        myLabel.Text = mTitle

        'Set the page's navigation menubar:
        Dim myLinkButton As New LinkButton
        If mTitle = "" Then
            myLinkButton = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            myLinkButton.Visible = False
            myLinkButton = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            myLinkButton.Visible = True
            myLinkButton = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            myLinkButton.Visible = True
        Else
            myLinkButton = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            myLinkButton.Visible = True
            myLinkButton = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            myLinkButton.Visible = False
            myLinkButton = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            myLinkButton.Visible = False
        End If
    End Sub


    ''' <summary>
    ''' Runs only on the first request. It fills the branch list and sets both date boxes to today
    ''' in MM/dd/yyyy form. Users whose branch code is not "000" cannot edit the dates.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateBranch()

            txtStartDate.Text = Format(Now, "MM/dd/yyyy")
            txtEndDate.Text = Format(Now, "MM/dd/yyyy")
            Session("transNo") = ""
            If Session("brcode") <> "000" Then
                txtStartDate.Enabled = False
                txtEndDate.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Doubles backslashes and then single quotes so a value can sit inside a single-quoted SQL
    ''' literal; for example a\b'c becomes a\\b''c.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Replace(Replace(CStr(value), "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Users whose branch code is "000" get a pseudo entry "999"/"All Branches", followed by every
    ''' other branch except in-transit, variance and repair branches. Everyone else gets only their
    ''' own branch, and the dropdown is locked.
    ''' </summary>
    Public Sub PopulateBranch()
        Dim ogetCode As New BasePage
        Dim oDTBranchList As New DataTable
        Dim strsql As String = ""
        If Session("brcode") = "000" Then
            ' The CASE in ORDER BY places the "999" row first; the rest sort by branch name.
            strsql = "(select '999' as brCode, 'All Branches' as brnme) " & _
                     "Union ( select brCode,brnme from branch where brCode<>'" & SqlText(Session("brcode")) & "' " & _
                     "       and brnme <> 'In - Transit'" & _
                     "       and brnme <> 'In-Transit'" & _
                     "       and brnme not like '%VARIANCE'" & _
                     "       and brnme not like '%Repair'" & _
                     ") Order by case when brCode='999' then 0 else 1 end, brnme "
            cboBranch.Enabled = True
        Else
            strsql = "select brCode,brnme from branch where brCode = '" & SqlText(Session("brcode")) & "' " & _
                     "Order by brnme "
            cboBranch.Enabled = False
        End If
        oDTBranchList = ogetCode.GetSQLQuery(strsql, Session("dbName"))

        ' The list is cleared first, so repeated calls do not add duplicate entries.
        cboBranch.Items.Clear()
        For Each dr As DataRow In oDTBranchList.Rows
            cboBranch.Items.Add(New ListItem(dr("brnme"), dr("brCode")))
        Next

    End Sub

    ''' <summary>
    ''' Builds a cross-tab with one row per item in the chosen item-code range and one column per
    ''' branch. Each cell reads "count = amount". Item rows are followed by a TOTAL row, and the
    ''' result is bound to GridViewItems.
    ''' </summary>
    Public Sub PopulateList()
        Dim ogetCode As New BasePage
        Dim sqlstr As String = ""
        Dim ConditionStr As String = ""
        Dim oDTBranch, oDTBranches As New DataTable
        Dim oDTTrxn As New DataTable
        Dim oDTHeader As New DataTable
        Dim oDTMain As New DataTable

        ' An empty ConditionStr means no branch filter. That happens only for a "000" user who
        ' picked "999", so the report then spans all listed branches.
        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                ConditionStr = "   and ln.brcode='" & SqlText(cboBranch.SelectedValue) & "'"
            End If
        Else
            ConditionStr = "   and ln.brcode='" & SqlText(Session("brcode")) & "'"
        End If

        ' Branch names become column names, so two branches with the same name would make
        ' Columns.Add throw.
        oDTMain.Columns.Add("ITEM", GetType(System.String))

        sqlstr = "Select brcode, " & _
                 "       brnme From branch ln where brnme <> 'In - Transit'" & _
                 "       and brnme <> 'In-Transit'" & _
                 "       and brnme not like '%VARIANCE'" & _
                 "       and brnme not like '%Repair'" & _
                 ConditionStr & "Order by brnme "
        oDTBranch = ogetCode.GetSQLQuery(sqlstr, Session("dbName"))

        'output grid1
        For Each dr As DataRow In oDTBranch.Rows
            oDTMain.Columns.Add(CStr(dr("brnme")), GetType(System.String))
        Next
        oDTMain.Columns.Add("TOTAL", GetType(System.String))

        'second
        oDTTrxn.Columns.Add("ITEM", GetType(System.String))

        ' oDTTrxn holds the running grand totals: a count column per branch, a matching amount
        ' column with "2" appended, and TOTAL/TOTAL2. It has a single row, seeded with zeros
        ' below.
        For Each dr As DataRow In oDTBranch.Rows
            oDTTrxn.Columns.Add(CStr(dr("brnme")), GetType(System.String))
            oDTTrxn.Columns.Add(CStr(dr("brnme")) & "2", GetType(System.String))
        Next
        oDTTrxn.Columns.Add("TOTAL", GetType(System.String))
        oDTTrxn.Columns.Add("TOTAL2", GetType(System.String))

        Dim dRow As DataRow
        Dim aRow As DataRow
        dRow = oDTTrxn.NewRow
        dRow("item") = "TOTAL"
        For Each dr As DataRow In oDTBranch.Rows
            dRow(dr("brnme")) = 0
            dRow(dr("brnme") & "2") = 0
        Next
        dRow("TOTAL") = 0
        dRow("TOTAL2") = 0
        oDTTrxn.Rows.Add(dRow)

        dRow = Nothing

        ' Flag turns on at the item whose trimmed code matches txtFromItem, ignoring case. It
        ' turns off after the item matching txtToItem, so the range is inclusive and follows
        ' itemCode order. With codes A,B,C,D, From B and To C yields B and C. If the From code is
        ' not found, there are no item rows. If the To code is missing or sorts earlier, the range
        ' runs to the last item.
        Dim Flag As Boolean = False
        Dim nTotal As Integer = 0, aTotal As Double = 0

        sqlstr = "Select    i.itmcode as itemCode," & _
                 "    i.itmnme as itemName from item i " & _
                 "order by itemCode "
        oDTBranches = ogetCode.GetSQLQuery(sqlstr, Session("dbName"))

        For Each item As DataRow In oDTBranches.Rows
            nTotal = 0
            aTotal = 0
            If Not Flag = True Then
                If UCase(Trim(item("itemCode"))) = UCase(Trim(txtFromItem.Text)) Then
                    Flag = True
                End If
            End If
            If Flag = True Then
                Dim strSeries As String = item("itemCode")
                aRow = oDTMain.NewRow
                aRow("item") = strSeries

                ' oDTTrxn has exactly one row, and the Exit For below leaves after one pass, so
                ' each item is processed once.
                For Each dRow2 As DataRow In oDTTrxn.Rows
                    For Each branch As DataRow In oDTBranch.Rows
                        'Get SerialNo and TotalAmount
                        sqlstr = "Select '" & SqlText(branch("brnme")) & "' as brnme,   " & _
                                 "       ifNull(sum(P.price),0) as tAmount, " & _
                                 "       count(ln.serialNo) as NoofItems " & _
                                 "From OSRI ln " & _
                                 "Left JOIN  prclst P on ln.itemcode=P.itemcode and P.listname = 'LPP' " & _
                                 "Where ln.`status`=0 and ln.itemcode='" & Replace(strSeries, "'", "''") & "' " & _
                                 "   and ln.brcode = '" & SqlText(branch("brcode")) & "'" & _
                                 "Group by ln.brcode"
                        ' One query runs per item per branch, so 50 items across 10 branches means
                        ' 500 queries. GROUP BY returns no row when a branch holds none of the
                        ' item, and that case takes the Else branch.
                        oDTHeader = ogetCode.GetSQLQuery(sqlstr, Session("dbName"))
                        If oDTHeader.Rows.Count > 0 Then
                            For Each detailRow As DataRow In oDTHeader.Rows
                                ' With a culture that groups by comma, 3 serials totalling 4500
                                ' display as "3 = 4,500.00".
                                aRow(detailRow("brnme")) = detailRow("NoofItems") & " = " & FormatNumber(detailRow("tAmount"), 2)
                                ' The count feeds the branch's column in the totals row, the
                                ' amount feeds its "2" column, and both also feed the item's own
                                ' row total.
                                dRow2(branch("brnme")) = CDbl(dRow2(branch("brnme"))) + CDbl(detailRow("NoofItems"))
                                dRow2(detailRow("brnme") & "2") = CDbl(dRow2(detailRow("brnme") & "2")) + CDbl(detailRow("tAmount"))
                                nTotal = nTotal + CInt(detailRow("NoofItems"))
                                aTotal = aTotal + CDbl(detailRow("tAmount"))
                            Next
                        Else
                            ' A branch without stock shows a plain 0, and adding zero leaves every
                            ' running total unchanged.
                            aRow(branch("brnme")) = 0
                            nTotal = nTotal + 0
                            aTotal = aTotal + 0
                            dRow2(branch("brnme")) = CDbl(dRow2(branch("brnme"))) + 0
                            dRow2(branch("brnme") & "2") = CDbl(dRow2(branch("brnme") & "2")) + 0
                        End If
                    Next
                    ' The item's TOTAL is the sum across all branches, and it is also added into
                    ' the grand TOTAL/TOTAL2.
                    aRow("TOTAL") = nTotal & " = " & FormatNumber(aTotal, 2)
                    dRow2("TOTAL") = CDbl(dRow2("TOTAL")) + nTotal
                    dRow2("TOTAL2") = CDbl(dRow2("TOTAL2")) + aTotal
                    oDTMain.Rows.Add(aRow)
                    Exit For
                Next

            End If
            If Flag = True Then
                If UCase(Trim(item("itemCode"))) = UCase(Trim(txtToItem.Text)) Then
                    Flag = False
                End If
            End If
        Next 'item

        ' Copies the accumulator into a final TOTAL row. Positive counts become "count = amount",
        ' while zero counts stay as the bare stored 0.
        For Each dRow2 As DataRow In oDTTrxn.Rows
            aRow = oDTMain.NewRow
            aRow("item") = "TOTAL"
            For Each branch As DataRow In oDTBranch.Rows
                If CDbl(dRow2(branch("brnme"))) > 0 Then
                    aRow(branch("brnme")) = dRow2(branch("brnme")) & " = " & FormatNumber(CDbl(dRow2(branch("brnme") & "2")), 2)
                Else
                    aRow(branch("brnme")) = (dRow2(branch("brnme")))
                End If
            Next
            If CDbl(dRow2("TOTAL")) > 0 Then
                aRow("TOTAL") = dRow2("TOTAL") & " = " & FormatNumber(CDbl(dRow2("TOTAL2")), 2)
            Else
                aRow("TOTAL") = dRow2("TOTAL")
            End If
            oDTMain.Rows.Add(aRow)
            Exit For
        Next
        'totalrow
        'endofgrid1

        GridViewItems.DataSource = oDTMain
        GridViewItems.DataBind()

    End Sub


    ''' <summary>
    ''' The grid is built only here, using the current branch and item-range inputs.
    ''' </summary>
    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub

End Class
