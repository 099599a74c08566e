' Builds an HTML report for one inventory count transaction. For each item with counted variances,
' it shows the number of distinct serials and then the serials themselves, five per row, each
' marked by its variance value. PopulateList adds rows directly to tblInventoryBalanceReport,
' running one summary query and then one serial query per item. It runs on the first load and
' again from the refresh button, using the text in txtTransNo. Rows added at runtime are not kept
' in view state, so a postback that does not call PopulateList renders the table without rows.
Imports System.Data
Imports VBDBHelper
Imports QCore

Public Class InventoryCountPerSerialReportForm
    Inherits System.Web.UI.Page

    Private Sub InventoryCountPerSerialReportForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Inventory Count per Serial Report")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Same login gate as the other forms: no user code in session sends the request to the
        ' login page before the header is filled.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As Label = New Label
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")

        Dim lblBranch As Label = New Label
        lblBranch = Page.Master.FindControl("lblBranch")
        lblBranch.Text = Session("brnme")

        Dim lblDepartment As Label = New Label
        lblDepartment = Page.Master.FindControl("lblDepartment")
        lblDepartment.Text = Session("departmentName")

        Dim lblModule As Label = New Label
        lblModule = Page.Master.FindControl("lblModule")
        lblModule.Text = mTitle

        Dim Link As LinkButton = New LinkButton
        If mTitle = "" Then
            Link = Page.Master.FindControl("MainMenuLink")
            Link.Visible = False
            Link = Page.Master.FindControl("ChangePasswordLink")
            Link.Visible = True
            Link = Page.Master.FindControl("LogoutLink")
            Link.Visible = True
        Else
            Link = Page.Master.FindControl("MainMenuLink")
            Link.Visible = True
            Link = Page.Master.FindControl("ChangePasswordLink")
            Link.Visible = False
            Link = Page.Master.FindControl("LogoutLink")
            Link.Visible = False
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The report is built once on the first load from the initial text of txtTransNo; transNo
        ' is cleared only on that first request.
        If Not IsPostBack Then
            PopulateList()
            Session("transNo") = ""
        End If
    End Sub

    Public Sub PopulateList()
        Dim dt As DataTable = New DataTable
        Dim dBal As DataTable = New DataTable
        Dim cReports As BasePage = New BasePage
        Dim mySQL As String = ""
        Dim retVal As String = ""
        ' Only lines with a non-null varianceCount count. Quotes are doubled and backslashes
        ' escaped so the typed number stays inside the SQL string literal. Grouped by itemCd, qty
        ' is the number of distinct serials for that item.
        mySQL = "Select I.itemCd, " & _
                "      I.itemnm, " & _
                "      count(distinct I.serNo) as qty " & _
                "From invcountln I where I.varianceCount is not null  " & _
                "      and I.transNo='" & Replace(Replace(txtTransNo.Text, "\", "\\"), "'", "''") & "' " & _
                "group By I.itemCd "
        dBal = cReports.GetSQLQuery(mySQL, Session("dbName"))
        ' The header row is added only when at least one item comes back, so an empty result
        ' leaves the table with no rows.
        If dBal.Rows.Count > 0 Then
            Dim tr As New TableRow
            Dim tc1 As New TableCell
            Dim tc2 As New TableCell
            Dim tc3 As New TableCell
            tc1.Text = "Item Code"
            tc2.Text = "Item Description"
            tc3.Text = "Qty"
            tr.Cells.Add(tc1)
            tr.Cells.Add(tc2)
            tr.Cells.Add(tc3)
            tblInventoryBalanceReport.Rows.Add(tr)
            For Each dRow In dBal.Rows
                Dim tr1 As New TableRow
                Dim tc4 As New TableCell
                Dim tc5 As New TableCell
                Dim tc6 As New TableCell
                tc6.HorizontalAlign = HorizontalAlign.Right
                tc4.Text = Server.HtmlEncode(Convert.ToString(dRow("itemCd")))
                tc5.Text = Server.HtmlEncode(Convert.ToString(dRow("itemnm")))
                tc6.Text = dRow("qty")
                tr1.Cells.Add(tc4)
                tr1.Cells.Add(tc5)
                tr1.Cells.Add(tc6)
                tblInventoryBalanceReport.Rows.Add(tr1)

                ' c is the position of the next serial within the current display row, running
                ' from 1 to 5.
                Dim c As Integer = 1
                Dim mySerial As String = ""
                Dim dserial As DataTable = New DataTable
                ' Serials for the current item within the same transaction, ordered by
                ' varianceCount so serials with equal variance sit together.
                mySQL = "Select distinct I.serNo, " & _
                "      varianceCount " & _
                "From invcountln I where I.varianceCount is not null  " & _
                "      and I.transNo='" & Replace(Replace(txtTransNo.Text, "\", "\\"), "'", "''") & "'  " & _
                "      and I.itemCd='" & Replace(Replace(Convert.ToString(dRow("itemCd")), "\", "\\"), "'", "''") & "' " & _
                "order By varianceCount "
                dserial = cReports.GetSQLQuery(mySQL, Session("dbName"))
                For Each drow1 In dserial.Rows
                    ' Marks each serial by its variance: 1 gets a trailing asterisk, -1 is wrapped
                    ' in parentheses, and 0 is shown plain. Any other value adds nothing but still
                    ' advances c, so that display row holds fewer than five serials.
                    If drow1("varianceCount") = "1" Then
                        mySerial &= Server.HtmlEncode(Convert.ToString(drow1("serNo"))) & "*     "
                    ElseIf drow1("varianceCount") = "-1" Then
                        mySerial &= "(" & Server.HtmlEncode(Convert.ToString(drow1("serNo"))) & ")     "
                    ElseIf drow1("varianceCount") = "0" Then
                        mySerial &= Server.HtmlEncode(Convert.ToString(drow1("serNo"))) & "     "
                    End If
                    ' After the fifth serial, the buffer is flushed as a row spanning all three
                    ' columns. Example: 12 serials give two rows of 5 here, and the remaining 2
                    ' are written after the loop.
                    If c = 5 Then
                        Dim tr2 As New TableRow
                        Dim tc7 As New TableCell
                        tc7.ColumnSpan = 3
                        tc7.Text = mySerial
                        tr2.Cells.Add(tc7)
                        tblInventoryBalanceReport.Rows.Add(tr2)
                        mySerial = ""
                        c = 1
                    Else
                        c = c + 1
                    End If
                Next

                ' Writes the partial last row; it is skipped when the count was an exact multiple
                ' of five, because the buffer was just emptied.
                If mySerial <> "" Then
                    Dim tr3 As New TableRow
                    Dim tc8 As New TableCell
                    tc8.ColumnSpan = 3
                    tc8.Text = mySerial
                    tr3.Cells.Add(tc8)
                    tblInventoryBalanceReport.Rows.Add(tr3)
                    mySerial = ""
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The controls are disabled and relabeled while the report is rebuilt from the current
    ''' transaction number, then restored before the page renders.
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

End Class
