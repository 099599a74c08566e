' Builds a printable view of one stored transaction on the first request. Init sends users without
' a "usercd" session value to the login form. Page_Load copies the "id" query value into
' Session("transNo") and uses the "m" value to pick one builder. Each builder reads that session
' key, runs queries through BasePage.GetSQLQuery against Session("dbName"), fills labels or adds
' table rows, and then makes its panel visible.
Imports System.Web.UI.WebControls

Public Class DRPrintPage
    Inherits System.Web.UI.Page


    Private Sub PrintPage_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' The DesignMode check keeps the login redirect from running inside a designer.
        If Not Me.DesignMode Then InitiatePageDisplay("Invoice + Payment")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' This runs during Init, so a user without a session code is redirected before Page_Load
        ' can query anything.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Postbacks skip this block, so the queries run only on the first request.
        If Me.IsPostBack = False Then
            ' Every builder reads the transaction number back from the session, so this assignment
            ' must come before the Select Case.
            Session("transNo") = Request.QueryString("id")
            ' "ti" and any unknown code match a case with no builder, so no query runs and no
            ' panel is turned on.
            Select Case Request.QueryString("m")
                Case "ip"
                    PrintInvoicePayment()
                Case "to"
                    PrintTransferOut()
                Case "ex"
                    PrintExhangePayment()
                Case "ti"
                Case Else

            End Select
        End If
    End Sub


    ''' <summary>
    ''' Appending "" turns Nothing into an empty string. The escaped result is placed between single
    ''' quotes in the SQL the builders create.
    ''' </summary>
    Private Function SqlText(ByVal mValue As Object) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(mValue & "")
    End Function


    ''' <summary>
    ''' Fills the header labels from the exch row and adds one table row per exchl line for the same
    ''' transaction.
    ''' </summary>
    Public Sub PrintExhangePayment()
        Dim mSqlStr As String = ""
        Dim mDatas As New BasePage
        Dim mRows As New DataTable
        Dim mRowsLn As New DataTable


        '========= query header
        mSqlStr = "select rCustname, rCustno, rtransdate, hitemnm, hserno, hlinettl from exch Where transno='" & SqlText(Session("transNo")) & "'"
        mRows = mDatas.GetSQLQuery(mSqlStr, Session("dbName"))

        ' Exit For stops after the first row. If there are no rows, the labels keep the text set
        ' in the markup.
        For Each dr In mRows.Rows
            lblCustomer.Text = Server.HtmlEncode(dr("rCustname"))
            lblContact.Text = Server.HtmlEncode(dr("rCustno"))
            lblDtOrigPurchase.Text = Format(CDate(dr("rtransdate")), "MM/dd/yyyy")
            lblItemDesc.Text = Server.HtmlEncode(dr("hitemnm"))
            lblSerialNo.Text = Server.HtmlEncode(dr("hserno"))
            lblAmount.Text = Server.HtmlEncode(dr("hlinettl"))
            Exit For
        Next


        '========= query detail
        mSqlStr = "select         h.transDate,        l.serno,        l.itemnm,        l.linettl " & _
                  "From exchl l Left join exch h on l.transNo=h.transNo where l.transno='" & SqlText(Session("transNo")) & "' "
        mRows = mDatas.GetSQLQuery(mSqlStr, Session("dbName"))

        ' Each detail line becomes four bold dim-gray cells. The date comes from the joined header
        ' row.
        For Each dr In mRows.Rows
            Dim mRow = New TableRow
            Dim mCell_Date = New TableCell
            Dim mCell_SerialNum = New TableCell
            Dim mCell_ItemDesc = New TableCell
            Dim mCell_Amount = New TableCell


            mCell_Date.Font.Bold = True
            mCell_Date.BackColor = Drawing.Color.DimGray
            mCell_SerialNum.Font.Bold = True
            mCell_SerialNum.BackColor = Drawing.Color.DimGray
            mCell_ItemDesc.Font.Bold = True
            mCell_ItemDesc.BackColor = Drawing.Color.DimGray
            mCell_Amount.Font.Bold = True
            mCell_Amount.BackColor = Drawing.Color.DimGray

            mCell_Date.Text = Format(CDate(dr("transDate")), "MM/dd/yyyy")
            mCell_SerialNum.Text = Server.HtmlEncode(dr("serno"))
            mCell_ItemDesc.Text = Server.HtmlEncode(dr("itemnm"))
            ' FormatNumber with 2 digits gives, for example, 1234.5 as "1,234.50" under an en-US
            ' culture.
            mCell_Amount.Text = FormatNumber(CDbl(dr("linettl")), 2)


            mRow.Cells.Add(mCell_Date)
            mRow.Cells.Add(mCell_SerialNum)
            mRow.Cells.Add(mCell_ItemDesc)
            mRow.Cells.Add(mCell_Amount)


            tblExchangeDetails.Rows.Add(mRow)
        Next

        PanelExchange.Visible = True
    End Sub


    ''' <summary>
    ''' Lists every invoice line for the transaction in one label instead of a table.
    ''' </summary>
    Public Sub PrintInvoicePayment()
        '-- variables
        Dim mSqlStr As String = ""
        Dim mDatas As New BasePage
        Dim mRows As New DataTable


        '-- get data
        mSqlStr = "select a.invno, b.itemnm, b.serno, b.price, b.discount, b.linettl " & _
                 "from invh a " & _
                 "join invl b on a.transno=b.transno " & _
                 "where a.transno='" & SqlText(Session("transNo")) & "' "
        mRows = mDatas.GetSQLQuery(mSqlStr, Session("dbName"))


        '-- display
        For Each dr In mRows.Rows
            ' Each line is appended to the label's text, with its fields separated by spaces and
            ' ended by "<br>". The fields are HTML-encoded because the label text is written to
            ' the page as-is.
            lblInvoicePayment.Text = lblInvoicePayment.Text & _
                Server.HtmlEncode(dr("invno") & "") & " " & _
                Server.HtmlEncode(dr("itemnm") & "") & " " & _
                Server.HtmlEncode(dr("serno") & "") & " " & _
                Server.HtmlEncode(dr("price") & "") & " " & _
                Server.HtmlEncode(dr("discount") & "") & " " & _
                Server.HtmlEncode(dr("linettl") & "") & "<br>"
        Next

        PanelInvoicePayment.Visible = True
    End Sub


    ''' <summary>
    ''' Shows the trout header joined to branch for the source branch name. It then adds one row per
    ''' item code with its total quantity, followed by that item's serial numbers.
    ''' </summary>
    Public Sub PrintTransferOut()
        '-- variables
        Dim mSqlStr As String = ""
        Dim mDatas As New BasePage
        Dim mRows As New DataTable
        Dim mRowsLn As New DataTable


        '-- query header
        mSqlStr = "select a.transno, a.transDate, a.tobrnnm, b.brnme, a.remarks, a.nobox, a.ttlqty from trout a " & _
                  "join branch b on a.brcode=b.brcode Where a.transno='" & SqlText(Session("transNo")) & "'"
        mRows = mDatas.GetSQLQuery(mSqlStr, Session("dbName"))

        For Each dr In mRows.Rows
            lblTransOutNo.Text = Server.HtmlEncode(dr("transno"))
            lblTransOutDate.Text = Format(CDate(dr("transDate")), "MM/dd/yyyy")
            lblTransOutFrom.Text = Server.HtmlEncode(dr("brnme"))
            lblTransOutTo.Text = Server.HtmlEncode(dr("tobrnnm"))
            lblTransOutBox.Text = Server.HtmlEncode(dr("nobox"))
            lblTransOutTotal.Text = Server.HtmlEncode(dr("ttlqty"))
            lblTransOutRemarks.Text = Server.HtmlEncode(dr("remarks") & "")
            Exit For
        Next


        '-- query detail
        mSqlStr = "select         itemcd,        itemnm,        sum(qty) as qty From troutln where transno='" & SqlText(Session("transNo")) & "' " & _
                  "Group by itemcd"
        ' Grouping by itemcd gives one row per item with its summed quantity. A second query for
        ' each item fetches its serials.
        mRows = mDatas.GetSQLQuery(mSqlStr, Session("dbName"))


        '-- display
        For Each dr In mRows.Rows
            '-- display the header
            Dim mRow_item = New TableRow
            Dim mCell_itemcd = New TableCell
            Dim mCell_itemname = New TableCell
            Dim mCell_qty = New TableCell

            mCell_itemcd.Font.Bold = True
            mCell_itemcd.BackColor = Drawing.Color.DimGray
            mCell_itemname.Font.Bold = True
            mCell_itemname.HorizontalAlign = HorizontalAlign.Center
            mCell_itemname.BackColor = Drawing.Color.DimGray
            mCell_qty.Font.Bold = True
            mCell_qty.BackColor = Drawing.Color.DimGray

            mCell_itemcd.Text = Server.HtmlEncode(dr("itemcd"))
            mCell_itemname.Text = Server.HtmlEncode(dr("itemnm"))
            ' Shows the quantity with no decimals, for example 12.0 as "12".
            mCell_qty.Text = FormatNumber(CDbl(dr("qty")), 0)

            mRow_item.Cells.Add(mCell_itemcd)
            mRow_item.Cells.Add(mCell_itemname)
            mRow_item.Cells.Add(mCell_qty)
            tblDetails.Rows.Add(mRow_item)

            '-- display serial numbers
            Dim mCount As Integer = 1
            ' mStr gathers up to five encoded serials, and mCount is the position of the next
            ' serial within that group.
            Dim mStr As String = ""
            mSqlStr = "select         itemcd,        itemnm,        serno as serialNo From troutln where transno='" & SqlText(Session("transNo")) & "' " & _
                      "   and itemcd = '" & SqlText(dr("itemcd")) & "'"
            mRowsLn = mDatas.GetSQLQuery(mSqlStr, Session("dbName"))

            ' With 12 serials, rows are emitted after the 5th and 10th. The remaining two are
            ' added by the check after the loop.
            For Each drln In mRowsLn.Rows
                mStr = mStr & Server.HtmlEncode(drln("serialNo") & "") & "     "

                '---- 5 serial numbers to be displayed in 1 row
                If mCount = 5 Then
                    Dim mRow_ln = New TableRow
                    Dim mCell_ln = New TableCell
                    ' A span of 3 makes the serial row cover all three cells of the item row.
                    mCell_ln.ColumnSpan = 3
                    mCell_ln.Text = mStr
                    mRow_ln.Cells.Add(mCell_ln)
                    tblDetails.Rows.Add(mRow_ln)
                    mStr = ""
                    mCount = 1
                Else
                    mCount = mCount + 1
                End If
            Next
            ' Adds the last partial group. When the count is a multiple of five, mStr is already
            ' empty and no extra row is added.
            If mStr <> "" Then
                Dim mRow_ln = New TableRow
                Dim mCell_ln = New TableCell
                mCell_ln.ColumnSpan = 3
                mCell_ln.Text = mStr
                mRow_ln.Cells.Add(mCell_ln)
                tblDetails.Rows.Add(mRow_ln)
                mStr = ""
            End If
        Next

        ' The panel is turned on only after all item and serial rows have been added.
        PanelTransferOut.Visible = True
    End Sub


End Class
