Imports QCore
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Drawing.Color


Partial Class APCreditMemoForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Copies the selected invoice's open lines into credit memo lines as the current user's
    ''' unsaved draft, fills the header fields from the invoice, then reloads the page so the new
    ''' lines show.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim sSQL As String = ""
        Dim o As New BasePage
        Dim dt As New DataTable
        Dim dt_Base As New DataTable


        ' Column 0 of the selected gvCopyFrom row holds the invoice transno that is used as the
        ' source key.
        Dim sTransNo As String = gvCopyFrom.SelectedRow.Cells(0).Text

        ' Only lines with openqty above zero are read, in the order they were added. ifnull gives
        ' defaults for the BOM, withholding tax, VAT and ocrCode columns, so the insert below
        ' never gets DBNull for them.
        sSQL = "select p.itemcd, " & _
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
               "       p.ID, " & _
               "       p.UoMCode, " & _
               "       p.discount, " & _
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
               "From apinvoicel p " & _
               "Left Join Item I on p.itemcd = I.itmcode " & _
               "where p.transno='" & Replace(sTransNo, "'", "''") & "' and p.openqty > 0 " & _
               "Order by p.dtAdded "
        dt_Base = o.GetSQLQuery(sSQL, Session("dbName"))

        ' Each inserted line gets an empty transno and lnstatus plus the session branch and user.
        ' That combination is how draft lines are found again, as in the draft query of
        ' Show_Hide_ChildGrid.
        For Each row In dt_Base.Rows
            ' serno and itemcd both get the item code. The new qty is the invoice's openqty, not
            ' its qty, so an invoice line of 10 with 4 still open becomes a memo line of 4.
            ' basedFrom 'A/P INVOICE', basedTransNo and basedLineID (the invoice line ID) link the
            ' memo line back to its source.
            sSQL = "Insert Into apcreditmemol ( " & _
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
                    " ocrCode5 " & _
                    " ) Values ( " & _
                        " '', " & _
                        " '" & QuoteText(Session("brcode")) & "', " & _
                        " '" & QuoteText(Session("usercd")) & "', " & _
                        " '" & QuoteText(Trim(row.Item("itemcd"))) & "', " & _
                        " '" & QuoteText(Trim(row.Item("itemcd"))) & "', " & _
                        " '" & QuoteText(Trim(row.Item("itemnm"))) & "', " & _
                        " '" & CDbl(row.Item("unitprice")) & "', " & _
                        " '" & QuoteText(row.Item("currencyCode")) & "', " & _
                         " '" & CDbl(row.Item("exchangeRate")) & "', " & _
                         " '" & CDbl(row.Item("openqty")) & "', " & _
                         " '', " & _
                         " '" & QuoteText(row.Item("wrhse")) & "', " & _
                         " '" & QuoteText(row.Item("UoMCode")) & "', " & _
                         " '" & QuoteText(row.Item("discount")) & "', " & _
                         " '" & QuoteText(row.Item("inventoryUOM")) & "', " & _
                         " '" & QuoteText(row.Item("ItemsPerUnit")) & "', " & _
                         " '" & QuoteText(row.Item("taxCode")) & "', " & _
                         " '" & QuoteText(row.Item("taxAmount")) & "', " & _
                         " '" & QuoteText(row.Item("lineTotalLocal")) & "', " & _
                         " '" & QuoteText(row.Item("lineCurrency")) & "', " & _
                         " '" & QuoteText(row.Item("lineTotalForeign")) & "', " & _
                         " 'A/P INVOICE', " & _
                        " '" & Replace(sTransNo, "'", "''") & "', " & _
                         " '" & QuoteText(row.Item("ID")) & "', " & _
                         " '" & QuoteText(row.Item("bomID")) & "', " & _
                         " '" & QuoteText(row.Item("bomClass")) & "', " & _
                         " '" & QuoteText(row.Item("wTax")) & "', " & _
                         " '" & QuoteText(row.Item("WtaxAmount")) & "', " & _
                         " '" & QuoteText(row.Item("vatinc")) & "', " & _
                         " '" & QuoteText(row.Item("ocrCode")) & "', " & _
                         " '" & QuoteText(row.Item("ocrCode2")) & "', " & _
                         " '" & QuoteText(row.Item("ocrCode3")) & "', " & _
                         " '" & QuoteText(row.Item("ocrCode4")) & "', " & _
                         " '" & QuoteText(row.Item("ocrCode5")) & "' " & _
                         " ) "

            ' Each line is written by its own statement. No new line ID is read back, so no
            ' serials are copied here, unlike the goods return copy.
            o.RunSQL(sSQL, Session("dbName"))
        Next

        'put info to form - transaction
        sSQL = "select    transno,    brcode,    status,    transDate,    remarks,    deliveryDate,    docType,    " & _
               "documentDate,    vendorcode,    ifnull(v.vendorname,'') as vendorname,    ifnull(p.exchangeRate,'0') as exchangeRate,    " & _
               "ifnull(p.currencyCode,'') as currencyCode,    p.paymentTerms,    vendorRefNo,    totalBeforeDiscount,    " & _
               "discount,    ifnull(freight,0) as freight,    tax,    salesPerson,    totalPaymentDue,    totalPaymentDue as amountBalance " & _
               "From apinvoiceh p Left Join vendor V on p.vendorcode = V.code " & _
               "Where p.transno='" & Replace(Trim(sTransNo), "'", "''") & "'"

        ' The header query reads the same transno, trimmed, and also adds the vendor name through
        ' a left join.
        dt = o.GetSQLQuery(sSQL, Session("dbName"))
        ' Only the first header row is used because of Exit For. If the invoice has no header row,
        ' the form fields keep their current values.
        For Each row In dt.Rows
            ' Any earlier remarks are replaced by a reference to the source invoice.
            txtRemarks.Text = "Based From: " & sTransNo
            ' CDate needs a date in deliveryDate and documentDate. Both are shown as two-digit
            ' month, two-digit day and four-digit year.
            txtDeliveryDate.Text = Format(CDate(row.Item("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(row.Item("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = row.Item("vendorcode")
            txtVendorName.Text = row.Item("vendorname")
            txtVendorRefNo.Text = row.Item("vendorRefNo")
            ' FormatNumber rounds to two decimals and groups thousands by the current culture. For
            ' example, 1234.5 shows as "1,234.50".
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(row.Item("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(row.Item("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(row.Item("freight")), 2)
            ' Tax is copied as stored, without number formatting.
            txtTax.Text = row.Item("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(row.Item("totalPaymentDue")), 2)
            ' Each SelectedValue must be an item of its list, otherwise the DropDownList throws.
            cboPaymentTerms.SelectedValue = row.Item("paymentTerms")
            cboCurrency.SelectedValue = row.Item("currencyCode")
            txtExchangeRate.Text = FormatPrice(row.Item("exchangeRate"))
            cboDocType.SelectedValue = row.Item("docType")
            Exit For
        Next

        ' The session is saved before the redirect because Response.Redirect ends the request. The
        ' new GET then rebuilds the page with the draft lines.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    ''' <summary>
    ''' Opens the serial/batch popup for the clicked gvList line, loading that line's values into
    ''' the popup fields first.
    ''' </summary>
    Protected Sub gvList_OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim sItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim txtdescs As TextBox = TryCast(gvList.SelectedRow.Cells(0).FindControl("txtDescription"), TextBox)
        Dim txtQty As TextBox = TryCast(gvList.SelectedRow.Cells(0).FindControl("txtItemQty"), TextBox)
        Dim itemdesc As String = txtdescs.Text
        ' The upper-cased text of cell 19 decides the check below. "NONE" means the item is not
        ' managed by serial or batch, so only a message is shown.
        Dim sTaxCode As String = UCase(gvList.SelectedRow.Cells(19).Text)

        Dim labels As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblID"), Label)
        Dim lblItemsPerUnit As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblItemsPerUnit"), Label)
        Dim txtUOM As TextBox = TryCast(gvList.SelectedRow.Cells(0).FindControl("txtUOM"), TextBox)
        Dim sLineID As String = labels.Text
        Dim sItemsPerUnit As String = lblItemsPerUnit.Text
        Dim sUOMPop As String = txtUOM.Text
        ' lblWrhse is searched in the whole row rather than in cell 0. Its text is upper-cased
        ' before use.
        Dim sWrhse As String = UCase(CType(gvList.SelectedRow.FindControl("lblWrhse"), Label).Text)

        If sTaxCode = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If
        txtItemCodePop.Text = sItemCode
        txtItemNamePop.Text = itemdesc
        ' txtItemQty must hold a number, because CDbl throws on empty or non-numeric text.
        txtItemQtyPop.Text = DisplayQty(CDbl(txtQty.Text))
        txtItemLineID.Text = sLineID
        txtItemsPerUnitPop.Text = DisplayQty(sItemsPerUnit)


        lblUOMPop.Text = sUOMPop
        lblUoMSelected.Text = sUOMPop

        ' Clears any status message left from an earlier popup.
        lblSerialPopStat.Text = ""

        ' Session transNo is passed as is. An empty value stands for a memo not yet saved.
        PopulateSerialAndBatches(sItemCode, Session("transNo"), sTaxCode, sLineID, sWrhse)

        ' The registered script calls ShowSerialPop on the client once the postback response
        ' loads, which reopens the popup.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)

    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string. Backslashes are doubled for
    ''' MySQL and single quotes are doubled for the literal, so a\b'c becomes a\\b''c.
    ''' </summary>
    Private Shared Function QuoteText(ByVal value As Object) As String
        Return Replace(Replace(Convert.ToString(value), "\", "\\"), "'", "''")
    End Function

End Class
