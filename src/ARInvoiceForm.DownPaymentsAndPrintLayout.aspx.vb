' Handles the down-payment, schedule, print-menu, withholding-tax and dimension-picker parts of
' the AR invoice page, reading and writing MySQL tables through BasePage helpers. Session state
' ties them together: transNo names the invoice being edited, and an empty transNo means an
' unsaved invoice whose working rows are stored with an empty invTransNo or transNo and told apart
' by addedByUser = usercd. PopulateDP fills gridDP, and OnRowDPDataBound then ticks each row that
' already has an invoiceDP link. btnApplyDp_Click turns the ticked rows into inserts, updates or
' deletes of invoiceDP and writes their sum to txtDownPayment before calling
' ComputeTotalPaymentDue. PopulateWithHoldingTax totals the withholding rows for the selected
' currency and sets the dialog buttons from how the taxable total compares with the base amount.
Imports Newtonsoft
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Serialization
Imports System.Web.Configuration
Imports System.Net.Mail
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Shared Function SqlText(ByVal value As Object) As String
        ' Convert.ToString turns Nothing into an empty string before escaping, so the result can
        ' always be placed between single quotes.
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

    ''' <summary>
    ''' Runs when a code is picked in the dimension search grid. The hidden labels in column 2 give
    ''' the dimension number (1 to 5) and the index of the gvList line that opened the search. The
    ''' code from cell 0 goes into that line's matching txtOcrCode box, so lblGvDimcoded "3" with
    ''' lblGvRow "0" fills txtOcrCode3 of the first line.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        ' Retrieve the row.
        Dim selectedCode As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim lblGvDimcoded As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblGvRow As Label = TryCast(Me.gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)

        ' lblGvRow must hold a valid index into the current gvList.Rows, or no target line can be
        ' found.
        Dim row As GridViewRow = gvList.Rows(CInt(lblGvRow.Text))

        Dim txtOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' The label text is compared with the numeric cases after conversion; a value outside 1 to
        ' 5 matches no case and leaves every box unchanged.
        Select Case lblGvDimcoded.Text
            Case 1
                txtOcrCode.Text = selectedCode
            Case 2
                txtOcrCode2.Text = selectedCode
            Case 3
                txtOcrCode3.Text = selectedCode
            Case 4
                txtOcrCode4.Text = selectedCode
            Case 5
                txtOcrCode5.Text = selectedCode
        End Select

        ' Rebinding to Nothing empties the grid so old search results are not shown again, and the
        ' client script then closes the search dialog.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Binds the current invoice's installments to gvInvoiceSchedule in dtAdded order. MySQL FORMAT
    ''' returns text with two decimals and thousands separators, so the grid receives strings rather
    ''' than numbers. With no transNo the grid is not rebound and keeps whatever it held.
    ''' </summary>
    Sub PopulateSchedule()
        Dim dt As New DataTable
        Dim linestring As String
        Dim bp As New BasePage

        linestring = ""


        ' Under VB's comparison rules a missing session key compares equal to "", so it counts as
        ' an unsaved invoice.
        If Session("transNo") <> "" Then
            linestring = "select sched, " _
                       & "       date_format(dueDate, '%m/%d/%Y') as dueDate, " _
                       & "       format(amountDue, 2) as amountDue, " _
                       & "       format(amountPaid, 2) as amountPaid, " _
                       & "       format(amountBalance, 2) as amountBalance " _
                       & "From invoiceschedule " _
                       & "where transno='" & SqlText(Session("transNo")) & "' " _
                       & "Order by dtAdded  "
            dt = bp.GetSQLQuery(linestring, Session("dbName"))
            gvInvoiceSchedule.DataSource = dt
            gvInvoiceSchedule.DataBind()
        End If

    End Sub
    ''' <summary>
    ''' Chooses among three queries for gridDP. When stat is Open, only down payments already linked
    ''' to this invoice are listed, with the down-payment invoice's totalPaymentDue as the amount
    ''' and 0 as the applied value if none is stored. Otherwise every down-payment invoice of the
    ''' customer with remainingDP above 0 is listed and left-joined to this user's link rows. Where
    ''' no link exists, appliedDP defaults to totalPaymentDue.
    ''' </summary>
    Sub PopulateDP()
        Dim dt As New DataTable
        Dim linestring As String
        Dim bp As New BasePage


        linestring = ""

        If Session("stat") = "Open" Then
            linestring = "select a.dpTransNo as transNo, " _
                         & "       format(d.totalPaymentDue, 2) as dpAmount, " _
                         & "       format(ifNull(a.appliedDP, 0), 2) as appliedDP " _
                         & "from invoiceDP a Left Join ardownpaymentinvoiceh d on d.transNo=a.dpTransNo where a.invTransNo='" & SqlText(Session("transNo")) & "' "
        Else
            If Trim(Session("transNo")) <> "" Then
                linestring = "select d.transNo, " _
                             & "       format(d.remainingDP, 2) as dpAmount, " _
                             & "       format(ifNull(a.appliedDP, d.totalPaymentDue), 2) as appliedDP " _
                             & "from ardownpaymentinvoiceh d " _
                             & "Left Join invoiceDP a on d.transNo=a.dpTransNo and a.invTransNo='" & SqlText(Session("transNo")) & "' and a.addedByuser='" & SqlText(Session("usercd")) & "' " _
                             & "where customercode=@customerCode " _
                             & "   and ifnull(remainingDP,0) > 0 "
            Else
                ' For an unsaved invoice the join matches only link rows with an empty invTransNo
                ' added by this user, so another user's drafts do not show as applied.
                linestring = "select d.transNo, " _
                             & "       format(d.remainingDP, 2) as dpAmount, " _
                             & "       format(ifNull(a.appliedDP, d.totalPaymentDue), 2) as appliedDP " _
                             & "from ardownpaymentinvoiceh d " _
                             & "Left Join invoiceDP a on d.transNo=a.dpTransNo and a.invTransNo='' and a.addedByuser='" & SqlText(Session("usercd")) & "' " _
                             & "where customercode=@customerCode " _
                             & "   and ifnull(remainingDP,0) > 0 "
            End If

        End If

        ' The customer code is bound as a parameter and trimmed. Fill opens and closes the
        ' connection itself when it is given closed.
        Dim cmd As New MySqlCommand(linestring, bp.GetConnection(Session("dbName")))
        cmd.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
        Dim da As New MySqlDataAdapter(cmd)
        da.Fill(dt)
        da.Dispose()
        cmd.Dispose()
        gridDP.DataSource = dt
        gridDP.DataBind()

    End Sub
    ''' <summary>
    ''' For each data row, looks up an invoiceDP link for the down payment in cell 1 and ticks
    ''' chkDPRow only if one exists. A saved invoice is matched by transNo alone, and an unsaved one
    ''' by an empty invTransNo plus the current user. When stat is Open or Closed the row's inputs
    ''' are locked and btnApplyDp is hidden. The button's visibility only changes when the grid has
    ''' at least one data row.
    ''' </summary>
    Protected Sub OnRowDPDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim dt As New DataTable
        Dim linestring As String
        Dim bp As New BasePage


        linestring = ""
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim chkRow As CheckBox = CType(e.Row.FindControl("chkDPRow"), CheckBox)
            Dim invoice As String = e.Row.Cells(1).Text
            Dim dpAmount As String = e.Row.Cells(2).Text
            Dim txtDPPrice As TextBox = CType(e.Row.FindControl("txtDPPrice"), TextBox)
            Dim lblDPPrice As Label = CType(e.Row.FindControl("lblDPPrice"), Label)


            Dim oDt As New DataTable

            If Trim(Session("transNo")) <> "" Then
                linestring = "select invTransNo, " _
                             & "       dpTransNo, " _
                             & "       appliedDP from invoiceDP where invTransNo='" & SqlText(Session("transNo")) & "' " _
                             & "   and dpTransNo='" & SqlText(Trim(invoice)) & "' "
            Else
                linestring = "select invTransNo, " _
                             & "       dpTransNo, " _
                             & "       appliedDP from invoiceDP where invTransNo='' " _
                             & "   and dpTransNo='" & SqlText(Trim(invoice)) & "' " _
                             & "   and addedByUser = '" & SqlText(Session("usercd")) & "'"
            End If

            oDt = bp.GetSQLQuery(linestring, Session("dbName"))
            If oDt.Rows.Count = 0 Then
                chkRow.Checked = False
            Else
                chkRow.Checked = True
            End If

            If Session("stat") = "Open" Or Session("stat") = "Closed" Then
                chkRow.Enabled = False
                txtDPPrice.Enabled = False
                btnApplyDp.Visible = False
            Else
                chkRow.Enabled = True
                txtDPPrice.Enabled = True
                btnApplyDp.Visible = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Reconciles invoiceDP with the grid row by row. A ticked row without a link is inserted, a
    ''' ticked row with a link has its amount updated, an unticked row with a link is deleted, and
    ''' an unticked row without a link is skipped. Validation happens inside the same loop, so when
    ''' a later row fails, the rows before it have already been written and txtDownPayment is not
    ''' refreshed.
    ''' </summary>
    Protected Sub btnApplyDp_Click(sender As Object, e As EventArgs) Handles btnApplyDp.Click
        Dim linestring As String = ""
        Dim bp As New BasePage()
        Dim dt As New DataTable
        Dim dpAmount As Double = 0.0

        For Each grow As GridViewRow In gridDP.Rows
            Dim chkRow As CheckBox = CType(grow.FindControl("chkDPRow"), CheckBox)
            Dim invoice As String = grow.Cells(1).Text
            Dim dpNet As String = grow.Cells(2).Text
            Dim txtDPPrice As TextBox = CType(grow.FindControl("txtDPPrice"), TextBox)
            Dim lblDPPrice As Label = CType(grow.FindControl("lblDPPrice"), Label)


            If chkRow.Checked = True Then
                If IsNumeric(txtDPPrice.Text) = False Then
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop();" _
                                                            & "AlertMessage('Please enter a valid Amount','Invalid entry')", True)
                    Exit Sub
                ElseIf CDbl(dpNet) < CDbl(txtDPPrice.Text) Then
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop();" _
                                                            & "AlertMessage('Please enter an amount not greater than the DP amount','Invalid entry')", True)
                    Exit Sub
                End If
            End If
            Dim oDt As New DataTable

            If Trim(Session("transNo")) <> "" Then
                linestring = "select invTransNo, " _
                             & "       dpTransNo, " _
                             & "       appliedDP from invoiceDP where invTransNo='" & SqlText(Session("transNo")) & "' " _
                             & "   and dpTransNo='" & SqlText(Trim(invoice)) & "' "
            Else
                linestring = "select invTransNo, " _
                             & "       dpTransNo, " _
                             & "       appliedDP from invoiceDP where invTransNo='' " _
                             & "   and dpTransNo='" & SqlText(Trim(invoice)) & "' " _
                             & "   and addedByUser = '" & SqlText(Session("usercd")) & "'"
            End If

            oDt = bp.GetSQLQuery(linestring, Session("dbName"))
            If oDt.Rows.Count = 0 Then
                If chkRow.Checked = True Then
                    ' For an unsaved invoice the transNo written here is empty, which is how the
                    ' empty-invTransNo queries later find the row.
                    linestring = "insert into invoiceDP ( " _
                                    & "  invtransno, " _
                                    & "   dptransNo, " _
                                    & "   dtadded, " _
                                    & "   addedByUser, " _
                                    & "   appliedDP " _
                                    & ") values ( " _
                                    & "  '" & SqlText(Session("transNo")) & "', " _
                                    & "   '" & SqlText(invoice) & "', " _
                                    & "   now(), " _
                                    & "   '" & SqlText(Session("usercd")) & "', " _
                                    & "   '" & CDbl(txtDPPrice.Text) & "' " _
                                & ")"
                    bp.RunSQL(linestring, Session("dbName"))
                    dpAmount = dpAmount + CDbl(txtDPPrice.Text)
                End If
            Else
                If chkRow.Checked = True Then
                    If Trim(Session("transNo")) <> "" Then
                        ' invtransno and dptransNo are set to the same values used in the WHERE
                        ' clause, so in effect only appliedDP changes.
                        linestring = "Update invoiceDP set " _
                                    & "   invtransno = '" & SqlText(Session("transNo")) & "', " _
                                    & "   dptransNo = '" & SqlText(invoice) & "', " _
                                    & "   appliedDP = '" & CDbl(txtDPPrice.Text) & "'" _
                                    & "where invTransNo='" & SqlText(Session("transNo")) & "' " _
                                    & "   and dpTransNo='" & SqlText(Trim(invoice)) & "' "
                    Else
                        linestring = "Update invoiceDP set " _
                                    & "   invtransno = '" & SqlText(Session("transNo")) & "', " _
                                    & "   dptransNo = '" & SqlText(invoice) & "', " _
                                    & "   appliedDP = '" & CDbl(txtDPPrice.Text) & "'" _
                                    & "where invTransNo='' " _
                                    & "   and dpTransNo='" & SqlText(Trim(invoice)) & "' " _
                                    & "   and addedByUser = '" & SqlText(Session("usercd")) & "'"
                    End If
                    bp.RunSQL(linestring, Session("dbName"))
                    dpAmount = dpAmount + CDbl(txtDPPrice.Text)
                Else
                    ' Unticking a linked row removes the link, so its amount drops out of the
                    ' applied total.
                    If Trim(Session("transNo")) <> "" Then
                        linestring = "Delete from invoiceDP where invTransNo='" & SqlText(Session("transNo")) & "' " _
                                    & "   and dpTransNo='" & SqlText(Trim(invoice)) & "' "
                    Else
                        linestring = "Delete from invoiceDP where invTransNo='' " _
                                    & "   and dpTransNo='" & SqlText(Trim(invoice)) & "' " _
                                    & "   and addedByUser = '" & SqlText(Session("usercd")) & "'"
                    End If
                    bp.RunSQL(linestring, Session("dbName"))
                End If
            End If
        Next

        ' dpAmount sums only the ticked rows that were written, so 500 and 250.5 give "750.50".
        ' ComputeTotalPaymentDue is called only after the box holds this new value.
        txtDownPayment.Text = FormatNumber(dpAmount, 2)
        ComputeTotalPaymentDue()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDownPaymentPop();" _
                                        , True)
    End Sub
    ''' <summary>
    ''' Rebuilds the print dropdown from the active RPTLOUT layouts for the AR invoice module whose
    ''' docType equals the first character of cboDocType's value; a value "XY" matches docType 'X'.
    ''' ulPrint is cleared first, so repeated calls do not duplicate the entries.
    ''' </summary>
    Sub GetPrintLayout()
        Dim bp As New BasePage
        Dim dtPrint As New DataTable
        Dim lineString As String = ""
        Dim liString As String = ""

        ulPrint.Controls.Clear()

        lineString = "SELECT layoutID, " _
                        & "        layoutName FROM RPTLOUT Where isActive=1 " _
                        & "     and moduleID = '" & CInt(Modules.ARInvoice) & "' " _
                        & "     and docType = '" & SqlText(Mid(cboDocType.SelectedValue, 1, 1)) & "' "

        dtPrint = bp.GetSQLQuery(lineString, Session("dbName"))

        For Each row As Object In dtPrint.Rows

            ' Each layout becomes a list item whose link opens PrintReportForm in a new window
            ' with m as the module id, l as the layout id and t as the session transNo.
            liString = "<li style='padding-6'> " _
                & "       <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & CInt(Modules.ARInvoice) & "&l=" & row("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " _
                & "         <div class='dropdown-message small'>" & row("layoutName") & "</div> " _
                & "       </a> " _
                & "       <div class='dropdown-divider'></div>  " _
                & " </li> "
            ulPrint.Controls.Add(New LiteralControl(liString))
        Next

    End Sub
    ''' <summary>
    ''' Loads the withholding-tax lines into gridWT, using the user's draft rows when transNo is
    ''' empty and the invoice's rows otherwise. Each line's base amount is the text of the gross or
    ''' net liable box, chosen by BaseType G or N. When the currency is PHP the taxable and tax
    ''' amounts come from the SC columns, and from the FC columns for any other currency.
    ''' </summary>
    Sub PopulateWithHoldingTax()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim linestring As String = ""
        'Gross and net amount
        Dim baseAmount As Double = 0.0
        'Taxable amount
        Dim taxableAmountFt As Double = 0.0

        ' A non-numeric exchange rate is replaced by 1 in the textbox.
        If Not IsNumeric(txtExchangeRate.Text) Then
            txtExchangeRate.Text = 1
        End If

        If Session("transNo") = "" Then
            linestring = "Select i.AbsEntry, " _
                            & "   i.wtcode, " _
                            & "   w.WtName, " _
                            & "  i.rate, " _
                            & "  (case i.BaseType when 'G' then '" & MySqlHelper.EscapeString(txtWTaxLiableGross.Text) & "' when 'N' then '" & MySqlHelper.EscapeString(txtWTaxLiableNet.Text) & "' end) as baseAmount, " _
                            & "  (case '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "' when 'PHP' then i.txblamntSC else i.txblamntFC end) as taxableAmount, " _
                            & "   i.txblamntSC, " _
                            & "  i.txblamntFC, " _
                            & "  (case '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "' when 'PHP' then i.wtamntSC else i.wtamntFC end) as wTaxAmount, " _
                            & "   i.wtamntSC, " _
                            & "   i.wtamntFC, " _
                            & "   (case i.category when 'I' then 'Invoice' when 'P' then 'Payment' end) as category, " _
                            & "  (case i.baseType when 'N' then 'NET' when 'G' then 'GROSS' end) as baseType, " _
                            & "   i.Account " _
                            & "From InvoiceWTax i " _
                            & "Left Join withHoldingTax w on w.wtCode=i.wtCode " _
                            & "where i.transNo = '' " _
                            & "    and i.addedByuser = '" & SqlText(Session("usercd")) & "' "

        Else
            linestring = "Select i.AbsEntry, " _
                            & "   i.wtcode, " _
                            & "   w.WtName, " _
                            & "  i.rate, " _
                            & "  (case i.BaseType when 'G' then '" & MySqlHelper.EscapeString(txtWTaxLiableGross.Text) & "' when 'N' then '" & MySqlHelper.EscapeString(txtWTaxLiableNet.Text) & "' end) as baseAmount, " _
                            & "  (case '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "' when 'PHP' then i.txblamntSC else i.txblamntFC end) as taxableAmount, " _
                            & "   i.txblamntSC, " _
                            & "  i.txblamntFC, " _
                            & "  (case '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "' when 'PHP' then i.wtamntSC else i.wtamntFC end) as wTaxAmount, " _
                            & "   i.wtamntSC, " _
                            & "   i.wtamntFC, " _
                            & "   (case i.category when 'I' then 'Invoice' when 'P' then 'Payment' end) as category, " _
                            & "  (case i.baseType when 'N' then 'NET' when 'G' then 'GROSS' end) as baseType, " _
                            & "   i.Account " _
                            & "From InvoiceWTax i " _
                            & "Left Join withHoldingTax w on w.wtCode=i.wtCode where i.transNo = '" & SqlText(Session("transNo")) & "' "

        End If
        dt = bp.GetSQLQuery(linestring, Session("dbName"))

        gridWT.DataSource = dt
        gridWT.DataBind()

        Dim totalWTAmount As Double = 0.0
        ' baseAmount keeps the numeric value of the last row only, while the tax and taxable
        ' amounts are summed over all rows; taxable values of 600 and 400 give taxableAmountFt
        ' 1000.
        For Each row As Object In dt.Rows
            If IsNumeric(row("baseAmount")) Then baseAmount = CDbl(row("baseAmount"))


            If cboCurrency.SelectedValue = "PHP" Then
                totalWTAmount += row("WTAmntSC")
            Else
                totalWTAmount += row("WTAmntFC")
            End If

            taxableAmountFt += row("taxableAmount")
        Next

        If cboCurrency.SelectedValue = "" Then
            txtWtaxAmount.Text = DisplayPrice(totalWTAmount)
        Else
            If cboCurrency.SelectedValue <> "PHP" Then
                txtWtaxAmount.Text = DisplayPrice(totalWTAmount)
            Else
                txtWtaxAmount.Text = DisplayPrice(totalWTAmount)
            End If

        End If

        ' Blank or non-numeric liable amounts are set to 0 so the CDbl calls below can convert
        ' them.
        If Not IsNumeric(txtWTaxLiableNet.Text) Then
            txtWTaxLiableNet.Text = 0
        End If

        If Not IsNumeric(txtWTaxLiableGross.Text) Then
            txtWTaxLiableGross.Text = 0
        End If

        ' If nothing is taxable yet but a liable amount exists, adding is enabled and closing is
        ' disabled. Otherwise closing is allowed only when the base equals the summed taxable
        ' amount. With gross 1000 and one G line taxable at 1000, Close is enabled; at 600, Add
        ' stays enabled. With no rows and both liable amounts 0, both values are 0 and Close is
        ' enabled.
        If taxableAmountFt = 0 And (CDbl(txtWTaxLiableNet.Text) > 0 Or CDbl(txtWTaxLiableGross.Text) > 0) Then
            btnWTClose.Disabled = True
            btnWTAddWTax.Disabled = False
        Else
            If baseAmount = taxableAmountFt Then
                btnWTClose.Disabled = False
                btnWTAddWTax.Disabled = True
            Else
                btnWTClose.Disabled = True
                btnWTAddWTax.Disabled = False
            End If
        End If


        ' The withholding-tax search list is refreshed after the grid and the buttons have been
        ' set.
        PopulateWtaxSearch()

    End Sub

End Class
