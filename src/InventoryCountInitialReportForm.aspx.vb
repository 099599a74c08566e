' Shows an inventory count report for the branch in Session("invBranchCode") and can post that
' count. On the first load, PopulateList reads the branch's newest invcount row, picks one of two
' item queries by its status, and writes one table row per item with two counts and their
' difference. The same rows are bound to a GridView that btnExport_Click finds by ID after running
' PopulateList again. btnPost_Click runs a fixed sequence of updates and an insert on invcountln,
' osri and invcount, then clears the branch session keys and redirects to the count form, as Back
' also does. Every SQL statement is built by concatenation, with values passed through SqlValue.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

''' <summary>
''' Reads its branch, database name, user details and format strings from Session keys set
''' elsewhere; it writes only transNo and clears the two branch keys.
''' </summary>
Public Class InventoryCountInitialReportForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Formats the value with the pattern in Session("Q_FormatQty"), which must hold a placeholder
    ''' such as "{0:N2}" for the number to appear; a non-numeric string such as "abc" gives an empty
    ''' result instead of an error.
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""

        If IsNumeric(iValue) = True Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Same approach as DisplayQty, but it takes a Double and uses the pattern in
    ''' Session("Q_FormatPrice").
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""

        If IsNumeric(iValue) = True Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Same approach as DisplayQty, using the pattern in Session("Q_FormatPercent").
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""

        If IsNumeric(iValue) = True Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Runs at Init, before Load, so the login check and the master page labels apply on every
    ''' request, postbacks included.
    ''' </summary>
    Private Sub InventoryCountInitialReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Inventory Count Initial Report")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect with only a URL ends the response, so the label code below does not
        ' run when no user code is in session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblTitle As New Label

        ' The master page must contain controls with these four IDs; the one Label variable is
        ' reused for each lookup.
        lblTitle = Page.Master.FindControl("lblName")
        lblTitle.Text = Session("usernm")

        lblTitle = Page.Master.FindControl("lblBranch")
        lblTitle.Text = Session("brnme")

        lblTitle = Page.Master.FindControl("lblDepartment")
        lblTitle.Text = Session("departmentName")

        lblTitle = Page.Master.FindControl("lblModule")
        lblTitle.Text = mTitle
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The report is built only on the first request; PopulateList does not read
        ' Session("transNo"), so the order of these two steps does not matter.
        If Not IsPostBack Then
            Call PopulateList()
            Session("transNo") = ""
        End If
    End Sub

    ''' <summary>
    ''' Finds the newest count for the branch and fills tblInventoryBalanceReport. Its status
    ''' decides the data source: a POSTED count reads both columns from its invcountln lines, and
    ''' any other status compares osri rows at the branch with the count's lines.
    ''' </summary>
    Sub PopulateList()
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dtFilter As New DataTable

        Dim BasePage As New BasePage
        Dim strSQL As String = ""

        Dim FilterString As String = ""
        Dim strTrNo As String = ""
        Dim strStatus As String = ""
        Dim strCountType As String = ""

        ' Ordering by transDate descending with Limit 1 returns only the newest count for the
        ' branch, whatever its status.
        strSQL = "select B.brnme, I.* " & _
                "From invcount I " & _
                "left Join Branch B on B.brcode=I.brcode " & _
                "Where I.brcode='" & SqlValue(Session("invBranchCode")) & "' " & _
                "Order by transDate desc Limit 1"
        dt = BasePage.GetSQLQuery(strSQL, Session("dbName"))

        ' Only the first row is read. With no row, strTrNo, strStatus and strCountType stay empty,
        ' so the unposted path runs with an empty transaction number and no filter.
        For Each dr As Object In dt.Rows
            strTrNo = dr("transNo")
            strStatus = dr("Status")

            ' A countType other than 0 or 1 leaves strCountType empty, so that count is handled
            ' like a full count.
            If dr("countType") = 0 Then
                strCountType = "Full Count"
            ElseIf dr("countType") = 1 Then
                strCountType = "Partial Count"
            End If

            Exit For
        Next

        ' For a partial count, items are limited to codes listed in invCountFilter for this count,
        ' matched by item code for 'Item' rows and by itmsgrpcod for 'Group' rows. The text starts
        ' with "and" so it can follow any Where clause, and it refers to alias IM, so any query
        ' that uses it must join item as IM.
        If UCase(strCountType) = UCase("Partial Count") Then
            FilterString = "  and (" & _
                            "      IM.itmcode in (select code from invCountFilter where transNo = '" & SqlValue(strTrNo) & "' and filterType = 'Item')" & _
                            "       or" & _
                            "       IM.itmsgrpcod in (select code from invCountFilter where transNo = '" & SqlValue(strTrNo) & "' and filterType = 'Group')" & _
                            "       )"
        Else
            FilterString = ""
        End If

        ' A posted count hides Post so the page cannot post it again, and both columns come only
        ' from invcountln lines of this count; FilterString is not applied on this path.
        If strStatus = "POSTED" Then
            btnPost.Visible = False

            ' Each half groups by itemCd, so count(distinct itemcd) is 1 per item. The first half
            ' sets cnt for lines posted with varianceCount 0 or left as VARIANCE with -1. The
            ' second half sets iCnt for POSTED lines with 0 or 1. For example, a line posted with
            ' 0 gives cnt 1, iCnt 1, variance 0; one with 1 gives 0, 1, variance 1; a -1 line
            ' gives 1, 0, shown as "(1)".
            strSQL = "Select itmCode, " & _
                            "       itmnme, " & _
                            "       sum(cnt) as cnt, " & _
                            "       sum(iCnt) as iCnt " & _
                            "From ( " & _
                            "       ( " & _
                            "      Select " & _
                            "             itemCd as itmCode, " & _
                            "             itemnm as itmnme, " & _
                            "             count(distinct itemcd) as cnt, " & _
                            "             0 as iCnt " & _
                            "       From invcountln o " & _
                            "       Where brCode = '" & SqlValue(Session("invBranchCode")) & "' " & _
                            "               and transNo = '" & SqlValue(strTrNo) & "' " & _
                            "               and ( " & _
                            "                       (stat='POSTED' and varianceCount=0) " & _
                            "                           or " & _
                            "                       (stat='VARIANCE' and ifnull(varianceCount,0)='-1') " & _
                            "                   ) " & _
                            "       Group by itemCd " & _
                            "       having count(invCountLnID) > 0 " & _
                            "       ) " & _
                            "       Union" & _
                            "       (" & _
                            "       Select " & _
                            "               itemCd as itmCode, " & _
                            "               itemnm as itmnme, " & _
                            "               0 as cnt, " & _
                            "               count(distinct itemcd) as iCnt " & _
                            "       From invcountln " & _
                            "       Where (varianceCount=0 or ifnull(varianceCount,0)=1 ) " & _
                            "         and brCode = '" & SqlValue(Session("invBranchCode")) & "' " & _
                            "         and transNo = '" & SqlValue(strTrNo) & "' " & _
                            "         and stat='POSTED' " & _
                            "       Group by itemCd " & _
                            "       having count(invCountLnID) > 0 " & _
                            "       )" & _
                            "     ) as Temp " & _
                            "Group by itmCode " & _
                            "Order By itmnme "
            dt1 = BasePage.GetSQLQuery(strSQL, Session("dbName"))

            ' On the first load the grid is bound but never placed on the page, so only the export
            ' postback makes it reachable.
            If dt1.Rows.Count > 0 Then
                Dim tempgv As New GridView
                tempgv.DataSource = dt1
                tempgv.DataBind()
                ' Export finds the grid on the page by this ID; it joins the page only then.
                tempgv.ID = "tempgv"
                If IsPostBack Then Page.Controls.Add(tempgv)
                btnExport.Enabled = True
            Else
                btnExport.Enabled = False
            End If

            ' Rows come from the same DataTable the grid was bound to. Variance is iCnt minus cnt,
            ' and a negative value is shown without its sign in parentheses.
            For Each dr As Object In dt1.Rows
                Dim intCnt As Integer = 0
                Dim intiCnt As Integer = 0
                Dim intVariance As Integer = 0

                intCnt = dr("cnt")
                intiCnt = dr("iCnt")
                intVariance = intiCnt - intCnt

                ' Skips any row whose two sums are both zero; every other row gets exactly five
                ' cells.
                If intCnt > 0 Or intiCnt > 0 Then
                    Dim tRow As New TableRow 'row
                    Dim tCell As TableCell 'column
                    Dim tCell1 As TableCell
                    Dim tCell2 As TableCell
                    Dim tCell3 As TableCell
                    Dim tCell4 As TableCell

                    tCell = New TableCell 'column
                    tCell1 = New TableCell
                    tCell2 = New TableCell
                    tCell3 = New TableCell
                    tCell4 = New TableCell

                    ' The three numeric columns (cnt, iCnt, variance) are right-aligned, while
                    ' code and name keep the default alignment.
                    tCell2.HorizontalAlign = HorizontalAlign.Right
                    tCell3.HorizontalAlign = HorizontalAlign.Right
                    tCell4.HorizontalAlign = HorizontalAlign.Right

                    tCell.Text = dr("itmCode")
                    tCell1.Text = dr("itmnme")
                    tCell2.Text = intCnt
                    tCell3.Text = intiCnt
                    ' For example, cnt 3 and iCnt 1 give -2, which is displayed as "(2)"; zero and
                    ' positive values are shown as plain numbers.
                    If intVariance < 0 Then
                        tCell4.Text = "(" & CStr(intVariance * -1) & ")"

                    Else
                        tCell4.Text = intVariance
                    End If

                    tRow.Cells.Add(tCell)
                    tRow.Cells.Add(tCell1)
                    tRow.Cells.Add(tCell2)
                    tRow.Cells.Add(tCell3)
                    tRow.Cells.Add(tCell4)

                    tblInventoryBalanceReport.Rows.Add(tRow)

                End If
            Next

        Else
            ' An unposted count shows Post. Here cnt comes from osri rows at the branch with
            ' status 0, and iCnt from this count's lines.
            btnPost.Visible = True

            ' The first half gives cnt as the number of distinct serials per item in osri with
            ' status 0 at the branch. The second gives iCnt 1 per item that has lines in this
            ' count with varianceCount null or 0. The outer join to item as IM lets FilterString
            ' apply to both halves. For example, three serials on file and a scanned line for the
            ' item give cnt 3, iCnt 1, shown as "(2)".
            strSQL = "Select Temp.itmCode, " & _
                            "       Temp.itmnme, " & _
                            "       sum(Temp.cnt) as cnt, " & _
                            "       sum(Temp.iCnt) as iCnt " & _
                            "From ( " & _
                            "       ( " & _
                            "      Select " & _
                            "             im.itmCode, " & _
                            "             im.itmnme, " & _
                            "             count(distinct o.sysserial) as cnt, " & _
                            "             0 as iCnt " & _
                            "       From osri o " & _
                            "       Left Join item im on o.itemcode=im.itmCode " & _
                            "       Where o.brCode = '" & SqlValue(Session("invBranchCode")) & "' " & _
                            "         and o.status=0  " & _
                            "       Group by im.itmCode " & _
                            "       having count(o.sysserial) > 0 " & _
                            "       ) " & _
                            "       Union" & _
                            "       (" & _
                            "       Select " & _
                            "               itemCd as itmCode, " & _
                            "               itemnm as itmnme, " & _
                            "               0 as cnt, " & _
                            "               count(distinct itemcd) as iCnt " & _
                            "       From invcountln " & _
                            "       Where ifnull(varianceCount,0) = 0 " & _
                            "         and brCode = '" & SqlValue(Session("invBranchCode")) & "' " & _
                            "         and transNo = '" & SqlValue(strTrNo) & "' " & _
                            "       Group by itemCd " & _
                            "       having count(invCountLnID) > 0 " & _
                            "       )" & _
                            "     ) as Temp " & _
                            "Left Join Item IM on Temp.itmCode=im.itmCode " & _
                            "Where 1=1 " & FilterString & _
                            "Group by Temp.itmCode " & _
                            "Order By Temp.itmnme "
            dt1 = BasePage.GetSQLQuery(strSQL, Session("dbName"))

            ' Same grid handling as the posted path: it is added to the page only on postback and
            ' only when rows exist.
            If dt1.Rows.Count > 0 Then
                Dim tempgv As New GridView
                tempgv.DataSource = dt1
                tempgv.DataBind()
                ' Export finds the grid on the page by this ID; it joins the page only then.
                tempgv.ID = "tempgv"
                If IsPostBack Then Page.Controls.Add(tempgv)
                btnExport.Enabled = True
            Else
                btnExport.Enabled = False
            End If

            ' Renders rows exactly as the posted path does, including the parentheses for a
            ' negative variance.
            For Each dr As Object In dt1.Rows
                Dim intCnt As Integer = 0
                Dim intiCnt As Integer = 0
                Dim intVariance As Integer = 0

                intCnt = dr("cnt")
                intiCnt = dr("iCnt")
                intVariance = intiCnt - intCnt

                If intCnt > 0 Or intiCnt > 0 Then
                    Dim tRow As New TableRow 'row
                    Dim tCell As TableCell 'column
                    Dim tCell1 As TableCell
                    Dim tCell2 As TableCell
                    Dim tCell3 As TableCell
                    Dim tCell4 As TableCell
                    tCell = New TableCell 'column
                    tCell1 = New TableCell
                    tCell2 = New TableCell
                    tCell3 = New TableCell
                    tCell4 = New TableCell

                    tCell2.HorizontalAlign = HorizontalAlign.Right
                    tCell3.HorizontalAlign = HorizontalAlign.Right
                    tCell4.HorizontalAlign = HorizontalAlign.Right

                    tCell.Text = dr("itmCode")
                    tCell1.Text = dr("itmnme")
                    tCell2.Text = intCnt
                    tCell3.Text = intiCnt
                    If intVariance < 0 Then
                        tCell4.Text = "(" & CStr(intVariance * -1) & ")"

                    Else
                        tCell4.Text = intVariance
                    End If

                    tRow.Cells.Add(tCell)
                    tRow.Cells.Add(tCell1)
                    tRow.Cells.Add(tCell2)
                    tRow.Cells.Add(tCell3)
                    tRow.Cells.Add(tCell4)

                    tblInventoryBalanceReport.Rows.Add(tRow)

                End If
            Next

        End If
    End Sub
    
    ''' <summary>
    ''' Posts the ON-GOING count in order: mark lines whose serials sit in osri under another branch
    ''' and move those rows here, insert -1 lines for items with no count line, post the remaining
    ''' null lines, move osri rows of -1 items to the variance branch, then mark the invcount row
    ''' POSTED. Each step depends on the varianceCount values the earlier steps leave behind.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim dt As New DataTable
        Dim dt1 As New DataTable
        Dim dt2 As New DataTable
        Dim BasePage As New BasePage

        Dim strSQL As String = ""
        Dim FilterString As String = ""
        Dim strTrNo As String = ""
        Dim strCountType As String = ""

        ' Unlike PopulateList, this selects only an ON-GOING count. The query has no ordering, so
        ' if the branch has several such counts, the first row returned is the one posted.
        strSQL = "select B.brnme, I.* " & _
                "From invcount I " & _
                "left Join Branch B on B.brcode=I.brcode " & _
                "Where I.brcode='" & SqlValue(Session("invBranchCode")) & "' " & _
                "   and I.Status='ON-GOING'"
        dt = BasePage.GetSQLQuery(strSQL, Session("dbName"))

        For Each dr As Object In dt.Rows
            strTrNo = dr("transNo")

            If dr("countType") = 0 Then
                strCountType = "Full Count"
            ElseIf dr("countType") = 1 Then
                strCountType = "Partial Count"
            End If

            Exit For
        Next

        ' With no ON-GOING count nothing is written, and the report is rebuilt instead.
        If strTrNo = "" Then
            Call PopulateList()
            Exit Sub
        End If

        ' Same filter as in PopulateList; each statement below that appends it joins item under
        ' the IM name.
        If UCase(strCountType) = UCase("Partial Count") Then
            FilterString = "  and (" & _
                            "      IM.itmcode in (select code from invCountFilter where transNo = '" & SqlValue(strTrNo) & "' and filterType = 'Item')" & _
                            "       or" & _
                            "       IM.itmsgrpcod in (select code from invCountFilter where transNo = '" & SqlValue(strTrNo) & "' and filterType = 'Group')" & _
                            "       )"
        Else
            FilterString = ""
        End If

        ' Count lines whose serial is on hand in osri under another branch get varianceCount 1, and their
        ' osri row is moved to this branch with status 0. Running this first keeps the posting step below
        ' off these lines, since that step only takes varianceCount null.
        strSQL = "Update invcountln I " & _
                        "Left Join osri O on I.serno=O.serialNo " & _
                        "Left Join Item IM on IM.itmcode=O.itemCode  " & _
                        "Set " & _
                        "   I.varianceCount = 1, " & _
                        "   I.stat='POSTED', " & _
                        "   O.`status` = 0,  " & _
                        "   O.brCode = '" & SqlValue(Session("invBranchCode")) & "' " & _
                        "Where I.brCode = '" & SqlValue(Session("invBranchCode")) & "' " & _
                        "  and I.transNo = '" & SqlValue(strTrNo) & "' " & _
                        "  and I.brCode <> O.brCode " & _
                        FilterString & _
                        "  and O.`status` = 0 "
        BasePage.RunSQL(strSQL, Session("dbName"))

        ' Every on-hand item at this branch with no line in this count gets a VARIANCE line with
        ' varianceCount -1 and qty 1. Serno and itemcd both hold the item code. Lines from the
        ' step above already exist, so those items are excluded here.
        strSQL = "Insert Into invcountln ( " & _
                        "stat, " & _
                        " transno, " & _
                        " brcode, " & _
                        " usercd, " & _
                        " serno, " & _
                        " itemcd, " & _
                        " itemnm, " & _
                        " fromWarehouse, " & _
                        " qty, " & _
                        " dtadded, " & _
                        " varianceCount " & _
                        " ) Select  'VARIANCE', " & _
                        " '" & SqlValue(Trim(strTrNo)) & "', " & _
                        " '" & SqlValue(Session("invBranchCode")) & "', " & _
                        " '" & SqlValue(Session("usercd")) & "', " & _
                        " iM.itmCode, " & _
                        " iM.itmCode, " & _
                        " iM.itmnme, " & _
                        " '', " & _
                        " '1', " & _
                        " now(), " & _
                        " '-1' " & _
                        "From osri o " & _
                        "Left Join item iM on o.itemcode=iM.itmCode " & _
                        "Where o.brCode = '" & SqlValue(Session("invBranchCode")) & "' " & _
                        "  and o.`status`=0  " & _
                        FilterString & _
                        "  and o.itemcode not in (Select " & _
                        "                           itemcd " & _
                        "                       From invcountln " & _
                        "                       Where brCode = '" & SqlValue(Session("invBranchCode")) & "' " & _
                        "                               and transNo = '" & SqlValue(strTrNo) & "' " & _
                        "                      ) "
        BasePage.RunSQL(strSQL, Session("dbName"))

        ' Marks as POSTED with 0 the lines of this count still at null whose item has any osri row
        ' at this branch; osri status is not part of the condition. Lines set to 1 or -1 above are
        ' skipped. Lines whose item has no osri row at this branch keep null and their current
        ' stat.
        strSQL = "Update invcountln I " & _
                        "Left Join osri O on I.itemcd=O.itemCode " & _
                        "Left Join Item IM on IM.itmcode=O.itemCode " & _
                        "Set " & _
                        "   I.stat = 'POSTED', " & _
                        "   I.varianceCount = 0 " & _
                        "Where O.brCode = '" & SqlValue(Session("invBranchCode")) & "' " & _
                        "  and I.transNo = '" & SqlValue(strTrNo) & "' " & _
                        FilterString & _
                        "  and varianceCount is null " & _
                        "  /*and O.`status`=0*/ "
        BasePage.RunSQL(strSQL, Session("dbName"))

        ' The variance branch is an HO-type branch whose name starts with the counted branch's
        ' name and ends in "Variance". If none matches, the loop body never runs and osri rows of
        ' -1 items stay at this branch.
        strSQL = "Select brcode " & _
                           "From branch " & _
                           "Where brnme like '" & SqlValue(Session("invBranchName")) & "%Variance' " & _
                           "   and type='HO' "
        dt2 = BasePage.GetSQLQuery(strSQL, Session("dbName"))

        ' If several branches match, only the first pass moves rows, since moved rows no longer
        ' carry this branch code.
        For Each dr As Object In dt2.Rows
            ' Moves the on-hand osri rows of items marked -1 by the insert above to the variance branch. This
            ' must run after that insert.
            strSQL = "Update osri o " & _
                        "Left Join Item IM on IM.itmcode=O.itemCode " & _
                        "Set " & _
                        "   brcode = '" & SqlValue(dr("brcode")) & "' " & _
                        "Where brCode = '" & SqlValue(Session("invBranchCode")) & "' " & _
                        "  and `status`=0  " & _
                        FilterString & _
                        "  and itemcode in (Select " & _
                        "                        itemcd " & _
                        "                   From invcountln " & _
                        "                   Where brCode = '" & SqlValue(Session("invBranchCode")) & "' " & _
                        "                           and transNo = '" & SqlValue(strTrNo) & "' " & _
                        "                           and varianceCount = '-1'  " & _
                        "                  ) "
            BasePage.RunSQL(strSQL, Session("dbName"))
        Next

        ' Marking the header POSTED comes last, so a later report for this count takes the posted
        ' path, which reads only invcountln.
        strSQL = "Update invcount " & _
                        "Set " & _
                        "   status = 'POSTED' " & _
                        "Where brCode = '" & SqlValue(Session("invBranchCode")) & "' " & _
                        "  and transNo = '" & SqlValue(strTrNo) & "' "
        BasePage.RunSQL(strSQL, Session("dbName"))

        ' Clears both branch keys so no later request reuses this branch until one is chosen
        ' again.
        Session("invBranchCode") = ""
        Session("invBranchName") = ""
        Response.Redirect("InventoryCountForm.aspx")
    End Sub

    ''' <summary>
    ''' Leaves without writing anything and clears the same session keys as posting does.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Session("invBranchCode") = ""
        Session("invBranchName") = ""
        Response.Redirect("InventoryCountForm.aspx")
    End Sub

    ''' <summary>The exported grid is rendered outside the page's form.</summary>
    Public Overrides Sub VerifyRenderingInServerForm(control As System.Web.UI.Control)
    End Sub

    ''' <summary>
    ''' Exports the rebuilt grid to an .xls file named from the short date and Session("brcode"), a
    ''' different key from the invBranchCode used by the queries.
    ''' </summary>
    Private Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        Dim objUtilities As New Utilities

        ' The grid is built again: it is not kept across the postback.
        PopulateList()
        ' PopulateList adds the grid only when its query returns rows; with none, FindControl
        ' returns Nothing, and that value is what gets passed here.
        objUtilities.ExportToExcel(Page.FindControl("tempgv"), "IVC_" & Now.ToShortDateString & "_" & Session("brcode") & ".xls", "Inventory Count Initial Report")
        objUtilities = Nothing
    End Sub

    ''' <summary>
    ''' Nothing and DBNull become an empty string, so a missing session key puts '' into the SQL
    ''' instead of raising an error. Any other value is converted with CStr and escaped by
    ''' MySqlHelper.EscapeString. Callers add the surrounding single quotes themselves.
    ''' </summary>
    Private Function SqlValue(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return ""
        End If

        Return MySqlHelper.EscapeString(CStr(value))
    End Function
End Class
