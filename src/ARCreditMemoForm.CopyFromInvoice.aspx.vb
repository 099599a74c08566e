' Copies the open lines of a selected A/R invoice into credit memo line rows, copies each line's
' serial records under the new memo line, and fills the form header from the invoice header.
' Control starts when a row of gvCopyFrom is selected. The invoice number from that row drives
' three SQL phases through BasePage: the line insert with LAST_INSERT_ID, the serial copy, then
' the header load. The serial step needs the new line ID, so each insert must finish before its
' serial rows are written. Session supplies the database name, branch and user code, and the
' request ends in a redirect back to the same page.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports QCore

Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Replace(Replace(Convert.ToString(value), "\", "\\"), "'", "''")
    End Function
#End If

    ''' <summary>
    ''' Runs when a row in gvCopyFrom is selected. Everything it writes goes to the database at
    ''' once, and the form only shows the result after the redirect at the end.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim Query As String = ""
        Dim oBase As New BasePage
        Dim oRS As New DataTable
        Dim oRSDet As New DataTable

        ' The first cell of the selected row holds the invoice number. The raw value is kept for
        ' the remarks text and the escaped copy is used for SQL.
        Dim transNo As String = gvCopyFrom.SelectedRow.Cells(0).Text 'copy from invoice
        ' Same escaping as SqlText: backslashes are doubled, then single quotes are doubled, so
        ' INV'7 becomes INV''7 inside the quoted literal.
        Dim transNoSql As String = Replace(Replace(transNo, "\", "\\"), "'", "''")
        ' Only invoice lines with openqty above zero are taken, oldest first by dtAdded, so fully
        ' credited lines are skipped. The ifnull columns give defaults such as 0 for bomID and 'N'
        ' for wTax and vatinc, so those fields reach SqlText as values rather than DBNull.
        Query = "select p.itemcd, " & _
                "       p.itemcd, " & _
                "       p.itemnm, " & _
                "       p.openqty, " & _
                "       p.uomCode, " & _
                "       p.unitprice, " & _
                "       p.currencyCode, " & _
                "       p.exchangeRate, " & _
                "       p.qty, " & _
        "       p.lnstatus, " & _
        "       p.wrhse, " & _
        "       p.invlID, " & _
        "       p.UoMCode, " & _
                "       p.discount, " & _
                "       p.discountamount, " & _
                "       p.inventoryUOM, " & _
                "       p.ItemsPerUnit, " & _
                "       p.taxCode, " & _
                "       p.taxAmount, " & _
                "       p.lineTotalLocal, " & _
                "       p.lineCurrency, " & _
                "       p.lineTotalForeign, " & _
                         "       ifnull(i.isSalesBom,0) as isSalesBom, " & _
                         "       ifnull(p.bomID,0) as bomID, " & _
                         "       ifnull(p.bomClass,'') as bomClass, " & _
                         "       ifnull(p.wTax,'N') as wTax, " & _
                         "       ifnull(p.WtaxAmount,'0') as WtaxAmount, " & _
                         "       ifnull(p.vatinc,'N') as vatinc, " & _
                         "       ifnull(ocrCode,'') as ocrCode, " & _
                         "       ifnull(ocrCode2,'') as ocrCode2, " & _
                         "       ifnull(ocrCode3,'') as ocrCode3, " & _
                         "       ifnull(ocrCode4,'') as ocrCode4, " & _
                         "       ifnull(ocrCode5,'') as ocrCode5 " & _
                "From invoicel p " & _
                "Left Join Item I on p.itemcd = I.itmcode " & _
                "where p.transno='" & transNoSql & "' " & _
                "and p.openqty > 0 " & _
                "Order by p.dtAdded "
        oRSDet = oBase.GetSQLQuery(Query, Session("dbName"))
        ' One memo line is made per open invoice line. With no open lines nothing is inserted and
        ' only the header is filled.
        For Each DRow In oRSDet.Rows
            ' The memo line takes the invoice line's openqty as its qty, so a line invoiced for 10
            ' with 6 already credited is copied with qty 4. basedFrom, basedTransNo and
            ' basedLineID record the source invoice and line. Price, rate and quantity go through
            ' InvariantCulture, so 12.5 is written as 12.5 and not 12,5, while the other fields
            ' are inserted as escaped text. transno and lnstatus are left empty.
            Query = "Insert Into arcreditmemol ( " & _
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
                    " wTax, " & _
                    " WtaxAmount, " & _
                    " vatinc, " & _
                    " ocrCode, " & _
                    " ocrCode2, " & _
                    " ocrCode3, " & _
                    " ocrCode4, " & _
                    " ocrCode5, " & _
                    " discountamount " & _
                    " ) Values ( " & _
                    " '', " & _
                    " '" & SqlText(Session("brcode")) & "', " & _
                    " '" & SqlText(Session("usercd")) & "', " & _
                    " '" & SqlText(Trim(DRow("itemcd"))) & "', " & _
                    " '" & SqlText(Trim(DRow("itemcd"))) & "', " & _
                    " '" & SqlText(Trim(DRow("itemnm"))) & "', " & _
                    " '" & Convert.ToString(CDbl(DRow("unitprice")), System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                    " '" & SqlText(DRow("currencyCode")) & "', " & _
                    " '" & Convert.ToString(CDbl(DRow("exchangeRate")), System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                    " '" & Convert.ToString(CDbl(DRow("openqty")), System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                    " '', " & _
                    " '" & SqlText(DRow("wrhse")) & "', " & _
                    " '" & SqlText(DRow("UoMCode")) & "', " & _
                    " '" & SqlText(DRow("discount")) & "', " & _
                    " '" & SqlText(DRow("inventoryUOM")) & "', " & _
                    " '" & SqlText(DRow("ItemsPerUnit")) & "', " & _
                    " '" & SqlText(DRow("taxCode")) & "', " & _
                    " '" & SqlText(DRow("taxAmount")) & "', " & _
                    " '" & SqlText(DRow("lineTotalLocal")) & "', " & _
                    " '" & SqlText(DRow("lineCurrency")) & "', " & _
                    " '" & SqlText(DRow("lineTotalForeign")) & "', " & _
                    " 'A/R INVOICE', " & _
                    " '" & transNoSql & "', " & _
                    " '" & SqlText(DRow("invlID")) & "', " & _
                    " '" & SqlText(DRow("bomID")) & "', " & _
                    " '" & SqlText(DRow("bomClass")) & "', " & _
                    " '" & SqlText(DRow("wTax")) & "', " & _
                    " '" & SqlText(DRow("WtaxAmount")) & "', " & _
                    " '" & SqlText(DRow("vatinc")) & "', " & _
                    " '" & SqlText(DRow("ocrCode")) & "', " & _
                    " '" & SqlText(DRow("ocrCode2")) & "', " & _
                    " '" & SqlText(DRow("ocrCode3")) & "', " & _
                    " '" & SqlText(DRow("ocrCode4")) & "', " & _
                    " '" & SqlText(DRow("ocrCode5")) & "', " & _
                    " '" & SqlText(DRow("discountamount")) & "' " & _
                    " ) "
            ' Query is reused below, so the insert text is kept here for the batch that also reads
            ' the new ID.
            Dim insertQuery As String = Query

            'GET PDLID
            Dim PDLID As Double = 0
            Dim rsLatest As New DataTable
            ' The new memo line's ID is read with LAST_INSERT_ID() in the same batch as the insert,
            ' so it comes from the same connection. Serial rows below are tied to it.
            Query = insertQuery & "; Select LAST_INSERT_ID() as invlID"
            rsLatest = oBase.GetSQLQuery(Query, Session("dbName"))
            ' If the batch returns several rows the last one wins. If it returns none, PDLID stays
            ' 0 and the serial rows below get LID 0.
            For Each DRL In rsLatest.Rows
                PDLID = DRL("invlID")
            Next

            ' The source line's serial records are those with the invoice number and an LID equal
            ' to its invlID.
            Query = "select p.serialNo, " & _
                           "       p.itemcode, " & _
                           "       p.qty From serialtrans p where p.transno='" & transNoSql & "'" & _
                           "       and p.LID = '" & SqlText(DRow("invlID")) & "' " & _
                           "Order by p.dtAdded "
            ' Reassigning oRSDet does not disturb the outer loop, which already holds an
            ' enumerator over the first table's rows.
            oRSDet = oBase.GetSQLQuery(Query, Session("dbName"))
            For Each dR In oRSDet.Rows
                ' Each serial copy points at the new memo line through PDLID, is tagged fromModule
                ' ARCM with an empty transNo, and starts with remqty equal to qty.
                Query = "Insert Into serialtrans ( " & _
                                  "LID, " & _
                                  " fromModule, " & _
                                  " transNo, " & _
                                  " itemcode, " & _
                                  " serialNo, " & _
                                  " remqty, " & _
                                  " qty, " & _
                                  " addedByuser, " & _
                                  " dtAdded, " & _
                                  " isActive " & _
                                  " ) Values ( " & _
                                  " '" & PDLID & "', " & _
                                  " 'ARCM', " & _
                                  " '', " & _
                                  " '" & SqlText(Trim(dR("itemcode"))) & "', " & _
                                  " '" & SqlText(Trim(dR("serialNo"))) & "', " & _
                                  " '" & CDbl(dR("qty")) & "', " & _
                                  " '" & CDbl(dR("qty")) & "', " & _
                                  " '" & SqlText(Session("usercd")) & "', " & _
                                  " now(), " & _
                                  " '1' " & _
                                  " ) "
                ' One insert runs per serial row, so a line with three serials makes three
                ' inserts.
                oBase.RunSQL(Query, Session("dbName"))
            Next
        Next

        ' Header values come from invoiceh. Freight, exchangeRate, currencyCode and customername
        ' take ifnull defaults when null.
        Query = "select    transno,    brcode,    status,    transDate,    remarks,    deliveryDate,    docType,    documentDate,    customercode,    ifnull(v.customername,'') as customername,    ifnull(p.exchangeRate,'0') as exchangeRate,    ifnull(p.currencyCode,'') as currencyCode,    p.paymentTerms,    customerRefNo,    totalBeforeDiscount,    discount,    ifnull(freight,0) as freight,    tax,    salesPerson,    totalPaymentDue,    totalPaymentDue as amountBalance " & _
                "From invoiceh p " & _
                "Left Join customer V on p.customercode = V.code " & _
                "Where p.transno='" & Trim(transNoSql) & "'"
        oRS = oBase.GetSQLQuery(Query, Session("dbName"))
        ' Exit For means only the first header row is used. If none matches, the controls keep
        ' their current values.
        For Each dR In oRS.Rows
            ' The remarks are overwritten, not appended, and use the unescaped invoice number.
            txtRemarks.Text = "Based From: " & transNo
            ' Dates are shown as MM/dd/yyyy text.
            txtDeliveryDate.Text = Format(CDate(dR("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(dR("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = dR("customercode")
            txtCustomerName.Text = dR("customername")
            txtCustomerRefNo.Text = dR("customerRefNo").ToString()
            ' FormatNumber with 2 rounds to two decimals, so 1234.567 shows as 1,234.57 under a
            ' culture with comma grouping.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(dR("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(dR("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(dR("freight")), 2)
            ' Tax is shown as stored, without the two-decimal formatting used for the other
            ' totals.
            txtTax.Text = dR("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(dR("totalPaymentDue")), 2)
            ' These selections expect the invoice's payment term, currency and document type to
            ' exist as items in each list.
            cboPaymentTerms.SelectedValue = dR("paymentTerms")
            cboCurrency.SelectedValue = dR("currencyCode")
            txtExchangeRate.Text = FormatPrice(CDbl(dR("exchangeRate")))
            cboDocType.SelectedValue = dR("docType")
            Exit For
        Next

        ' SaveSession runs before the redirect because Response.Redirect(url) ends the current
        ' response, and no code after it runs.
        SaveSession()
        ' Redirecting to the page's own address makes the browser request it again, so the
        ' inserted memo lines are read on a fresh request.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

End Class
