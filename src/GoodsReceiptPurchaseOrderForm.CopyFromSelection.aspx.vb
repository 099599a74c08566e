' Copies a source document chosen in the copy-from grid into the goods receipt. It first inserts
' each of the source's lines into grpol as a new receipt line, then loads the source's header
' values into the form's controls. The text of spanCopy selects the source, either a purchase
' order or an A/P reserve invoice. Each inserted line has an empty transno and records basedFrom,
' basedTransNo and basedlineID to point back to its origin. Every value placed in the SQL text
' goes through the same quote and backslash doubling, and the handler ends by saving session state
' and redirecting to the current URL.
Imports VB = Microsoft.VisualBasic

Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs when a row in gvCopyFrom is selected. The line inserts run before the header query, so
    ''' a header failure leaves the lines already written. Neither branch clears grpol first, so
    ''' picking the same source twice inserts its lines twice.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(sender As Object, e As System.EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim sQuery As String = ""
        Dim oBasePage As New BasePage
        Dim dt As New DataTable
        Dim dtl As New DataTable
        ' The third cell of the selected row holds the source transaction number. The raw text is
        ' kept for the remarks display, and the escaped copy below is used in every query.
        Dim sBasedFromTransNo As String = gvCopyFrom.SelectedRow.Cells(2).Text
        ' Backslashes are doubled before single quotes are doubled, so a backslash cannot escape
        ' the closing quote. For example, PO'7\ becomes PO''7\\. This matches what SqlText does
        ' for the other values.
        Dim sSqlTransNo As String = VB.Replace(VB.Replace(sBasedFromTransNo, "\", "\\"), "'", "''")

        Select VB.UCase(spanCopy.InnerText)
            Case "PURCHASE ORDER"

                ' A null openqty falls back to the full qty. The filter keeps positive lines that
                ' still have open quantity, and it keeps every negative line. For example, qty 10
                ' with openQty 0 is dropped, and qty -3 is kept whatever its openQty. Grouping by
                ' polID gives one row per source line, and ordering by dtAdded makes the inserts
                ' follow the source's line order. The ifnull defaults keep nulls away from the
                ' CDbl calls in the insert.
                sQuery = "select p.serNo," & _
                    "        p.polID as lineID," & _
                    "        p.itemcd," & _
                    "        p.itemnm," & _
                    "        ifnull(p.openqty, p.qty) as openqty," & _
                    "        p.uomCode," & _
                    "        ifnull(p.unitprice, 0) as unitprice," & _
                    "        p.currencyCode," & _
                    "        ifnull(p.exchangeRate, 0) as exchangeRate," & _
                    "        p.qty," & _
                    "        p.lnstatus," & _
                    "        p.wrhse," & _
                    "        p.UoMCode," & _
                    "        ifnull(p.discount, 0) as discount," & _
                    "       ifnull(p.discountAmount, 0) as discountAmount," & _
                    "       ifnull(p.WarrntTmpl, '') as WarrntTmpl," & _
                    "       p.inventoryUOM," & _
                    "        ifnull(p.ItemsPerUnit, 0) as ItemsPerUnit," & _
                    "        p.taxCode," & _
                    "        ifnull(p.taxAmount, 0) as taxAmount," & _
                    "        ifnull(p.lineTotalLocal, 0) as lineTotalLocal," & _
                    "        p.lineCurrency," & _
                    "        ifnull(p.lineTotalForeign, 0) as lineTotalForeign," & _
                    "        ifnull(i.isSalesBom,0) as isSalesBom," & _
                    "        ifnull(p.bomID,0) as bomID," & _
                    "        ifnull(p.bomClass,'') as bomClass," & _
                    "        ifnull(p.vatinc,'N') as vatinc," & _
                    "        ifnull(ocrCode,'') as ocrCode," & _
                    "        ifnull(ocrCode2,'') as ocrCode2," & _
                    "        ifnull(ocrCode3,'') as ocrCode3," & _
                    "        ifnull(ocrCode4,'') as ocrCode4," & _
                    "        ifnull(ocrCode5,'') as ocrCode5 " & _
                    "From purchaseorderl p " & _
                    "Left Join Item I on p.itemcd = I.itmcode " & _
                    "where p.transno='" & sSqlTransNo & "'    and ((p.qty > 0 and p.openQty > 0)  or (p.qty < 0) ) " & _
                    " GROUP BY polID " & _
                    "Order by p.dtAdded "

                ' dtl holds the source lines. If it is empty, the loop below inserts nothing and
                ' the warehouse combo keeps its value.
                dtl = oBasePage.GetSQLQuery(sQuery, Session.Item("dbName"))
                For Each row In dtl.Rows
                    ' Each row becomes one insert. transno and lnstatus are written as empty
                    ' strings. Both serno and itemcd receive the trimmed item code. qty takes
                    ' openqty, so the receipt defaults to the quantity still open on the order.
                    ' basedlineID takes the order's polID (selected as lineID), and basedFrom is
                    ' the literal PO. Numbers pass through CDbl and are then quoted like text.
                    sQuery = "" & _
                             "Insert Into grpol ( " & _
                             "transno, " & _
                             " brcode, " & _
                             " usercd, " & _
                             " serno, " & _
                             " itemcd, " & _
                             " itemnm, " & _
                             " unitprice, " & _
                             " currencyCode, " & _
                             " exchangeRate, " & _
                             " qty, " & _
                             " lnstatus, " & _
                             " wrhse, " & _
                             " UoMCode, " & _
                             " discount, " & _
                             " discountAmount, " & _
                             " WarrntTmpl, " & _
                             " vatinc, " & _
                             " inventoryUOM, " & _
                             " ItemsPerUnit, " & _
                             " taxCode, " & _
                             " taxAmount, " & _
                             " lineTotalLocal, " & _
                             " lineCurrency, " & _
                             " lineTotalForeign, " & _
                             " basedFrom, " & _
                             " basedTransNo, " & _
                             " basedlineID, " & _
                             " bomID, " & _
                             " bomClass, " & _
                             " ocrcode, " & _
                             " ocrcode2, " & _
                             " ocrcode3, " & _
                             " ocrcode4, " & _
                             " ocrcode5 " & _
                             " ) Values ( " & _
                             " '', " & _
                             " '" & SqlText(Session.Item("brcode")) & "', " & _
                             " '" & SqlText(Session.Item("usercd")) & "', " & _
                             " '" & SqlText(VB.Trim(row("itemcd"))) & "', " & _
                             " '" & SqlText(VB.Trim(row("itemcd"))) & "', " & _
                             " '" & SqlText(VB.Trim(row("itemnm"))) & "', " & _
                             " '" & CDbl(row("unitprice")) & "', " & _
                             " '" & SqlText(row("currencyCode")) & "', " & _
                             " '" & CDbl(row("exchangeRate")) & "', " & _
                             " '" & CDbl(row("openqty")) & "', " & _
                             " '', " & _
                             " '" & SqlText(row("wrhse")) & "', " & _
                             " '" & SqlText(row("UoMCode")) & "', " & _
                             " '" & SqlText(row("discount")) & "', " & _
                             " '" & SqlText(row("discountAmount")) & "', " & _
                             " '" & SqlText(row("WarrntTmpl")) & "', " & _
                             " '" & SqlText(row("vatinc")) & "', " & _
                             " '" & SqlText(row("inventoryUOM")) & "', " & _
                             " '" & SqlText(row("ItemsPerUnit")) & "', " & _
                             " '" & SqlText(row("taxCode")) & "', " & _
                             " '" & SqlText(row("taxAmount")) & "', " & _
                             " '" & SqlText(row("lineTotalLocal")) & "', " & _
                             " '" & SqlText(row("lineCurrency")) & "', " & _
                             " '" & SqlText(row("lineTotalForeign")) & "', " & _
                             " 'PO', " & _
                             " '" & sSqlTransNo & "', " & _
                             " '" & SqlText(row("lineID")) & "', " & _
                             " '" & SqlText(row("bomID")) & "', " & _
                             " '" & SqlText(row("bomClass")) & "', " & _
                             " '" & SqlText(row("ocrcode")) & "', " & _
                             " '" & SqlText(row("ocrcode2")) & "', " & _
                             " '" & SqlText(row("ocrcode3")) & "', " & _
                             " '" & SqlText(row("ocrcode4")) & "', " & _
                             " '" & SqlText(row("ocrcode5")) & "' " & _
                             " ) "

                    ' Each insert runs as its own statement, one call per source line.
                    oBasePage.RunSQL(sQuery, Session.Item("dbName"))
                    ' This is set on every pass, so after the loop the combo shows the warehouse
                    ' of the last line in dtAdded order.
                    cboWarehouse.SelectedValue = row("wrhse")
                Next

                ' Reads the order header and joins vendor only for the name. A missing vendor
                ' gives an empty supplier, and missing currency and rate become empty and 0.
                ' Trimming here acts on the already escaped number.
                sQuery = "select    transno," & _
                    "    brcode," & _
                    "    status," & _
                    "    transDate," & _
                    "    ifnull(remarks,'') as remarks," & _
                    "    deliveryDate," & _
                    "    documentDate," & _
                    "    vendorcode," & _
                    "    ifnull(v.vendorName,'') as supplier," & _
                    "    ifnull(p.currencyCode,'') as currencyCode," & _
                    "    ifnull(p.exchangeRate,0) as exchangeRate," & _
                    "    vendorContactPerson," & _
                    "    vendorRefNo," & _
                    "    totalBeforeDiscount," & _
                    "    discount," & _
                    "    doctype," & _
                    "    freight," & _
                    "    tax," & _
                    "    buyer," & _
                    "    totalPaymentDue," & _
                    "    ifnull(PurchaseRequisition, '') as PurchaseRequisition," & _
                    "    ifnull(PurchaseOrderReference, '') as PurchaseOrderReference " & _
                    "From purchaseorderh p " & _
                    "Left Join vendor V on p.vendorcode = V.code " & _
                    "Where p.transno='" & VB.Trim(sSqlTransNo) & "'"

                ' Only the first header row is used because of Exit For. If no header matches, the
                ' header controls keep their current values.
                dt = oBasePage.GetSQLQuery(sQuery, Session.Item("dbName"))
                For Each row In dt.Rows
                    ' Uses the unescaped number. For example, source PO-12 with remarks Rush gives
                    ' "Based From: PO-12 Rush".
                    txtRemarks.Text = "Based From: " & sBasedFromTransNo & " " & row("remarks")
                    ' The dates are not wrapped in ifnull, so a null deliveryDate or documentDate
                    ' makes CDate throw. Non-null dates are shown as month/day/year.
                    txtDeliveryDate.Text = Format(CDate(row("deliveryDate")), "MM/dd/yyyy")
                    txtDocumentDate.Text = Format(CDate(row("documentDate")), "MM/dd/yyyy")
                    txtVendorCode.Text = row("vendorcode")
                    txtVendorName.Text = row("supplier")
                    txtVendorRefNo.Text = row("vendorRefNo")
                    ' FormatNumber rounds to two decimals, so 1234.5 shows as 1,234.50 under
                    ' default grouping. totalBeforeDiscount, discount, freight and totalPaymentDue
                    ' are not null-guarded, so a null value makes CDbl throw.
                    txtTotalBeforeDiscount.Text = VB.FormatNumber(CDbl(row("totalBeforeDiscount")), 2)
                    txtDiscount.Text = VB.FormatNumber(CDbl(row("discount")), 2)
                    txtFreight.Text = VB.FormatNumber(CDbl(row("freight")), 2)
                    ' Tax is assigned as it comes from the row, without the two-decimal formatting
                    ' used for the other amounts.
                    txtTax.Text = row("tax")
                    txtTotalPaymentDue.Text = VB.FormatNumber(CDbl(row("totalPaymentDue")), 2)
                    cboDocType.SelectedValue = row("doctype")
                    txtPurchaseRequisition.Text = row("PurchaseRequisition")
                    txtPurchaseOrderReference.Text = row("PurchaseOrderReference")
                    cboCurrency.SelectedValue = row("currencyCode")
                    ' The exchange rate is formatted through DisplayPrice, not FormatNumber. A
                    ' missing rate arrives here as 0 because of the ifnull in the query.
                    txtExchangeRate.Text = DisplayPrice(row("exchangeRate"))

                    Exit For
                Next


            ' Copies from an A/P reserve invoice. The flow matches the purchase order branch, but
            ' it uses different tables, lacks the open-quantity filter and does not set the
            ' warehouse combo.
            Case "A/P RESERVE INVOICE"

                ' Unlike the order query, this one keeps every line of the invoice, whatever its
                ' quantity. openqty, unitprice and exchangeRate have no ifnull default, so a null
                ' in any of them makes the CDbl calls in the insert throw. The line id comes from
                ' p.id.
                sQuery = "select p.serNo," & _
                    "        p.id as lineID," & _
                    "        p.itemcd," & _
                    "        p.itemnm," & _
                    "        p.openqty," & _
                    "        p.uomCode," & _
                    "        p.unitprice," & _
                    "        p.currencyCode," & _
                    "        p.exchangeRate," & _
                    "        p.qty," & _
                    "        p.lnstatus," & _
                    "        p.wrhse," & _
                    "        p.UoMCode," & _
                    "        p.discount," & _
                    "        p.inventoryUOM," & _
                    "        p.ItemsPerUnit," & _
                    "        p.taxCode," & _
                    "        p.taxAmount," & _
                    "        p.lineTotalLocal," & _
                    "        p.lineCurrency," & _
                    "        p.lineTotalForeign," & _
                    "        ifnull(i.isSalesBom,0) as isSalesBom," & _
                    "        ifnull(p.bomID,0) as bomID," & _
                    "        ifnull(p.bomClass,'') as bomClass," & _
                    "        ifnull(ocrcode,'') as ocrcode," & _
                    "        ifnull(ocrcode2,'') as ocrcode2," & _
                    "        ifnull(ocrcode3,'') as ocrcode3," & _
                    "        ifnull(ocrcode4,'') as ocrcode4," & _
                    "        ifnull(ocrcode5,'') as ocrcode5 " & _
                    "From apinvoicel p " & _
                    "Left Join Item I on p.itemcd = I.itmcode " & _
                    "where p.transno='" & sSqlTransNo & "' " & _
                    "Order by p.dtAdded "

                ' dtl now holds the invoice lines, still ordered by dtAdded.
                dtl = oBasePage.GetSQLQuery(sQuery, Session.Item("dbName"))
                For Each row In dtl.Rows
                    ' This matches the order insert with three differences. The discountAmount,
                    ' WarrntTmpl and vatinc columns are left out, so grpol supplies their values.
                    ' basedFrom is the literal APRESERVE. basedLineID takes the invoice line's id.
                    ' qty again takes openqty.
                    sQuery = "" & _
                             "Insert Into grpol ( " & _
                             "transno, " & _
                             " brcode, " & _
                             " usercd, " & _
                             " serno, " & _
                             " itemcd, " & _
                             " itemnm, " & _
                             " unitprice, " & _
                             " currencyCode, " & _
                             " exchangeRate, " & _
                             " qty, " & _
                             " lnstatus, " & _
                             " wrhse, " & _
                             " UoMCode, " & _
                             " discount, " & _
                             " inventoryUOM, " & _
                             " ItemsPerUnit, " & _
                             " taxCode, " & _
                             " taxAmount, " & _
                             " lineTotalLocal, " & _
                             " lineCurrency, " & _
                             " lineTotalForeign, " & _
                             " basedFrom, " & _
                             " basedTransNo, " & _
                             " basedLineID, " & _
                             " bomID, " & _
                             " bomClass, " & _
                             " ocrcode, " & _
                             " ocrcode2, " & _
                             " ocrcode3, " & _
                             " ocrcode4, " & _
                             " ocrcode5 " & _
                             " ) Values ( " & _
                             " '', " & _
                             " '" & SqlText(Session.Item("brcode")) & "', " & _
                             " '" & SqlText(Session.Item("usercd")) & "', " & _
                             " '" & SqlText(VB.Trim(row("itemcd"))) & "', " & _
                             " '" & SqlText(VB.Trim(row("itemcd"))) & "', " & _
                             " '" & SqlText(VB.Trim(row("itemnm"))) & "', " & _
                             " '" & CDbl(row("unitprice")) & "', " & _
                             " '" & SqlText(row("currencyCode")) & "', " & _
                             " '" & CDbl(row("exchangeRate")) & "', " & _
                             " '" & CDbl(row("openqty")) & "', " & _
                             " '', " & _
                             " '" & SqlText(row("wrhse")) & "', " & _
                             " '" & SqlText(row("UoMCode")) & "', " & _
                             " '" & SqlText(row("discount")) & "', " & _
                             " '" & SqlText(row("inventoryUOM")) & "', " & _
                             " '" & SqlText(row("ItemsPerUnit")) & "', " & _
                             " '" & SqlText(row("taxCode")) & "', " & _
                             " '" & SqlText(row("taxAmount")) & "', " & _
                             " '" & SqlText(row("lineTotalLocal")) & "', " & _
                             " '" & SqlText(row("lineCurrency")) & "', " & _
                             " '" & SqlText(row("lineTotalForeign")) & "', " & _
                             " 'APRESERVE', " & _
                             " '" & sSqlTransNo & "', " & _
                             " '" & SqlText(row("lineID")) & "', " & _
                             " '" & SqlText(row("bomID")) & "', " & _
                             " '" & SqlText(row("bomClass")) & "', " & _
                             " '" & SqlText(row("ocrcode")) & "', " & _
                             " '" & SqlText(row("ocrcode2")) & "', " & _
                             " '" & SqlText(row("ocrcode3")) & "', " & _
                             " '" & SqlText(row("ocrcode4")) & "', " & _
                             " '" & SqlText(row("ocrcode5")) & "' " & _
                             " ) "

                    ' Unlike the order branch, the loop stops at the insert, so cboWarehouse keeps
                    ' whatever it held before.
                    oBasePage.RunSQL(sQuery, Session.Item("dbName"))

                Next

                ' doctype is the literal Item for every invoice, so cboDocType is always set to
                ' that value. Freight appears twice, once wrapped in ifnull and once raw. The
                ' header has no requisition or order reference columns.
                sQuery = "select    transno," & _
                    "    brcode," & _
                    "    status," & _
                    "    transDate," & _
                    "    ifnull(remarks,'') as remarks," & _
                    "    deliveryDate," & _
                    "    documentDate," & _
                    "    vendorcode," & _
                    "    ifnull(v.vendorName,'') as supplier," & _
                    "    ifnull(freight,0) as freight," & _
                    "    ifnull(p.currencyCode,'') as currencyCode," & _
                    "    ifnull(p.exchangeRate,0) as exchangeRate," & _
                    "    vendorContactPerson," & _
                    "    vendorRefNo," & _
                    "    'Item' as doctype," & _
                    "    totalBeforeDiscount," & _
                    "    discount," & _
                    "    freight," & _
                    "    tax," & _
                    "    totalPaymentDue " & _
                    "From apinvoiceh p " & _
                    "Left Join vendor V on p.vendorcode = V.code " & _
                    "Where p.transno='" & VB.Trim(sSqlTransNo) & "'"

                ' As in the order branch, only the first header row is applied. If none is found,
                ' the controls are left unchanged.
                dt = oBasePage.GetSQLQuery(sQuery, Session.Item("dbName"))
                For Each row In dt.Rows
                    ' Uses the same prefix pattern as the order branch, with the unescaped invoice
                    ' number.
                    txtRemarks.Text = "Based From: " & sBasedFromTransNo & " " & row("remarks")
                    txtDeliveryDate.Text = Format(CDate(row("deliveryDate")), "MM/dd/yyyy")
                    txtDocumentDate.Text = Format(CDate(row("documentDate")), "MM/dd/yyyy")
                    txtVendorCode.Text = row("vendorcode")
                    txtVendorName.Text = row("supplier")
                    txtVendorRefNo.Text = row("vendorRefNo")
                    ' The amounts are rounded to two decimals. A null total or discount here would
                    ' make CDbl throw.
                    txtTotalBeforeDiscount.Text = VB.FormatNumber(CDbl(row("totalBeforeDiscount")), 2)
                    txtDiscount.Text = VB.FormatNumber(CDbl(row("discount")), 2)
                    txtFreight.Text = VB.FormatNumber(CDbl(row("freight")), 2)
                    txtTax.Text = row("tax")
                    txtTotalPaymentDue.Text = VB.FormatNumber(CDbl(row("totalPaymentDue")), 2)
                    cboDocType.SelectedValue = row("doctype")
                    ' These fields are emptied because the invoice header has no matching columns.
                    ' Without this, values from an earlier order copy would remain.
                    txtPurchaseRequisition.Text = ""
                    txtPurchaseOrderReference.Text = ""
                    cboCurrency.SelectedValue = row("currencyCode")
                    ' The rate arrives as 0 when the invoice has none, because of the ifnull in
                    ' the header query.
                    txtExchangeRate.Text = DisplayPrice(row("exchangeRate"))

                    Exit For
                Next

        End Select

        ' The session must be saved before the redirect, because Response.Redirect ends the
        ' current response and no code after it runs. The redirect reloads the page with a GET to
        ' the same absolute URI, so the form is rebuilt from saved state and the new grpol rows.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Turns any value into text for a quoted SQL literal. Nothing and DBNull both become an empty
    ''' string. Anything else is converted with CStr, and then its backslashes and single quotes are
    ''' doubled. For example, O'Neil\A becomes O''Neil\\A. The conversion is the plain CStr one, so
    ''' numbers and dates are written the way CStr renders them.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        Dim s As String = If(value Is Nothing OrElse IsDBNull(value), "", CStr(value))
        Return VB.Replace(VB.Replace(s, "\", "\\"), "'", "''")
    End Function
End Class
