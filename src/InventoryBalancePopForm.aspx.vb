' Shows, for one item at one branch, how many serial-numbered units have status 0 and lists those
' serial numbers. The item code and branch code come from the query string on the first request.
' PopulateList then builds rows in tblInventoryBalanceReport: a header row, an item row with the
' count, and serial rows holding up to five serials each. Init runs before Load, so a request with
' no user code in session is sent to the login page before any query runs. The two fields are
' filled only on a first request, so a postback leaves them empty and builds no table.
Partial Public Class InventoryBalancePopForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Filled from the query string in Page_Load and read by PopulateList, so it must be set before
    ''' PopulateList runs.
    ''' </summary>
    Dim itemCode As String = ""
    Dim brcode As String = ""
    ''' <summary>
    ''' Skipped in the designer; at run time the session check happens here, before Page_Load
    ''' queries the database.
    ''' </summary>
    Private Sub PrintPage_Init(sender As Object, e As EventArgs) Handles Me.Init
        If Me.DesignMode = False Then
            Call InitiatePageDisplay("Invoice + Payment")
        End If
    End Sub
    Sub InitiatePageDisplay(mTitle As String)
        ' The one-argument Redirect ends the response, so Page_Load never runs for a request with
        ' no user code.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            itemCode = Request.QueryString("itemCode")
            brcode = Request.QueryString("brcode")
            PopulateList()
        End If
    End Sub

    ''' <summary>
    ''' Makes a value fit inside a single-quoted MySQL literal; Convert.ToString turns Nothing or
    ''' DBNull into an empty string first.
    ''' </summary>
    Private Shared Function EscapeSqlValue(value As Object) As String
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    Sub PopulateList()
        'PopulateList
        Dim dt As DataTable = New DataTable
        Dim dtitem As DataTable = New DataTable
        Dim baseClass As BasePage = New BasePage
        Dim mySQL As String = ""
        Dim docDisplay As String = ""
        'Filling the Item table
        mySQL = "Select        I.itmCode,        I.itmnme,        count(o.serialNo) as qty " & _
                "From Item I left join osri o on I.itmCode=o.itemCode " & _
                "where o.`status`=0 " & _
                "       and o.brcode='" & EscapeSqlValue(brcode) & "' " & _
                "       and I.itmCode ='" & EscapeSqlValue(itemCode) & "' " & _
                "Group By I.itmCode "
        ' The conditions on o sit in WHERE, so an item counts only if it has at least one serial
        ' with status 0 at the branch; otherwise the result is empty.
        dtitem = baseClass.GetSQLQuery(mySQL, Session("dbName"))
        ' With no matching row, not even the header row is added.
        If dtitem.Rows.Count > 0 Then
            Dim Trow As TableRow
            Dim tcell1 As TableCell
            Dim tcell2 As TableCell
            Dim tcell3 As TableCell

            Trow = New TableRow
            tcell1 = New TableCell
            tcell2 = New TableCell
            tcell3 = New TableCell
            tcell1.Text = "Item Code"
            tcell2.Text = "Item Description"
            tcell3.Text = "Qty"
            Trow.Cells.Add(tcell1)
            Trow.Cells.Add(tcell2)
            Trow.Cells.Add(tcell3)
            Me.tblInventoryBalanceReport.Rows.Add(Trow)

            ' The query filters on one item code and groups by it, so this loop runs at most once.
            For Each drow In dtitem.Rows
                Trow = New TableRow
                tcell1 = New TableCell
                tcell2 = New TableCell
                tcell3 = New TableCell
                tcell3.HorizontalAlign = HorizontalAlign.Right
                tcell1.Text = drow("itmCode")
                tcell2.Text = drow("itmnme")
                tcell3.Text = drow("qty")
                Trow.Cells.Add(tcell1)
                Trow.Cells.Add(tcell2)
                Trow.Cells.Add(tcell3)
                Trow.BorderStyle = BorderStyle.None
                Trow.Font.Bold = True
                Me.tblInventoryBalanceReport.Rows.Add(Trow)

                'Filling the Serial Number
                Dim serialCntr As Integer = 1
                ' serialTxt collects serials for the current display line; serialCntr is that
                ' serial's position in the line, from 1 to 5.
                Dim serialTxt As String = ""
                Dim dtSerial As DataTable = New DataTable
                mySQL = "Select        o.serialNo " & _
                        "From osri o " & _
                        "where o.`status`=0 " & _
                        "       and o.brcode='" & EscapeSqlValue(brcode) & "' " & _
                        "       and o.itemCode = '" & EscapeSqlValue(itemCode) & "' "
                dtSerial = baseClass.GetSQLQuery(mySQL, Session("dbName"))

                ' Each serial is followed by five spaces, and a row is emitted after every fifth.
                ' With 12 serials, rows come after the 5th and 10th, and the last 2 are left for
                ' the flush below.
                For Each sRow In dtSerial.Rows
                    serialTxt = serialTxt & sRow("serialNo") & "     "
                    If serialCntr = 5 Then
                        Dim Trow1 As TableRow
                        Dim Tcell01 As TableCell
                        Trow1 = New TableRow
                        Tcell01 = New TableCell
                        Tcell01.ColumnSpan = 5
                        Tcell01.Text = serialTxt
                        Trow1.Cells.Add(Tcell01)
                        Me.tblInventoryBalanceReport.Rows.Add(Trow1)
                        serialTxt = ""
                        serialCntr = 1
                    Else
                        serialCntr = serialCntr + 1
                    End If
                Next
                ' Flushes a partial line. With exactly 10 serials nothing is left here, so no
                ' empty row is added.
                If serialTxt <> "" Then
                    Dim Trow1 As TableRow
                    Dim Tcell01 As TableCell
                    Trow1 = New TableRow
                    Tcell01 = New TableCell
                    Tcell01.ColumnSpan = 5
                    Tcell01.Text = serialTxt
                    Trow1.Cells.Add(Tcell01)
                    Me.tblInventoryBalanceReport.Rows.Add(Trow1)
                    serialTxt = ""
                End If
            Next
        End If
    End Sub
End Class
