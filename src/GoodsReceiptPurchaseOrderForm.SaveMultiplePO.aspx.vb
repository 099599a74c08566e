Imports QCore.InitializeDB
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Color
Imports System.Web.UI.WebControls.Style
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlTextWriter
Imports System.Globalization.CultureInfo
Imports System.Data.DataRow
Imports System.Web.UI.HtmlControls
Imports Microsoft.VisualBasic

Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Copies the open lines of one source document into grpol as goods receipt lines, then fills
    ''' the form header from that document's header row. The source type comes from the text of
    ''' spanCopy: purchase order lines are matched on transaction, item, open quantity and line ID,
    ''' while A/P reserve invoice lines are matched on transaction and item only. Each inserted row
    ''' records basedFrom, basedTransNo and basedLineID so the receipt line points back to the exact
    ''' source line.
    ''' </summary>
    Public Sub SaveMultiplePO(ByVal transno As String, ByVal itemcode As String, ByVal qty As String, ByVal polID As String)
        Dim strSQL As String = ""
        Dim gen As New BasePage
        Dim dt As New DataTable
        Dim dt2 As New DataTable
        ' UCase makes the match case-insensitive, so "Purchase Order" and "PURCHASE ORDER" both
        ' take the first branch. Any other caption leaves the method without touching the database
        ' or the form.
        Select Case UCase(spanCopy.InnerText)
            Case "PURCHASE ORDER"
                ' A line is picked only when all four keys match. It must also still be open (qty
                ' and openQty both positive) or be a negative-quantity line. The ifnull defaults
                ' turn missing numbers into 0 and missing text into '' so the later CDbl and
                ' string concatenation get usable values. The GROUP BY merges rows that share
                ' transno, itemcd and qty into one.
                strSQL = "select p.serNo,        p.polID as lineID,        p.itemcd,        p.itemnm,        ifnull(p.openqty, 0) as openqty,        p.uomCode,        ifnull(p.unitprice, 0) as unitprice,        p.currencyCode,        ifnull(p.exchangeRate, 0) as exchangeRate,        p.qty,        p.lnstatus,        p.wrhse,        p.UoMCode,        ifnull(p.discount, 0) as discount,       ifnull(p.discountAmount, 0) as discountAmount,       ifnull(p.WarrntTmpl, '') as WarrntTmpl,       p.inventoryUOM,        ifnull(p.ItemsPerUnit, 0) as ItemsPerUnit,        p.taxCode,        ifnull(p.taxAmount, 0) as taxAmount,        ifnull(p.lineTotalLocal, 0) as lineTotalLocal,        p.lineCurrency,        ifnull(p.lineTotalForeign, 0) as lineTotalForeign,        ifnull(i.isSalesBom,0) as isSalesBom,        ifnull(p.bomID,0) as bomID,        ifnull(p.bomClass,'') as bomClass,        ifnull(p.vatinc,'N') as vatinc,        ifnull(ocrCode,'') as ocrCode,        ifnull(ocrCode2,'') as ocrCode2,        ifnull(ocrCode3,'') as ocrCode3,        ifnull(ocrCode4,'') as ocrCode4,        ifnull(ocrCode5,'') as ocrCode5 From purchaseorderl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & SqlText(transno) & "' and p.itemcd='" & SqlText(itemcode) & "' and p.Openqty = '" & SqlText(qty) & "' and polID = '" & SqlText(polID) & "'    and ((p.qty > 0 and p.openQty > 0)  or (p.qty < 0) )  group by p.transno, p.itemcd, p.qty  Order by p.dtAdded "
                dt2 = gen.GetSQLQuery(strSQL, Session("dbName"))
                ' Each matching source line produces exactly one grpol insert. If no row matches,
                ' nothing is inserted, but the header is still loaded below.
                For Each drow As DataRow In dt2.Rows

                    ' The quantity written is the source line's openqty, not its original qty. For
                    ' example, a PO line ordered at 10 with 6 already received has openqty 4, so
                    ' the receipt line gets qty 4. lnstatus is written empty. itemcd is written
                    ' into both serno and itemcd. Only itemcd and itemnm are quote-doubled with
                    ' Replace; the other row values go in as they are.
                    strSQL = "Insert Into grpol " _
                    & "( transno, " _
                    & " brcode, " _
                    & " usercd, " _
                    & " serno, " _
                    & " itemcd, " _
                    & " itemnm, " _
                    & " unitprice, " _
                    & " currencyCode, " _
                    & " exchangeRate, " _
                    & " qty, " _
                    & " lnstatus, " _
                    & " wrhse, " _
                    & " UoMCode, " _
                    & " discount, " _
                    & " discountAmount, " _
                    & " WarrntTmpl, " _
                    & " vatinc, " _
                    & " inventoryUOM, " _
                    & " ItemsPerUnit, " _
                    & " taxCode, " _
                    & " taxAmount, " _
                    & " lineTotalLocal, " _
                    & " lineCurrency, " _
                    & " lineTotalForeign, " _
                    & " basedFrom, " _
                    & " basedTransNo, " _
                    & " basedlineID, " _
                    & " bomID, " _
                    & " bomClass, " _
                    & " ocrcode, " _
                    & " ocrcode2, " _
                    & " ocrcode3, " _
                    & " ocrcode4, " _
                    & " ocrcode5 " _
                    & " ) Values " _
                    & "( " _
                    & " '" & "" & "', " _
                    & " '" & Session("brcode") & "', " _
                    & " '" & Session("usercd") & "', " _
                    & " '" & Replace(Trim(drow("itemcd")), "'", "''") & "', " _
                    & " '" & Replace(Trim(drow("itemcd")), "'", "''") & "', " _
                    & " '" & Replace(Trim(drow("itemnm")), "'", "''") & "', " _
                    & " '" & CDbl(drow("unitprice")) & "', " _
                    & " '" & drow("currencyCode") & "', " _
                    & " '" & CDbl(drow("exchangeRate")) & "', " _
                    & " '" & CDbl(drow("openqty")) & "', " _
                    & " '', " _
                    & " '" & drow("wrhse") & "', " _
                    & " '" & drow("UoMCode") & "', " _
                    & " '" & drow("discount") & "', " _
                    & " '" & drow("discountAmount") & "', " _
                    & " '" & drow("WarrntTmpl") & "', " _
                    & " '" & drow("vatinc") & "', " _
                    & " '" & drow("inventoryUOM") & "', " _
                    & " '" & drow("ItemsPerUnit") & "', " _
                    & " '" & drow("taxCode") & "', " _
                    & " '" & drow("taxAmount") & "', " _
                    & " '" & drow("lineTotalLocal") & "', " _
                    & " '" & drow("lineCurrency") & "', " _
                    & " '" & drow("lineTotalForeign") & "', " _
                    & " 'PO', " _
                    & " '" & SqlText(transno) & "', " _
                    & " '" & drow("lineID") & "', " _
                    & " '" & drow("bomID") & "', " _
                    & " '" & drow("bomClass") & "', " _
                    & " '" & drow("ocrcode") & "', " _
                    & " '" & drow("ocrcode2") & "', " _
                    & " '" & drow("ocrcode3") & "', " _
                    & " '" & drow("ocrcode4") & "', " _
                    & " '" & drow("ocrcode5") & "' " _
                    & " ) "
                    ' Each insert runs on its own as soon as it is built. If a later row fails,
                    ' the rows already inserted stay in grpol.
                    gen.RunSQL(strSQL, Session("dbName"))
                    ' The warehouse drop-down is set once per copied line, so when several lines
                    ' are copied the last one's warehouse is what stays selected.
                    cboWarehouse.SelectedValue = drow("wrhse")
                Next
                ' Loads the PO header by the trimmed transaction number. The vendor join supplies
                ' the name, and ifnull keeps the remarks, currency and reference fields from being
                ' null when they are shown.
                strSQL = "select    transno,    brcode,    status,    transDate,    ifnull(remarks,'') as remarks,    deliveryDate,    documentDate,    vendorcode,    ifnull(v.vendorName,'') as supplier,    ifnull(p.currencyCode,'') as currencyCode,    ifnull(p.exchangeRate,0) as exchangeRate,    vendorContactPerson,    vendorRefNo,    totalBeforeDiscount,    discount,    doctype,    freight,    tax,    buyer,    totalPaymentDue,    ifnull(PurchaseRequisition, '') as PurchaseRequisition,    ifnull(PurchaseOrderReference, '') as PurchaseOrderReference From purchaseorderh p Left Join vendor V on p.vendorcode = V.code Where p.transno='" & SqlText(Trim(transno)) & "'"
                dt = gen.GetSQLQuery(strSQL, Session("dbName"))
                ' Only the first header row is used, because the loop ends with Exit For.
                For Each drow As DataRow In dt.Rows
                    ' Remarks build up across repeated calls. If the box is empty, it becomes
                    ' "Based From: PO1 <remarks>". A later call for PO2 appends " AND Based From:
                    ' PO2 <remarks>". A call for a number already present anywhere in the text
                    ' leaves the box unchanged, so copying more lines from the same PO does not
                    ' repeat it.
                    If txtRemarks.Text <> "" Then
                        If InStr(txtRemarks.Text, transno) <> 0 Then
                        Else
                            txtRemarks.Text += " AND Based From: " & transno & " " & drow("remarks")
                        End If
                    Else
                        txtRemarks.Text = "Based From: " & transno & " " & drow("remarks")
                    End If

                    ' CDate assumes both dates are non-null. The text boxes always use
                    ' month/day/year format, whatever the server culture.
                    txtDeliveryDate.Text = Format(CDate(drow("deliveryDate")), "MM/dd/yyyy")
                    txtDocumentDate.Text = Format(CDate(drow("documentDate")), "MM/dd/yyyy")
                    txtVendorCode.Text = drow("vendorcode")
                    txtVendorName.Text = drow("supplier")
                    txtVendorRefNo.Text = drow("vendorRefNo")
                    ' FormatNumber with 2 rounds each total to two decimal places for display, so
                    ' 1500.456 becomes 1,500.46 under a culture that groups thousands with commas.
                    ' The tax field is shown unformatted.
                    txtTotalBeforeDiscount.Text = FormatNumber(CDbl(drow("totalBeforeDiscount")), 2)
                    txtDiscount.Text = FormatNumber(CDbl(drow("discount")), 2)
                    txtFreight.Text = FormatNumber(CDbl(drow("freight")), 2)
                    txtTax.Text = drow("tax")
                    txtTotalPaymentDue.Text = FormatNumber(CDbl(drow("totalPaymentDue")), 2)
                    cboDocType.SelectedValue = drow("doctype")
                    txtPurchaseRequisition.Text = drow("PurchaseRequisition")
                    txtPurchaseOrderReference.Text = drow("PurchaseOrderReference")
                    cboCurrency.SelectedValue = drow("currencyCode")
                    txtExchangeRate.Text = DisplayPrice(drow("exchangeRate"))
                    ' The header fields are overwritten on every call, so after copying from
                    ' several documents the form shows the last document's vendor, dates, totals
                    ' and currency.
                    Exit For
                Next
                ' The PO path ends here, so the A/P reserve invoice code below never runs for
                ' purchase orders.
                Exit Sub
            ' This case has an empty body, so control falls out of the Select and continues into
            ' the A/P reserve invoice code below.
            Case "A/P RESERVE INVOICE"
            ' Any caption other than the two handled ones returns at once.
            Case Else
                Exit Sub
        End Select

        ' Unlike the PO query, this one ignores the qty and polID arguments. Every line of the
        ' invoice with the given item is copied, whatever its open quantity. The line key here is
        ' the id column. The numeric columns are not wrapped in ifnull, so a null price, rate or
        ' open quantity reaches CDbl as DBNull.
        strSQL = "select p.serNo,        p.id as lineID,        p.itemcd,        p.itemnm,        p.openqty,        p.uomCode,        p.unitprice,        p.currencyCode,        p.exchangeRate,        p.qty,        p.lnstatus,        p.wrhse,        p.UoMCode,        p.discount,        p.inventoryUOM,        p.ItemsPerUnit,        p.taxCode,        p.taxAmount,        p.lineTotalLocal,        p.lineCurrency,        p.lineTotalForeign,        ifnull(i.isSalesBom,0) as isSalesBom,        ifnull(p.bomID,0) as bomID,        ifnull(p.bomClass,'') as bomClass,        ifnull(ocrcode,'') as ocrcode,        ifnull(ocrcode2,'') as ocrcode2,        ifnull(ocrcode3,'') as ocrcode3,        ifnull(ocrcode4,'') as ocrcode4,        ifnull(ocrcode5,'') as ocrcode5 From apinvoicel p  Left Join Item I on p.itemcd = I.itmcode  where p.transno='" & SqlText(transno) & "' and p.itemcd='" & SqlText(itemcode) & "' Order by p.dtAdded "
        dt2 = gen.GetSQLQuery(strSQL, Session("dbName"))
        For Each drow As DataRow In dt2.Rows

            ' This is the same mapping as the PO insert, but without discountAmount, WarrntTmpl
            ' and vatinc, which are not read from apinvoicel. It is tagged 'APRESERVE' so the
            ' receipt line can be traced back to the invoice line. The warehouse drop-down is not
            ' changed on this path.
            strSQL = "Insert Into grpol " _
            & "( transno, " _
            & " brcode, " _
            & " usercd, " _
            & " serno, " _
            & " itemcd, " _
            & " itemnm, " _
            & " unitprice, " _
            & " currencyCode, " _
            & " exchangeRate, " _
            & " qty, " _
            & " lnstatus, " _
            & " wrhse, " _
            & " UoMCode, " _
            & " discount, " _
            & " inventoryUOM, " _
            & " ItemsPerUnit, " _
            & " taxCode, " _
            & " taxAmount, " _
            & " lineTotalLocal, " _
            & " lineCurrency, " _
            & " lineTotalForeign, " _
            & " basedFrom, " _
            & " basedTransNo, " _
            & " basedLineID, " _
            & " bomID, " _
            & " bomClass, " _
            & " ocrcode, " _
            & " ocrcode2, " _
            & " ocrcode3, " _
            & " ocrcode4, " _
            & " ocrcode5 " _
            & " ) Values " _
            & "( " _
            & " '" & "" & "', " _
            & " '" & Session("brcode") & "', " _
            & " '" & Session("usercd") & "', " _
            & " '" & Replace(Trim(drow("itemcd")), "'", "''") & "', " _
            & " '" & Replace(Trim(drow("itemcd")), "'", "''") & "', " _
            & " '" & Replace(Trim(drow("itemnm")), "'", "''") & "', " _
            & " '" & CDbl(drow("unitprice")) & "', " _
            & " '" & drow("currencyCode") & "', " _
            & " '" & CDbl(drow("exchangeRate")) & "', " _
            & " '" & CDbl(drow("openqty")) & "', " _
            & " '', " _
            & " '" & drow("wrhse") & "', " _
            & " '" & drow("UoMCode") & "', " _
            & " '" & drow("discount") & "', " _
            & " '" & drow("inventoryUOM") & "', " _
            & " '" & drow("ItemsPerUnit") & "', " _
            & " '" & drow("taxCode") & "', " _
            & " '" & drow("taxAmount") & "', " _
            & " '" & drow("lineTotalLocal") & "', " _
            & " '" & drow("lineCurrency") & "', " _
            & " '" & drow("lineTotalForeign") & "', " _
            & " 'APRESERVE', " _
            & " '" & SqlText(transno) & "', " _
            & " '" & drow("lineID") & "', " _
            & " '" & drow("bomID") & "', " _
            & " '" & drow("bomClass") & "', " _
            & " '" & drow("ocrcode") & "', " _
            & " '" & drow("ocrcode2") & "', " _
            & " '" & drow("ocrcode3") & "', " _
            & " '" & drow("ocrcode4") & "', " _
            & " '" & drow("ocrcode5") & "' " _
            & " ) "
            gen.RunSQL(strSQL, Session("dbName"))

        Next

        ' The doc type is the constant 'Item', because the query supplies it instead of reading it
        ' from apinvoiceh. Freight is defaulted to 0 when null.
        strSQL = "select    transno,    brcode,    status,    transDate,    ifnull(remarks,'') as remarks,    deliveryDate,    documentDate,    vendorcode,    ifnull(v.vendorName,'') as supplier,    ifnull(freight,0) as freight,    ifnull(p.currencyCode,'') as currencyCode,    ifnull(p.exchangeRate,0) as exchangeRate,    vendorContactPerson,    vendorRefNo,    'Item' as doctype,    totalBeforeDiscount,    discount,    freight,    tax,    totalPaymentDue From apinvoiceh p Left Join vendor V on p.vendorcode = V.code Where p.transno='" & SqlText(Trim(transno)) & "'"

        dt = gen.GetSQLQuery(strSQL, Session("dbName"))
        ' The remarks rule is the same as in the PO branch: start the text if empty, append with "
        ' AND " if this transaction is not yet mentioned, otherwise leave it as it is.
        For Each drow As DataRow In dt.Rows
            If txtRemarks.Text <> "" Then
                If InStr(txtRemarks.Text, transno) <> 0 Then
                Else
                    txtRemarks.Text += " AND Based From: " & transno & " " & drow("remarks")
                End If
            Else
                txtRemarks.Text = "Based From: " & transno & " " & drow("remarks")
            End If

            txtDeliveryDate.Text = Format(CDate(drow("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(drow("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = drow("vendorcode")
            txtVendorName.Text = drow("supplier")
            txtVendorRefNo.Text = drow("vendorRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(drow("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(drow("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(drow("freight")), 2)
            txtTax.Text = drow("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(drow("totalPaymentDue")), 2)
            ' The drop-down is set to "Item" for every invoice-based copy.
            cboDocType.SelectedValue = drow("doctype")
            ' A/P invoice headers supply no requisition or PO reference, so both boxes are
            ' cleared. This stops values left over from an earlier PO copy from staying on the
            ' form.
            txtPurchaseRequisition.Text = ""
            txtPurchaseOrderReference.Text = ""
            cboCurrency.SelectedValue = drow("currencyCode")
            txtExchangeRate.Text = DisplayPrice(drow("exchangeRate"))
            ' Only the first header row matters. If the invoice header is missing, the form keeps
            ' its previous values, even though the lines above may already have been inserted.
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Prepares a string for use inside a single-quoted MySQL literal. It is used for the
    ''' caller-supplied keys in the WHERE clauses and for basedTransNo.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        ' Nothing becomes an empty string, so the SQL concatenation never receives a null.
        If value Is Nothing Then Return ""
        ' MySqlHelper.EscapeString backslash-escapes quotes and other special characters so the
        ' value cannot end the literal early.
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(value)
    End Function

End Class
