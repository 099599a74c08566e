' Builds an HTML table of counted items for the transaction number typed into txtTransNo, using
' only lines whose varianceCount is 0 or 1. Each item row gives the item code, its name and its
' count of distinct serials, and is followed by rows holding its serial numbers. Init fills the
' master page's user, branch, department and module labels from session values, and redirects to
' the login page when no user code is in session. PopulateList runs on first load and again on
' each Refresh click. It queries through BasePage.GetSQLQuery against the session's database name,
' and runs a second query for each item's serials.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class InventoryCountedItemsReportForm
    Inherits System.Web.UI.Page

#Region "Page Display"

    ''' <summary>
    ''' Runs at Init, before Load, so the login check and the master labels are handled before any
    ''' report query runs.
    ''' </summary>
    Private Sub InventoryCountedItemsReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Inventory Counted Items Report")
    End Sub
    ''' <summary>
    ''' An empty title shows the change-password and logout links and hides the main-menu link; any
    ''' other title does the reverse. Init always passes a non-empty title, so this page takes the
    ''' second branch.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' With no user code in session, the request is sent to the login page before any
        ' master-page label is read or written.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

        Dim lblControl As New Label
        lblControl = Page.Master.FindControl("lblName")
        lblControl.Text = Session("usernm")

        lblControl = Page.Master.FindControl("lblBranch")
        lblControl.Text = Session("brnme")

        lblControl = Page.Master.FindControl("lblDepartment")
        lblControl.Text = Session("departmentName")

        lblControl = Page.Master.FindControl("lblModule")
        lblControl.Text = mTitle

        Dim lnkControl As New LinkButton
        If mTitle = "" Then
            lnkControl = Page.Master.FindControl("MainMenuLink")
            lnkControl.Visible = False
            lnkControl = Page.Master.FindControl("ChangePasswordLink")
            lnkControl.Visible = True
            lnkControl = Page.Master.FindControl("LogoutLink")
            lnkControl.Visible = True
        Else
            lnkControl = Page.Master.FindControl("MainMenuLink")
            lnkControl.Visible = True
            lnkControl = Page.Master.FindControl("ChangePasswordLink")
            lnkControl.Visible = False
            lnkControl = Page.Master.FindControl("LogoutLink")
            lnkControl.Visible = False
        End If
    End Sub

#End Region

#Region "Function"
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' The table is rebuilt on first load only here; a postback rebuilds it through
            ' btnRefresh_Click.
            PopulateList()
            Session("transNo") = ""
        End If

    End Sub
    ''' <summary>
    ''' Rows added to tblInventoryBalanceReport from code are not kept across postbacks, so each
    ''' call starts from the table's markup and appends a header and the item rows.
    ''' </summary>
    Sub PopulateList()
        Dim dtJobOrder As New DataTable
        Dim dt As New DataTable
        Dim mBase As New BasePage
        Dim strSQL As String = ""
        Dim asOfDate As String = ""

        ' The transaction number is spliced into the SQL text after each backslash is doubled and
        ' each single quote is doubled. The query groups by item and counts distinct serials, so a
        ' serial that appears on several lines counts once.
        strSQL = "Select I.itemCd, " & _
                 "      I.itemnm, " & _
                 "      count(distinct I.serNo) as qty From invcountln I where (I.varianceCount=0 or I.varianceCount=1) " & _
                 "       and I.transNo='" & Replace(Replace(txtTransNo.Text, "\", "\\"), "'", "''") & "' group By I.itemCd "
        dt = mBase.GetSQLQuery(strSQL, Session("dbName"))

        ' No header row is written when the query returns no items, which leaves the table as the
        ' markup defines it.
        If dt.Rows.Count > 0 Then
            Dim row As TableRow = New TableRow()
            Dim cell1 As TableCell = New TableCell()
            Dim cell2 As TableCell = New TableCell
            Dim cell3 As TableCell = New TableCell
            cell1.Text = "Item Code"
            cell2.Text = "Item Description"
            cell3.Text = "Qty"

            row.Cells.Add(cell1)
            row.Cells.Add(cell2)
            row.Cells.Add(cell3)
            tblInventoryBalanceReport.Rows.Add(row)

            For Each drRow In dt.Rows
                Dim row2 As TableRow = New TableRow()
                Dim cell4 As TableCell = New TableCell()
                Dim cell5 As TableCell = New TableCell
                Dim cell6 As TableCell = New TableCell
                cell6.HorizontalAlign = HorizontalAlign.Right

                cell4.Text = Server.HtmlEncode(drRow("itemCd"))
                cell5.Text = Server.HtmlEncode(drRow("itemnm"))
                ' Qty is a numeric count from the query, so it is not HTML-encoded like the text
                ' columns.
                cell6.Text = drRow("qty")

                row2.Cells.Add(cell4)
                row2.Cells.Add(cell5)
                row2.Cells.Add(cell6)
                tblInventoryBalanceReport.Rows.Add(row2)

                ' ctr counts serials placed in the current output row and starts at 1, so a row is
                ' flushed after every fifth serial.
                Dim ctr As Integer = 1
                Dim serialList As String = ""
                Dim dtItems As New DataTable
                ' Lists the item's distinct serials for the same transaction, ordered by
                ' varianceCount. With the 0-or-1 filter, plain serials therefore come before the
                ' starred ones.
                strSQL = "Select distinct I.serNo, " & _
                         "      varianceCount From invcountln I where (I.varianceCount=0 or I.varianceCount=1) " & _
                         "       and I.transNo='" & Replace(Replace(txtTransNo.Text, "\", "\\"), "'", "''") & "'" & _
                         "        and I.itemCd='" & Replace(Replace(drRow("itemCd").ToString(), "\", "\\"), "'", "''") & "' order By varianceCount "
                dtItems = mBase.GetSQLQuery(strSQL, Session("dbName"))

                For Each drItem In dtItems.Rows
                    ' A serial with varianceCount 1 gets a trailing "*", and one with 0 is shown
                    ' bare. Each entry is HTML-encoded and padded with spaces.
                    If drItem("varianceCount") = "1" Then
                        serialList = serialList & Server.HtmlEncode(drItem("serNo")) & "*     "
                    ElseIf drItem("varianceCount") = "-1" Then
                        serialList = serialList & "(" & Server.HtmlEncode(drItem("serNo")) & ")     "
                    ElseIf drItem("varianceCount") = "0" Then
                        serialList = serialList & Server.HtmlEncode(drItem("serNo")) & "     "
                    End If

                    ' For example, 12 serials give ctr values 1 to 5 twice, emitting two full rows
                    ' of five, and leave two serials for the check after the loop.
                    If ctr = 5 Then
                        Dim rowItem As TableRow = New TableRow()
                        Dim cellItem As TableCell = New TableCell()

                        ' Spans all three columns so the serials run under the item's code, name
                        ' and qty.
                        cellItem.ColumnSpan = 3
                        cellItem.Text = serialList

                        rowItem.Cells.Add(cellItem)
                        tblInventoryBalanceReport.Rows.Add(rowItem)

                        serialList = ""
                        ctr = 1
                    Else
                        ctr = ctr + 1
                    End If
                Next

                ' Writes the last partial group, such as the two leftover serials in the 12-serial
                ' example. An item with a multiple of five serials leaves serialList empty, so no
                ' extra row is added.
                If Not serialList = "" Then
                    Dim rowItem As TableRow = New TableRow()
                    Dim cellItem As TableCell = New TableCell()

                    cellItem.ColumnSpan = 3
                    cellItem.Text = serialList

                    rowItem.Cells.Add(cellItem)
                    tblInventoryBalanceReport.Rows.Add(rowItem)

                    serialList = ""
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' The controls are switched off during the rebuild and switched back on once PopulateList
    ''' returns, all within the same request.
    ''' </summary>
    Protected Sub btnRefresh_Click(sender As Object, e As EventArgs) Handles btnRefresh.Click
        txtTransNo.Enabled = False
        btnRefresh.Enabled = False
        btnPrintPreview.Enabled = False
        btnPrintPreview.Text = "Generating Report... Please wait"

        PopulateList()

        btnPrintPreview.Text = "Print Preview"
        btnPrintPreview.Enabled = True
        txtTransNo.Enabled = True
        btnRefresh.Enabled = True
    End Sub

#End Region
End Class
