Imports QCore.Base
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Web.Services
Imports System.Web.HttpContext

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page
    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) _
    Handles gvDimensionList.SelectedIndexChanged
        'On Dimension Popup, on select of a DimenisonCode, autoload it to the a textbox based on the dimension row and dimension level.

        Dim strDimCode As String = gvDimensionList.SelectedRow.Cells(0).Text
        ' Hidden labels in the selected row carry the dimension level (1 to 5) and the index of
        ' the gvList row that opened the popup.
        Dim lblDimCode As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblGvRow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)
        ' The label text is converted implicitly to the row index, so it must be a valid index
        ' into gvList.Rows.
        Dim currentRow As GridViewRow = gvList.Rows(lblGvRow.Text)
        Dim txtDimCode1 As TextBox = TryCast(currentRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtDimCode2 As TextBox = TryCast(currentRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtDimCode3 As TextBox = TryCast(currentRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtDimCode4 As TextBox = TryCast(currentRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtDimCode5 As TextBox = TryCast(currentRow.Cells(0).FindControl("txtOcrCode5"), TextBox)


        ' Level "1" writes txtOcrCode and levels 2 to 5 write txtOcrCode2 to txtOcrCode5. Any
        ' other level value changes nothing.
        Select Case lblDimCode.Text
            Case 1
                txtDimCode1.Text = strDimCode
            Case 2
                txtDimCode2.Text = strDimCode
            Case 3
                txtDimCode3.Text = strDimCode
            Case 4
                txtDimCode4.Text = strDimCode
            Case 5
                txtDimCode5.Text = strDimCode
        End Select

        ' Unbinding and hiding the list leaves nothing stale for the next time the popup opens.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Loads the payment schedule of a stored invoice in the order rows were added. Amounts come
    ''' back as text with two decimals and thousands separators. With an empty transNo nothing is
    ''' rebound, so the grid keeps what it held.
    ''' </summary>
    Public Sub PopulateSchedule()
        'Populate gridview InvoiceSchedule

        Dim dt As New DataTable
        Dim bs As New BasePage
        Dim strsql As String = ""

        If Session("transNo") <> "" Then
            strsql = "select sched, " &
                "       date_format(dueDate, '%m/%d/%Y') as dueDate, " &
                "       format(amountDue, 2) as amountDue, " &
                "       format(amountPaid, 2) as amountPaid, " &
                "       format(amountBalance, 2) as amountBalance" &
                " From apinvoiceschedule where transno='" & Session("transNo") & "' " &
                    "Order by dtAdded  "

            dt = bs.GetSQLQuery(strsql, Session("dbName"))
            gvInvoiceSchedule.DataSource = dt
            gvInvoiceSchedule.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Fills gridDP with one of three queries. An "Open" invoice shows the down payments already
    ''' applied to it. Otherwise the vendor's down payments with a positive remaining balance are
    ''' listed, joined to this user's application rows for this invoice, or rows with an empty
    ''' number when the invoice is unsaved.
    ''' </summary>
    Public Sub PopulateDP()
        'Populate listing of available DP
        Dim dt As New DataTable
        Dim bs As New BasePage
        Dim strsql As String = ""


        ' Only "Open" uses the stored application list; every other status, including "Closed",
        ' falls through to the vendor-based list.
        If Session("stat") = "Open" Then
            strsql = "select a.dpTransNo as transNo, " &
                "       format(d.totalPaymentDue, 2) as dpAmount, " &
                "       format(ifNull(a.appliedDP, 0), 2) as appliedDP from apinvoiceDP a " &
                "Left Join apdownpaymentinvoiceh d on d.transNo=a.dpTransNo " &
                    "where a.invTransNo='" & Session("transNo") & "' "
        Else
            If Trim(Session("transNo")) <> "" Then
                ' When no amount has been applied yet, the applied column defaults to the down
                ' payment's total due, while dpAmount shows what remains.
                strsql = "select d.transNo, " &
                "       format(d.remainingDP, 2) as dpAmount, " &
                "       format(ifNull(a.appliedDP, d.totalPaymentDue), 2) as appliedDP from apdownpaymentinvoiceh d " &
                "Left Join apinvoiceDP a on d.transNo=a.dpTransNo and a.invTransNo='" & Session("transNo") & "' and a.addedByuser='" & Session("usercd") & "' " &
                    "where Vendorcode='" & Trim(Replace(Replace(txtVendorCode.Text, "\", "\\"), "'", "''")) & "' " &
                    "   and ifnull(remainingDP,0) > 0 "
            Else
                strsql = "select d.transNo, " &
                "       format(d.remainingDP, 2) as dpAmount, " &
                "       format(ifNull(a.appliedDP, d.totalPaymentDue), 2) as appliedDP from apdownpaymentinvoiceh d " &
                "Left Join apinvoiceDP a on d.transNo=a.dpTransNo and a.invTransNo='' and a.addedByuser='" & Session("usercd") & "' " &
                    "where Vendorcode='" & Trim(Replace(Replace(txtVendorCode.Text, "\", "\\"), "'", "''")) & "' " &
                    "   and ifnull(remainingDP,0) > 0 "
            End If
        End If

        dt = bs.GetSQLQuery(strsql, Session("dbName"))
        gridDP.DataSource = dt
        gridDP.DataBind()
    End Sub

    ''' <summary>
    ''' Runs once per bound row. Each row's checkbox is ticked when an apinvoiceDP row already links
    ''' this down payment to the invoice, matched the same way btnApplyDp_Click matches it.
    ''' </summary>
    Protected Sub OnRowDPDataBound(sender As Object, e As GridViewRowEventArgs)
        'Check if  DP is already added to the Invoice. (Where DP is already associated to a certain Invoice)
        'Disable checkboxes

        Dim dt As New DataTable
        Dim bs As New BasePage
        Dim strsql As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim chkDPRow As CheckBox = CType(e.Row.FindControl("chkDPRow"), CheckBox)
            ' Cell 1 holds the down-payment number and cell 2 the listed amount, following
            ' gridDP's column order.
            Dim strTransNo As String = e.Row.Cells(1).Text
            Dim strAmount As String = e.Row.Cells(2).Text
            Dim txtDPPrice As TextBox = CType(e.Row.FindControl("txtDPPrice"), TextBox)
            Dim lblDPPrice As Label = CType(e.Row.FindControl("lblDPPrice"), Label)

            Dim dtTemp As New DataTable
            If Trim(Session("transNo")) <> "" Then
                strsql = "select invTransNo, " &
                "       dpTransNo, " &
                "       appliedDP from apinvoiceDP where invTransNo='" & Session("transNo") & "' " &
                "   and dpTransNo='" & EscapeSqlLiteral(Trim(strTransNo)) & "' "
            Else
                strsql = "select invTransNo, " &
                "       dpTransNo, " &
                "       appliedDP from apinvoiceDP where invTransNo='' " &
                "   and dpTransNo='" & EscapeSqlLiteral(Trim(strTransNo)) & "' " &
                "   and addedByUser = '" & Session("usercd") & "'"
            End If

            dtTemp = bs.GetSQLQuery(strsql, Session("dbName"))

            If dtTemp.Rows.Count = 0 Then
                chkDPRow.Checked = False
            Else
                chkDPRow.Checked = True
            End If

            ' Open and Closed invoices make the list read-only and hide the Apply button. Because
            ' every row sets the same visibility, the result does not depend on row order.
            If Session("stat") = "Open" Or Session("stat") = "Closed" Then
                chkDPRow.Enabled = False
                txtDPPrice.Enabled = False
                btnApplyDp.Visible = False
            Else
                chkDPRow.Enabled = True
                txtDPPrice.Enabled = True
                btnApplyDp.Visible = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Works through every gridDP row in order. For each row it validates the amount if checked,
    ''' then inserts, updates or deletes its apinvoiceDP link. It totals the checked amounts into
    ''' txtDownPayment and recomputes the payment due.
    ''' </summary>
    Protected Sub btnApplyDp_Click(sender As Object, e As EventArgs) Handles btnApplyDp.Click
        'Actual checking of DP selected in the checkbox. 
        'If the row is checked, applied DP shall be based on listing else removed in the listing of DP.
        'Updates DP based on applied amount that cannot be greater than the amount based on listing.
        Dim strChk As String = ""
        Dim bs As New BasePage
        Dim dtCheck As New DataTable
        Dim ttlDp As Double = 0

        For Each gvRow As GridViewRow In gridDP.Rows
            Dim chkDPRow As CheckBox = CType(gvRow.FindControl("chkDPRow"), CheckBox)
            Dim strTransNo As String = gvRow.Cells(1).Text
            Dim strAmount As String = gvRow.Cells(2).Text
            Dim txtDPPrice As TextBox = CType(gvRow.FindControl("txtDPPrice"), TextBox)
            Dim lblDPPrice As Label = CType(gvRow.FindControl("lblDPPrice"), Label)

            ' A checked row needs a numeric amount no greater than the listed amount. The first
            ' bad row ends the handler, and rows earlier in the loop have already been written.
            If chkDPRow.Checked = True Then
                If IsNumeric(txtDPPrice.Text) = False Then
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop();AlertMessage('Please enter a valid Amount','Invalid entry')", True)
                    Exit Sub
                End If

                ' The listed amount is cell text and is converted to a number for this comparison.
                If strAmount < CDbl(txtDPPrice.Text) Then
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop();AlertMessage('Please enter an amount not greater than the DP amount','Invalid entry')", True)
                    Exit Sub
                End If

            End If


            ' Looks up an existing link exactly as OnRowDPDataBound does, keyed by invoice number,
            ' or by an empty number plus the user for unsaved invoices.
            Dim dt As New DataTable
            If Trim(Session("transNo")) <> "" Then
                strChk = "select invTransNo, " &
                "       dpTransNo, " &
                "       appliedDP from apinvoiceDP where invTransNo='" & Session("transNo") & "' " &
                "   and dpTransNo='" & EscapeSqlLiteral(Trim(strTransNo)) & "' "
            Else
                strChk = "select invTransNo, " &
                "       dpTransNo, " &
                "       appliedDP from apinvoiceDP where invTransNo='' " &
                "   and dpTransNo='" & EscapeSqlLiteral(Trim(strTransNo)) & "' " &
                "   and addedByUser = '" & Session("usercd") & "'"
            End If

            dt = bs.GetSQLQuery(strChk, Session("dbName"))

            ' There are four outcomes. A checked row with no link is inserted, a checked row with
            ' a link is updated, an unchecked row with a link is deleted, and an unchecked row
            ' with no link is left alone.
            If dt.Rows.Count = 0 Then
                If chkDPRow.Checked = True Then
                    strChk = "insert into apinvoiceDP (" &
                        "   invtransno, " &
                        "   dptransNo, " &
                        "   dtadded, " &
                        "   addedByUser, " &
                        "   appliedDP " &
                        ") values (" &
                        "   '" & Session("transNo") & "', " &
                        "   '" & EscapeSqlLiteral(strTransNo) & "', " &
                        "   now(), " &
                        "   '" & Session("usercd") & "', " &
                        "   '" & CDbl(txtDPPrice.Text) & "' " &
                        ")"

                    bs.RunSQL(strChk, Session("dbName"))
                    ' Only checked rows add to the total. For example, checked amounts of 5000 and
                    ' 2000 give 7,000.00 in txtDownPayment.
                    ttlDp = ttlDp + CDbl(txtDPPrice.Text)
                End If
            Else
                If chkDPRow.Checked = True Then
                    If Trim(Session("transNo")) <> "" Then
                        strChk = "Update apinvoiceDP set " &
                           "   invtransno = '" & Session("transNo") & "', " &
                           "   dptransNo = '" & EscapeSqlLiteral(strTransNo) & "', " &
                           "   appliedDP = '" & CDbl(txtDPPrice.Text) & "'" &
                           "where invTransNo='" & Session("transNo") & "' " &
                           "   and dpTransNo='" & EscapeSqlLiteral(Trim(strTransNo)) & "' "
                    Else
                        strChk = "Update apinvoiceDP set " &
                         "   invtransno = '" & Session("transNo") & "', " &
                         "   dptransNo = '" & EscapeSqlLiteral(strTransNo) & "', " &
                         "   appliedDP = '" & CDbl(txtDPPrice.Text) & "'" &
                         "where invTransNo='' " &
                         "   and dpTransNo='" & EscapeSqlLiteral(Trim(strTransNo)) & "' " &
                         "   and addedByUser = '" & Session("usercd") & "'"
                    End If

                    bs.RunSQL(strChk, Session("dbName"))
                    ttlDp = ttlDp + CDbl(txtDPPrice.Text)

                Else
                    ' Unchecking removes the stored link, so that down payment no longer counts
                    ' toward this invoice.
                    If Trim(Session("transNo")) <> "" Then
                        strChk = "Delete from apinvoiceDP where invTransNo='" & Session("transNo") & "' " &
                           "   and dpTransNo='" & EscapeSqlLiteral(Trim(strTransNo)) & "' "
                    Else
                        strChk = "Delete from apinvoiceDP where invTransNo='' " &
                           "   and dpTransNo='" & EscapeSqlLiteral(Trim(strTransNo)) & "' " &
                           "   and addedByUser = '" & Session("usercd") & "'"
                    End If

                    bs.RunSQL(strChk, Session("dbName"))

                End If
            End If


        Next

        ' The total is written before ComputeTotalPaymentDue runs, so the recomputation uses the
        ' new down-payment amount.
        txtDownPayment.Text = FormatNumber(ttlDp, 2)
        ComputeTotalPaymentDue()


        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop();", True)
    End Sub

    ''' <summary>
    ''' Rebuilds the print menu from active layouts for module 40 and the first character of the
    ''' selected document type.
    ''' </summary>
    Public Sub GetPrintLayout()
        'Populate listing of available print layout based on document type selected.

        Dim bs As New BasePage
        Dim dt As New DataTable
        Dim strSql As String = ""
        Dim strLinks As String = ""

        ' Clearing first keeps repeated calls from adding duplicate menu entries.
        ulPrint.Controls.Clear()

        strSql = "SELECT layoutID, " &
                    "        layoutName FROM RPTLOUT Where isActive=1 " &
                    "     and moduleID = '" & 40 & "' " &
                    "     and docType = '" & EscapeSqlLiteral(Mid(cboDocType.SelectedValue, 1, 1)) & "' "

        dt = bs.GetSQLQuery(strSql, Session("dbName"))

        For Each dr As Object In dt.Rows
            ' Each entry opens the report page in a new window, passing the module, the layout id
            ' and the current transaction number as query values.
            strLinks = "<li style='padding-6'>        <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & 40 & "&l=" & dr("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " &
                        "         <div class='dropdown-message small'>" & dr("layoutName") & "</div> " &
                        "       </a> " &
                        "       <div class='dropdown-divider'></div>  " &
                        " </li> "

            ulPrint.Controls.Add(New LiteralControl(strLinks))
        Next
    End Sub

    ''' <summary>
    ''' Binds gridWT to the invoice's withholding tax rows, or this user's unsaved rows when transNo
    ''' is empty. It then totals the tax, decides which dialog buttons are enabled, and refreshes
    ''' the tax search list.
    ''' </summary>
    Public Sub PopulateWithHoldingTax()
        'Populate Gridview gridWT
        Dim dt As New DataTable
        Dim bs As New BasePage
        Dim strsql As String = ""
        Dim base As Double = 0
        Dim amount As Double = 0

        ' A non-numeric exchange rate is reset to 1.
        If IsNumeric(txtExchangeRate.Text) = False Then
            txtExchangeRate.Text = 1
        End If

        If Session("transNo") = "" Then
            ' The query echoes the gross or net liable amount as baseAmount, chosen by each row's
            ' base type. taxableAmount and wTaxAmount come from the system-currency columns for
            ' PHP and the foreign-currency columns otherwise.
            strsql = "Select i.AbsEntry, " &
                "   i.wtcode, " &
                "   w.WtName, " &
                "  i.rate, " &
                "  (case i.BaseType when 'G' then '" & Replace(Replace(txtWTaxLiableGross.Text, "\", "\\"), "'", "''") & "' when 'N' then '" & Replace(Replace(txtWTaxLiableNet.Text, "\", "\\"), "'", "''") & "' end) as baseAmount, " &
                "  (case '" & EscapeSqlLiteral(cboCurrency.SelectedValue) & "' when 'PHP' then i.txblamntSC else i.txblamntFC end) as taxableAmount, " &
                "   i.txblamntSC, " &
                "  i.txblamntFC, " &
                "  (case '" & EscapeSqlLiteral(cboCurrency.SelectedValue) & "' when 'PHP' then i.wtamntSC else i.wtamntFC end) as wTaxAmount, " &
                "   i.wtamntSC, " &
                "   i.wtamntFC, " &
                "   (case i.category when 'I' then 'Invoice' when 'P' then 'Payment' end) as category, " &
                "  (case i.baseType when 'N' then 'NET' when 'G' then 'GROSS' end) as baseType, " &
                "   i.Account From apInvoiceWTax i Left Join withHoldingTax w on w.wtCode=i.wtCode where i.transNo = '' " &
                    "    and i.addedByuser = '" & Session("usercd") & "' "
        Else
            strsql = "Select i.AbsEntry, " &
                "   i.wtcode, " &
                "   w.WtName, " &
                "  i.rate, " &
                "  (case i.BaseType when 'G' then '" & Replace(Replace(txtWTaxLiableGross.Text, "\", "\\"), "'", "''") & "' when 'N' then '" & Replace(Replace(txtWTaxLiableNet.Text, "\", "\\"), "'", "''") & "' end) as baseAmount, " &
                "  (case '" & EscapeSqlLiteral(cboCurrency.SelectedValue) & "' when 'PHP' then i.txblamntSC else i.txblamntFC end) as taxableAmount, " &
                "   i.txblamntSC, " &
                "  i.txblamntFC, " &
                "  (case '" & EscapeSqlLiteral(cboCurrency.SelectedValue) & "' when 'PHP' then i.wtamntSC else i.wtamntFC end) as wTaxAmount, " &
                "   i.wtamntSC, " &
                "   i.wtamntFC, " &
                "   (case i.category when 'I' then 'Invoice' when 'P' then 'Payment' end) as category, " &
                "  (case i.baseType when 'N' then 'NET' when 'G' then 'GROSS' end) as baseType, " &
                "   i.Account From apInvoiceWTax i Left Join withHoldingTax w on w.wtCode=i.wtCode where i.transNo = '" & Session("transNo") & "' "
        End If


        dt = bs.GetSQLQuery(strsql, Session("dbName"))

        gridWT.DataSource = dt
        gridWT.DataBind()
        Dim TotalWTSC As Double = 0



        For Each dr As Object In dt.Rows
            ' base keeps the last row's amount, or 0 when the text is not numeric. amount sums the
            ' taxable amounts of all rows.
            base = If(IsNumeric(dr("baseAmount")), CDbl(dr("baseAmount")), 0)

            If cboCurrency.SelectedValue = "PHP" Then
                TotalWTSC += CDbl(dr("WTAmntSC"))

            Else
                TotalWTSC += CDbl(dr("WTAmntFC"))
            End If
            amount += CDbl(dr("taxableAmount"))
        Next

        ' All three branches display the same total, already summed in the selected currency.
        If cboCurrency.SelectedValue = "" Then
            txtWtaxAmount.Text = DisplayPrice(TotalWTSC)
        Else

            If cboCurrency.SelectedValue <> "PHP" Then
                txtWtaxAmount.Text = DisplayPrice(TotalWTSC)

            Else
                txtWtaxAmount.Text = DisplayPrice(TotalWTSC)


            End If
        End If


        If IsNumeric(txtWTaxLiableNet.Text) = False Then
            txtWTaxLiableNet.Text = 0
        End If

        If IsNumeric(txtWTaxLiableGross.Text) = False Then
            txtWTaxLiableGross.Text = 0
        End If

        ' With no taxable amount but a positive liable amount, tax must be added before the dialog
        ' can close. Otherwise it can close only when base equals the summed taxable amount. For
        ' example, net 1000 with rows of 600 and 400 enables Close, while 600 alone keeps Add
        ' enabled. With no rows and zero amounts, 0 = 0 also enables Close.
        If amount = 0 And (CDbl(txtWTaxLiableNet.Text) > 0 Or CDbl(txtWTaxLiableGross.Text) > 0) Then
            btnWTClose.Disabled = True
            btnWTAddWTax.Disabled = False
        Else
            If base = amount Then
                btnWTClose.Disabled = False
                btnWTAddWTax.Disabled = True
            Else
                btnWTClose.Disabled = True
                btnWTAddWTax.Disabled = False
            End If

        End If


        ' Refreshed after every rebind so the tax search list stays in step with the rows just
        ' loaded.
        PopulateWtaxSearch()


    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value fits inside a single-quoted MySQL
    ''' literal. For example, O'Neil becomes O''Neil.
    ''' </summary>
    Private Function EscapeSqlLiteral(value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

End Class
