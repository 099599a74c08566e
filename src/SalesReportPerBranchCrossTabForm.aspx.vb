' Builds a sales cross-tab page with item codes as rows, branches as columns, and each cell
' holding the number of sold invoice lines for that item at that branch in a date range. Init
' checks the login session and fills the master page header. The first Load fills the branch list
' and dates, and locks them for users outside branch code "000". Refresh calls PopulateList, which
' walks the item table in code order from the From item to the To item, queries each branch per
' item and ends with a TOTAL row. PopulateList2 builds a similar grid with one grouped query per
' item and no TOTAL row.
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore

Public Class SalesReportPerBranchCrossTabForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Init runs before Load, so the login redirect and the master header are handled before
    ''' Page_Load reads session values or fills controls.
    ''' </summary>
    Private Sub SalesReportPerBranchCrossTabForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        ''*** Put user code to initialize the page here
        InitiatePageDisplay("Sales Report per Branch")
    End Sub

    ''' <summary>
    ''' Response.Redirect with its default arguments ends the response, so a request with no session
    ''' user code never reaches the label code below. The label lookups assume the master page has
    ''' every named control; a missing one makes the Text assignment throw NullReferenceException.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As Label = New Label

        lblName = Me.Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")

        lblName = Me.Page.Master.FindControl("lblBranch")
        lblName.Text = Session("brnme")

        lblName = Me.Page.Master.FindControl("lblDepartment")
        lblName.Text = Session("departmentName")

        lblName = Me.Page.Master.FindControl("lblModule")
        lblName.Text = mTitle

        Dim MainMenuLink As LinkButton = New LinkButton

        ' A blank title shows the change-password and logout links and hides the main menu link;
        ' any other title does the reverse. Init here passes "Sales Report per Branch", so the
        ' Else branch runs.
        If mTitle = "" Then
            MainMenuLink = Me.Page.Master.FindControl("MainMenuLink")
            MainMenuLink.Visible = False
            MainMenuLink = Me.Page.Master.FindControl("ChangePasswordLink")
            MainMenuLink.Visible = True
            MainMenuLink = Me.Page.Master.FindControl("LogoutLink")
            MainMenuLink.Visible = True
        Else
            MainMenuLink = Me.Page.Master.FindControl("MainMenuLink")
            MainMenuLink.Visible = True
            MainMenuLink = Me.Page.Master.FindControl("ChangePasswordLink")
            MainMenuLink.Visible = False
            MainMenuLink = Me.Page.Master.FindControl("LogoutLink")
            MainMenuLink.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The defaults are set only on the first request, so a postback keeps the dates and branch the
    ''' user chose. Users whose branch code is not "000" get disabled date boxes, which leaves their
    ''' range fixed at today's date.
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
    ''' Returns an empty string for Nothing or DBNull. Otherwise it escapes the value with
    ''' MySqlHelper.EscapeString so it can sit inside a single-quoted SQL literal.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return MySqlHelper.EscapeString(CStr(value))
    End Function

    Sub PopulateBranch()
        Dim bp As New BasePage
        Dim dt1 As New DataTable
        Dim mySQL1 As String = ""

        ' Head office gets a made-up '999' "All Branches" entry plus every other branch except
        ' transit, service, variance and repair names. The CASE in ORDER BY puts '999' first, with
        ' the rest sorted by name.
        If Session("brcode") = "000" Then
            mySQL1 = "(select '999' as brCode, " &
                      "'All Branches' as brnme) " &
                      "Union " &
                      "( select brCode," &
                      "brnme" &
                      " from branch" &
                      " where brCode<>'" & SqlText(Session("brcode")) & "' " &
                      "       and brnme <> 'In - Transit'" &
                      "       and brnme <> 'Service'" &
                      "       and brnme <> 'In-Transit'" &
                      "       and brnme not like '%VARIANCE'" &
                      "       and brnme not like '%Repair'" &
                      ") Order by case when brCode='999' then 0 else 1 end, brnme "
            cboBranch.Enabled = True
        Else
            ' Any other branch sees only its own branch, and the list is disabled so the selection
            ' cannot change.
            mySQL1 = "select brCode," &
                     "brnme" &
                     " from branch" &
                     " where brCode = '" & SqlText(Session("brcode")) & "' " &
                      "Order by brnme "
            cboBranch.Enabled = False
        End If
        dt1 = bp.GetSQLQuery(mySQL1, Session("dbName"))

        With cboBranch
            .Items.Clear()
            ' Each item shows the branch name and carries the branch code as its value, which
            ' PopulateList reads through SelectedValue.
            For Each r As Object In dt1.Rows
                .Items.Add(New ListItem(r("brnme"), r("brCode")))
            Next
        End With
    End Sub

    Sub PopulateList()
        Dim bp As New BasePage
        Dim mySQL As String = ""
        Dim condx As String = ""
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dtItem As New DataTable
        Dim dt2 As New DataTable
        Dim dtTotal As New DataTable
        Dim rw As DataRow

        ' condx narrows the branch columns. A head-office user choosing '999' leaves it empty, so
        ' every branch becomes a column. Any other choice, or any non-head-office user, limits the
        ' report to that one branch.
        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                condx = "   and ln.brcode='" & SqlText(cboBranch.SelectedValue) & "'"
            End If
        Else
            condx = "   and ln.brcode='" & SqlText(Session("brcode")) & "'"
        End If
        ' Text that fails IsDate is replaced with today's date, so the CDate calls in the sales
        ' query do not throw.
        If Not IsDate(txtStartDate.Text) Then txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
        If Not IsDate(txtEndDate.Text) Then txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

        ' dt1 is the grid source, with columns ITEM, one column per branch name, and TOTAL. All
        ' columns are typed as String, so counts are stored as text.
        dt1.Columns.Add("ITEM", GetType(String))

        'construct headers
        mySQL = "Select brcode," & _
                "        brnme " & _
                "From branch ln " & _
                "where brnme <> 'In - Transit'" & _
                "       and brnme <> 'In-Transit'" & _
                "       and brnme not like '%VARIANCE'" & _
                "       and brnme not like '%Repair'" & condx & _
                "Order by brnme "
        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        For Each r As Object In dt.Rows
            dt1.Columns.Add(CStr(r("brnme")), GetType(String))
        Next
        dt1.Columns.Add("TOTAL", GetType(String))

        ' dtTotal holds a single accumulator row with the same columns, starting at 0 for each
        ' branch and for TOTAL.
        dtTotal.Columns.Add("ITEM", GetType(String))
        For Each r As Object In dt.Rows
            dtTotal.Columns.Add(CStr(r("brnme")), GetType(String))
        Next
        dtTotal.Columns.Add("TOTAL", GetType(String))
        rw = dtTotal.NewRow
        rw("item") = "TOTAL"
        For Each r As Object In dt.Rows
            rw(r("brnme")) = 0
        Next
        rw("TOTAL") = 0
        dtTotal.Rows.Add(rw)
        rw = Nothing

        ' itmMove is a window flag. It opens on the item whose trimmed, case-insensitive code
        ' equals the From text and closes after the item matching the To text, so both ends are
        ' included. For items A01 to A04 with From A02 and To A03, rows A02 and A03 are produced.
        ' If From never matches, no item rows appear. If To never matches, or comes before From in
        ' code order, the window runs to the last item.
        Dim itmMove As Boolean = False
        Dim itmCount As Integer = 0
        Dim itmAmount As Double = 0
        mySQL = "Select  " & _
                "  i.itmcode as itemCode, " & _
                "   i.itmnme as itemName" & _
                " from item i" & _
                " order by itemCode "
        dtItem = bp.GetSQLQuery(mySQL, Session("dbName"))
        For Each r As Object In dtItem.Rows
            itmCount = 0
            itmAmount = 0
            If Not itmMove Then
                If UCase(Trim(r("itemCode"))) = UCase(Trim(txtFromItem.Text)) Then
                    itmMove = True
                End If
            End If
            If itmMove Then
                Dim itemx As String = r("itemCode")

                'load item
                Dim rw1 As DataRow = dt1.NewRow
                rw1("item") = itemx

                ' Exit For at the end of the body makes this loop run once, binding rw to the
                ' single total row.
                For Each rw In dtTotal.Rows
                    For Each ln As Object In dt.Rows
                        ' The query makes one round trip per item per branch. The end date is sent
                        ' as "yyyy-MM-dd 23:59:59" so sales on the whole last day count. Grouping
                        ' by branch under a single-branch filter yields at most one row. The
                        ' branch name is selected as a literal so it matches the dt1 column.
                        mySQL = "Select '" & SqlText(ln("brnme")) & "' as brnme,   " & _
                                "       ifNull(sum(l.linettl),0) as tAmount, " & _
                                "       ifNull(count(l.serno),0) as NoofItems " & _
                                "From invl l " & _
                                "Left Join invh h on l.transNo=h.transNo " & _
                                "Where l.transNo<>'' and l.itemcd='" & Replace(itemx, "'", "''") & "' " & _
                                "   and h.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59' " & _
                                "   and l.brcode = '" & SqlText(ln("brcode")) & "'" & _
                                "Group by l.brcode"
                        dt2 = bp.GetSQLQuery(mySQL, Session("dbName"))
                        ' With no matching lines the query returns no rows, so the Else branch
                        ' writes an explicit 0 instead of leaving the cell empty.
                        If dt2.Rows.Count > 0 Then
                            For Each rr As Object In dt2.Rows
                                rw1.Item(rr("brnme")) = rr("NoofItems")
                                rw.Item(ln("brnme")) = CDbl(rw.Item(ln("brnme"))) + CDbl(rr("NoofItems"))
                                itmCount += CInt(rr("NoofItems"))
                                itmAmount += CDbl(rr("tAmount"))
                            Next
                        Else
                            rw1.Item(ln("brnme")) = 0
                            itmCount += 0
                            itmAmount += 0
                            rw.Item(ln("brnme")) = CDbl(rw.Item(ln("brnme"))) + 0
                        End If
                    Next
                    ' The row TOTAL is the sum of counts across branches. For example, 3 at one
                    ' branch and 2 at another gives 5, and that 5 is also added to the grand
                    ' total.
                    rw1("TOTAL") = itmCount
                    rw("TOTAL") = CDbl(rw("TOTAL")) + itmCount
                    dt1.Rows.Add(rw1)
                    Exit For
                Next
            End If
            If itmMove Then
                If UCase(Trim(r("itemCode"))) = UCase(Trim(txtToItem.Text)) Then
                    itmMove = False
                End If
            End If
        Next
        ' After all items are processed, the accumulated totals are copied into one final dt1 row
        ' labelled TOTAL, so the grid ends with per-branch and overall sums.
        For Each rw In dtTotal.Rows

            'load item
            Dim rw1 As DataRow = dt1.NewRow
            rw1("item") = "TOTAL"

            For Each ln As Object In dt.Rows
                rw1.Item(ln("brnme")) = rw.Item(ln("brnme"))
            Next
            rw1("TOTAL") = rw("TOTAL")

            dt1.Rows.Add(rw1)
            Exit For
        Next

        GridViewItems.DataSource = dt1
        GridViewItems.DataBind()

    End Sub

    ''' <summary>
    ''' Uses the same branch columns and From/To window as PopulateList, but sends one query per
    ''' item. Apostrophes are stripped from the column names. The dates are not checked here, so
    ''' text that CDate cannot parse throws.
    ''' </summary>
    Sub PopulateList2()
        Dim bp As New BasePage
        Dim mySQL As String = ""
        Dim condx As String = ""
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dtItem As New DataTable
        Dim dt2 As New DataTable

        If Session("brcode") = "000" Then
            If cboBranch.SelectedValue <> "999" Then
                condx = "   and ln.brcode='" & SqlText(cboBranch.SelectedValue) & "'"
            End If
        Else
            condx = "   and ln.brcode='" & SqlText(Session("brcode")) & "'"
        End If

        dt1.Columns.Add("ITEM", GetType(String))

        'construct headers
        mySQL = "Select brcode," & _
                "        brnme " & _
                "From branch ln " & _
                "where brnme <> 'In - Transit'" & _
                "       and brnme <> 'In-Transit'" & _
                "       and brnme not like '%VARIANCE'" & _
                "       and brnme not like '%Repair'" & condx & _
                "Order by brnme "
        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        For Each r As Object In dt.Rows
            dt1.Columns.Add(Replace(r("brnme"), "'", ""), GetType(String))
        Next
        dt1.Columns.Add("TOTAL", GetType(String))

        Dim itmMove As Boolean = False
        Dim itmCount As Integer = 0
        mySQL = "Select  " & _
                "  i.itmcode as itemCode, " & _
                "   i.itmnme as itemName" & _
                " from item i" & _
                " order by itemCode "
        dtItem = bp.GetSQLQuery(mySQL, Session("dbName"))
        For Each r As Object In dtItem.Rows
            itmCount = 0
            If Not itmMove Then
                If UCase(Trim(r("itemCode"))) = UCase(Trim(txtFromItem.Text)) Then
                    itmMove = True
                End If
            End If
            If itmMove Then
                Dim itemx As String = r("itemCode")

                'load item
                Dim rw As DataRow = dt1.NewRow
                rw("item") = itemx
                ' Joining every kept branch to the item's sold lines and grouping by branch
                ' returns one row per branch, with count 0 where nothing sold. This removes the
                ' per-branch loop and its Else branch. condx is rewritten to filter on B.brcode,
                ' since this query aliases the branch table as B.
                mySQL = "Select B.brnme as brnme, " & _
                        "       ifNull(count(ln.serno),0) as NoofItems " & _
                        "From branch B " & _
                        "Left Join " & _
                        "(Select l.brcode, " & _
                        "                    l.serNo " & _
                        "           From invl l " & _
                        "           Left Join invh h on l.transNo=h.transNo " & _
                        "           Where l.transNo<>'' and l.itemcd='" & Replace(itemx, "'", "''") & "' " & _
                        "                 and h.transDate between '" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "' and '" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & " 23:59:59' " & _
                        "          ) as ln on ln.brCode=B.brCode" & _
                        " where B.brnme <> 'In - Transit'" & _
                        "       and B.brnme <> 'In-Transit'" & _
                        "       and B.brnme not like '%VARIANCE'" & _
                        "       and B.brnme not like '%Repair'" & _
                        "                " & Replace(condx, "ln.brcode", "B.brcode") & _
                        "Group by B.brcode" & _
                        " Order by B.brnme "
                dt2 = bp.GetSQLQuery(mySQL, Session("dbName"))
                For Each row As Object In dt2.Rows
                    rw(row("brnme")) = row("NoofItems")
                    ' Only counts are gathered here; the loop adds no amount and no grand-total
                    ' row.
                    itmCount += CInt(row("NoofItems"))
                Next
                rw("TOTAL") = itmCount
                dt1.Rows.Add(rw)
            End If
            If itmMove Then
                If UCase(Trim(r("itemCode"))) = UCase(Trim(txtToItem.Text)) Then
                    itmMove = False
                End If
            End If
        Next
        GridViewItems.DataSource = dt1
        GridViewItems.DataBind()
    End Sub

    ''' <summary>
    ''' Each click rebuilds the whole grid from the current branch, dates and item range.
    ''' </summary>
    Protected Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        PopulateList()
    End Sub

End Class
