' When a sales order is picked in the copy-from grid, its open lines are copied into the
' downpayment invoice line table, and its header is read back to fill the form and the custom
' field controls. The rows from CustomFields(g_TableName) drive both the extra header columns that
' are selected and the controls that get filled. Every value is built into SQL text through
' SqlLiteral. The lines are inserted before the header is read, and the handler ends by saving
' session state and redirecting to the same URL.
Imports System.Net.Mail
Imports QID.DataAccess
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Printing


Partial Public Class ARDownpaymentInvoiceForm : Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on selection in gvCopyFrom, so SelectedRow is set when it starts.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim strSQL As String = ""
        Dim clsS As New BasePage
        Dim HTable, BTable As New DataTable
        Dim BindTable As New DataTable
        Dim udfQuery As String = ""
        Dim basedTransNo As String

        ' Each row gives aliasID, dataType and validationType for one custom field, and all three
        ' are read further down.
        BindTable = CustomFields(g_TableName)

        udfQuery = ""
        ' Each alias adds "ifnull(U_x,'') as U_x," with a trailing comma. For aliases Color and
        ' Size the text is "ifnull(U_Color,'') as U_Color,ifnull(U_Size,'') as U_Size,". With no
        ' rows it stays empty and the header select list is unchanged.
        For Each r In BindTable.Rows
            If Trim(udfQuery) = "" Then
                udfQuery = "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            Else
                udfQuery = udfQuery & "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            End If
        Next

        ' Cell 0 holds the sales order transaction number. It is used untrimmed in the line query
        ' and trimmed in the header query.
        basedTransNo = gvCopyFrom.SelectedRow.Cells(0).Text

        ' Only lines with openqty > 0 are copied, ordered by dtAdded so the inserted lines keep
        ' the order's sequence. The ifnull defaults turn missing BOM, VAT and cost-centre values
        ' into 0, '' or 'N' before they are inserted.
        strSQL = "select p.itemcd, " _
               & "       p.itemcd, " _
               & "       p.itemnm, " _
               & "       p.openqty, " _
               & "       p.uomCode, " _
               & "       p.unitprice, " _
               & "       p.currencyCode, " _
               & "       p.exchangeRate, " _
               & "       p.qty, " _
               & "       p.lnstatus, " _
               & "       p.wrhse, " _
               & "       p.UoMCode, " _
               & "       p.discount, " _
               & "       p.inventoryUOM, " _
               & "       p.ItemsPerUnit, " _
               & "       p.taxCode, " _
               & "       p.taxAmount, " _
               & "       p.lineTotalLocal, " _
               & "       p.lineCurrency, " _
               & "       p.lineTotalForeign, " _
               & "       ifnull(i.isSalesBom,0) as isSalesBom, " _
               & "       ifnull(p.bomID,0) as bomID, " _
               & "       ifnull(p.bomClass,'') as bomClass, " _
               & "       ifnull(p.vatinc,'N') as vatinc, " _
               & "       ifnull(ocrCode,'') as ocrCode, " _
               & "       ifnull(ocrCode2,'') as ocrCode2, " _
               & "       ifnull(ocrCode3,'') as ocrCode3, " _
               & "       ifnull(ocrCode4,'') as ocrCode4, " _
               & "       ifnull(ocrCode5,'') as ocrCode5, " _
               & "       IFNULL(p.discountAmount, 0) AS discountAmount " _
               & "From salesOrderl p Left Join Item I on p.itemcd = I.itmcode " _
               & "where p.transno='" & SqlLiteral(basedTransNo) & "' and p.openqty > 0 " _
               & "Order by p.dtAdded "

        BTable = clsS.GetSQLQuery(strSQL, Session("dbName"))

        ' One insert runs per open line. Each line gets an empty transno and lnstatus, the item
        ' code as serno, and 'SO' plus the order number as its basedFrom and basedTransNo link.
        ' Numeric fields converted with CDbl are still written inside quotes.
        For Each r In BTable.Rows
            strSQL = "Insert Into ardownpaymentinvoicel (" _
                   & " transno, " _
                   & " brcode, " _
                   & " usercd, " _
                   & " serno, " _
                   & " itemcd, " _
                   & " itemnm, " _
                   & " unitprice, " _
                   & " currencyCode, " _
                   & " exchangeRate, " _
                   & " qty, " _
                   & " openQty, " _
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
                   & " bomID, " _
                   & " bomClass, " _
                   & " vatinc, " _
                   & " ocrCode, " _
                   & " ocrCode2, " _
                   & " ocrCode3, " _
                   & " ocrCode4, " _
                   & " ocrCode5, " _
                   & " discountAmount  " _
                   & ") Values (  " _
                   & " '', " _
                   & " '" & SqlLiteral(Session("brcode")) & "', " _
                   & " '" & SqlLiteral(Session("usercd")) & "', " _
                   & " '" & SqlLiteral(Trim(r("itemcd"))) & "', " _
                   & " '" & SqlLiteral(Trim(r("itemcd"))) & "', " _
                   & " '" & SqlLiteral(Trim(r("itemnm"))) & "', " _
                   & " '" & CDbl(r("unitprice")) & "', " _
                   & " '" & SqlLiteral(r("currencyCode")) & "', " _
                   & " '" & CDbl(r("exchangeRate")) & "', " _
                   & " '" & CDbl(r("qty")) & "', " _
                   & " '" & CDbl(r("openQty")) & "', " _
                   & " '', " _
                   & " '" & SqlLiteral(r("wrhse")) & "', " _
                   & " '" & SqlLiteral(r("UoMCode")) & "', " _
                   & " '" & SqlLiteral(r("discount")) & "', " _
                   & " '" & SqlLiteral(r("inventoryUOM")) & "', " _
                   & " '" & SqlLiteral(r("ItemsPerUnit")) & "', " _
                   & " '" & SqlLiteral(r("taxCode")) & "', " _
                   & " '" & SqlLiteral(r("taxAmount")) & "', " _
                   & " '" & SqlLiteral(r("lineTotalLocal")) & "', " _
                   & " '" & SqlLiteral(r("lineCurrency")) & "', " _
                   & " '" & SqlLiteral(r("lineTotalForeign")) & "', " _
                   & " 'SO', " _
                   & " '" & SqlLiteral(basedTransNo) & "', " _
                   & " '" & SqlLiteral(r("bomID")) & "', " _
                   & " '" & SqlLiteral(r("bomClass")) & "', " _
                   & " '" & SqlLiteral(r("vatinc")) & "', " _
                   & " '" & SqlLiteral(r("ocrCode")) & "', " _
                   & " '" & SqlLiteral(r("ocrCode2")) & "', " _
                   & " '" & SqlLiteral(r("ocrCode3")) & "', " _
                   & " '" & SqlLiteral(r("ocrCode4")) & "', " _
                   & " '" & SqlLiteral(r("ocrCode5")) & "', " _
                   & " " & r("discountAmount") & " " _
                   & " ) "

            ' Each line is its own statement, so the lines are written one at a time in the loop's
            ' order.
            clsS.RunSQL(strSQL, Session("dbName"))
        Next

        ' udfQuery is placed just before "tax," because its trailing comma must be followed by
        ' another column. When there are no custom fields, freight is followed directly by tax.
        strSQL = "select " _
               & "   transno, " _
               & "   brcode, " _
               & "   status, " _
               & "   transDate, " _
               & "   remarks, " _
               & "   deliveryDate, " _
               & "   docType, " _
               & "   documentDate, " _
               & "   customercode, " _
               & "   ifnull(v.customername,'') as customername, " _
               & "   ifnull(p.exchangeRate,'0') as exchangeRate, " _
               & "   ifnull(p.currencyCode,'') as currencyCode, " _
               & "   p.paymentTerms, " _
               & "   customerRefNo, " _
               & "   totalBeforeDiscount, " _
               & "   discount, " _
               & "   freight, " _
               & udfQuery _
               & "   tax, " _
               & "   salesPerson, " _
               & "   totalPaymentDue, " _
               & "   totalPaymentDue as amountBalance, " _
               & "   shipToAddress, " _
               & "   billToAddress " _
               & "From salesOrderh p Left Join customer V on p.customercode = V.code Where p.transno='" & SqlLiteral(Trim(basedTransNo)) & "'"

        HTable = clsS.GetSQLQuery(strSQL, Session("dbName"))
        ' Only the first header row fills the form, because of the Exit For below. If no header
        ' row matches, the controls keep their current values.
        For Each r In HTable.Rows
            txtRemarks.Text = "Based From: " & basedTransNo
            ' Dates are shown as MM/dd/yyyy and money totals to 2 decimals. Tax is assigned as
            ' stored.
            txtDeliveryDate.Text = Format(CDate(r("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(r("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = r("customercode")
            txtCustomerName.Text = r("customername")
            txtCustomerRefNo.Text = r("customerRefNo").ToString()

            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(r("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(r("freight")), 2)
            txtTax.Text = r("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(r("totalPaymentDue")), 2)

            cboPaymentTerms.SelectedValue = r("paymentTerms")
            cboCurrency.SelectedValue = r("currencyCode")
            ' The exchange rate falls back to '0' through ifnull and is passed through
            ' FormatPrice.
            txtExchangeRate.Text = FormatPrice(r("exchangeRate"))
            cboDocType.SelectedValue = r("docType")
            cboShipTo.SelectedValue = r("shipToAddress")
            cboBillTo.SelectedValue = r("billToAddress")

            For Each t In BindTable.Rows
                If Trim(udfQuery) = "" Then
                    udfQuery = "ifnull(U_" & t("aliasID") & ",'') as U_" & t("aliasID") & ","
                Else
                    udfQuery = udfQuery & "ifnull(U_" & t("aliasID") & ",'') as U_" & t("aliasID") & ","
                End If


                ' Text fields (dataType "A") and numeric fields ("N") pick their control from
                ' validationType. "N" targets the textbox txtU_alias and "V" targets the dropdown
                ' cboU_alias. Any other combination fills nothing.
                If t("dataType") = "A" Then
                    Select Case t("validationType")
                        Case "N"
                            Dim txtUDF As TextBox = pnlUDF.FindControl("txtU_" & t("aliasID"))
                            txtUDF.Text = r("U_" & t("aliasID"))
                            ' Only text-type free-entry fields are also copied into Session under
                            ' the control's ID.
                            Session.Item("txtU_" & t("aliasID")) = r("U_" & t("aliasID"))
                        Case "V"
                            Dim txtUDF As DropDownList = pnlUDF.FindControl("cboU_" & t("aliasID"))
                            txtUDF.SelectedValue = r("U_" & t("aliasID"))
                    End Select
                ElseIf t("dataType") = "N" Then
                    Select Case t("validationType")
                        Case "N"
                            Dim txtUDF As TextBox = pnlUDF.FindControl("txtU_" & t("aliasID"))
                            ' Numeric free-entry values go through DisplayPrice. Dropdowns take
                            ' the raw value.
                            txtUDF.Text = DisplayPrice(r("U_" & t("aliasID")))
                        Case "V"
                            Dim txtUDF As DropDownList = pnlUDF.FindControl("cboU_" & t("aliasID"))
                            txtUDF.SelectedValue = r("U_" & t("aliasID"))
                    End Select
                End If
            Next

            ' Stops after the first header row.
            Exit For
        Next


        ' The redirect issues a fresh GET of the same URL, so the values just set are not posted
        ' back. SaveSession runs first, before the response ends.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Makes a value safe to place inside single quotes. Convert.ToString turns Nothing and DBNull
    ''' into an empty string. Backslashes are doubled first, then quotes, so O'Brien\ becomes
    ''' O''Brien\\.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("\", "\\").Replace("'", "''")
    End Function

End Class
