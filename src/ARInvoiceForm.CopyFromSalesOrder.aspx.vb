' When a sales order is picked in the copy-from grid, its open lines are copied into invoicel as
' invoice lines and its header values fill the invoice form. The handler reads the selected
' order's transno from the grid row and queries salesOrderl for lines with quantity still open. It
' inserts one invoicel row per line, then queries salesOrderh joined to customer and writes the
' results into the form's text boxes, drop-down lists and custom-field controls in pnlUDF. The
' custom-field column list built from CustomFields is what makes the U_ columns available to that
' header query. SaveSession runs before the page redirects to its own URL.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Raised by gvCopyFromSO when a row is selected. Cell 0 of the selected row must hold the
    ''' order's transno, since every query and the basedTransNo value are keyed on that text.
    ''' </summary>
    Protected Sub OnSelectedCopyFromSOIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFromSO.SelectedIndexChanged


        Dim strSQL As String = ""
        Dim dbHelper As New BasePage
        Dim dt As DataTable
        Dim dt1 As DataTable
        Dim dtUDF As DataTable
        dt = New DataTable
        dt1 = New DataTable
        dtUDF = New DataTable

        ' Each custom-field row supplies aliasID, dataType and validationType. aliasID names both
        ' the U_ column on salesOrderh and the control in pnlUDF that shows it.
        dtUDF = CustomFields(g_TableName)
        Dim strFields As String = ""
        For Each dr As DataRow In dtUDF.Rows
            If Trim(strFields) = "" Then
                ' Every entry ends with a comma, e.g. aliases X and Y give "ifnull(U_X,'') as
                ' U_X,ifnull(U_Y,'') as U_Y,". The header select places strFields just before
                ' "totalPaymentDue as amountBalance", which absorbs the last comma. With no custom
                ' fields strFields stays empty and the select remains valid. ifnull turns a NULL
                ' custom value into empty text.
                strFields = "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            Else
                strFields = strFields & "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
            End If
        Next

        'INSERT ITEMS 
        Dim transno As String = gvCopyFromSO.SelectedRow.Cells(0).Text

        ' Only lines with openqty above zero are read, oldest first by dtAdded. Tax and both line
        ' totals are prorated to the open quantity: a line with qty 10, openqty 4 and taxAmount 12
        ' yields 12 * 4 / 10 = 4.8. transno has backslashes and single quotes doubled so it stays
        ' inside the quoted MySQL literal. The Left Outer Join keeps lines whose item code has no
        ' Item row; their itemnm is then NULL, which the insert prefixes with "" before trimming.
        strSQL = "select p.itemcd, " &
                    "   p.itemcd, " &
                    "   i.itmnme as itemnm, " &
                    "   p.openqty, " &
                    "   p.uomCode, " &
                    "   p.unitprice, " &
                    "   p.currencyCode, " &
                    "   p.exchangeRate, " &
                    "   p.qty, " &
                    "   p.solID, " &
                    "   p.lnstatus, " &
                    "   p.wrhse, " &
                    "   p.UoMCode, " &
                    "   p.discount, " &
                    "   p.discountamount, " &
                    "   p.WarrntTmpl, " &
                    "   p.inventoryUOM, " &
                    "   p.ItemsPerUnit, " &
                    "   p.taxCode, " &
                    "   p.taxAmount * p.openqty / p.qty as taxAmount, " &
                    "   p.lineTotalLocal * p.openqty / p.qty as lineTotalLocal, " &
                    "   p.lineCurrency, " &
                    "   p.lineTotalForeign * p.openqty / p.qty as lineTotalForeign, " &
                    "   ifnull(i.isSalesBom,0) as isSalesBom, " &
                    "   ifnull(p.bomID,0) as bomID, " &
                    "   ifnull(p.bomClass,'') as bomClass, " &
                    "   ifnull(p.vatinc,'N') as vatinc, " &
                    "   ifnull(ocrCode,'') as ocrCode, " &
                    "   ifnull(ocrCode2,'') as ocrCode2, " &
                    "   ifnull(ocrCode3,'') as ocrCode3, " &
                    "   ifnull(ocrCode4,'') as ocrCode4, " &
                    "   ifnull(ocrCode5,'') as ocrCode5 " &
                    "From salesOrderl p " &
                    "Left Outer Join Item I on p.itemcd = I.itmcode " &
                    "where p.transno='" & Replace(Replace(transno, "\", "\\"), "'", "''") & "' and p.openqty > 0 " &
                    "Order by p.dtAdded "

        ' Result rows carry the computed taxAmount, lineTotalLocal and lineTotalForeign aliases
        ' that the insert reads in place of the order line's full amounts.
        dt = dbHelper.GetSQLQuery(strSQL, Session("dbName"))

        ' If the order has no open lines the loop inserts nothing, and the header is still loaded
        ' into the form.
        For Each dr As DataRow In dt.Rows

            ' Each invoice line takes openqty as its qty, so only the quantity still open on the
            ' order is invoiced, and its tax and line totals are the order line's scaled to that
            ' quantity. basedFrom 'SO', basedTransNo and basedLineID (the order's solID)
            ' link the line back to its source order line.
            strSQL = "Insert Into invoicel " &
                                       "( transno,    " &
                                       " brcode,    " &
                                       " usercd,    " &
                                       " serno,     " &
                                       " itemcd,    " &
                                       " itemnm,    " &
                                       " unitprice,  " &
                                       " currencyCode,  " &
                                       " exchangeRate,  " &
                                       " qty,      " &
                                       " lnstatus,    " &
                                       " wrhse,    " &
                                       " UoMCode,    " &
                                       " discount,    " &
                                       " discountamount,    " &
                                       " WarrntTmpl,    " &
                                       " inventoryUOM,  " &
                                       " ItemsPerUnit,  " &
                                       " taxCode,  " &
                                       " taxAmount,  " &
                                       " lineTotalLocal,  " &
                                       " lineCurrency,  " &
                                       " lineTotalForeign,  " &
                                       " basedFrom,  " &
                                       " basedTransNo,  " &
                                       " basedLineID,  " &
                                       " bomID,  " &
                                       " bomClass,  " &
                                       " vatinc,  " &
                                       " ocrCode,  " &
                                       " ocrCode2,  " &
                                       " ocrCode3,  " &
                                       " ocrCode4,  " &
                                       " ocrCode5  " &
                                       ") Values ( " &
                                       "  '',  '" & Session("brcode") & "', " &
                                       " '" & Session("usercd") & "', " &
                                       " '" & MySqlHelper.EscapeString(Trim(dr.Item("itemcd"))) & "', " &
                                       " '" & MySqlHelper.EscapeString(Trim(dr.Item("itemcd"))) & "', " &
                                       " '" & MySqlHelper.EscapeString(Trim("" & dr.Item("itemnm"))) & "', " &
                                       " '" & CDbl(dr.Item("unitprice")) & "', " &
                                       " '" & SqlText(dr.Item("currencyCode")) & "', " &
                                       " '" & CDbl(dr.Item("exchangeRate")) & "', " &
                                       " '" & CDbl(dr.Item("openqty")) & "', " &
                                       " '', " &
                                       " '" & SqlText(dr.Item("wrhse")) & "', " &
                                       " '" & SqlText(dr.Item("UoMCode")) & "', " &
                                       " '" & SqlText(dr.Item("discount")) & "', " &
                                       " '" & SqlText(dr.Item("discountamount")) & "', " &
                                       " '" & SqlText(dr.Item("WarrntTmpl")) & "', " &
                                       " '" & SqlText(dr.Item("inventoryUOM")) & "', " &
                                       " '" & SqlText(dr.Item("ItemsPerUnit")) & "', " &
                                       " '" & SqlText(dr.Item("taxCode")) & "', " &
                                       " '" & SqlText(dr.Item("taxAmount")) & "', " &
                                       " '" & SqlText(dr.Item("lineTotalLocal")) & "', " &
                                       " '" & SqlText(dr.Item("lineCurrency")) & "', " &
                                       " '" & SqlText(dr.Item("lineTotalForeign")) & "', " &
                                       " 'SO', " &
                                       " '" & Replace(Replace(transno, "\", "\\"), "'", "''") & "', " &
                                       " '" & SqlText(dr.Item("solID")) & "', " &
                                       " '" & SqlText(dr.Item("bomID")) & "', " &
                                       " '" & SqlText(dr.Item("bomClass")) & "', " &
                                       " '" & SqlText(dr.Item("vatinc")) & "', " &
                                       " '" & SqlText(dr.Item("ocrCode")) & "', " &
                                       " '" & SqlText(dr.Item("ocrCode2")) & "', " &
                                       " '" & SqlText(dr.Item("ocrCode3")) & "', " &
                                       " '" & SqlText(dr.Item("ocrCode4")) & "', " &
                                       " '" & SqlText(dr.Item("ocrCode5")) & "' " &
                                       " ) "

            ' Each line is written by its own RunSQL call inside the loop, so all lines are stored
            ' before the header query runs. Values go in as quoted text, escaped by
            ' MySqlHelper.EscapeString or SqlText, while numeric columns read with CDbl are
            ' inserted unescaped.
            dbHelper.RunSQL(strSQL, Session("dbName"))

        Next

        ' Returns the order header with the customer name from the customer table, which is empty
        ' when no customer matches. Through strFields it also returns one U_ column per custom
        ' field. amountBalance starts equal to totalPaymentDue.
        strSQL = "select " &
                "   transno, " &
                "   brcode, " &
                "   status, " &
                "   transDate, " &
                "   remarks, " &
                "   deliveryDate, " &
                "   docType, " &
                "   documentDate, " &
                "   customercode, " &
                "   ifnull(v.customername,'') as customername, " &
                "   ifnull(p.exchangeRate,'0') as exchangeRate, " &
                "   ifnull(p.currencyCode,'') as currencyCode, " &
                "   p.paymentTerms, " &
                "   customerRefNo, " &
                "   totalBeforeDiscount, " &
                "   discount, " &
                "   freight, " &
                "   tax, " &
                "   salesPerson, " &
                "   totalPaymentDue, " & strFields &
                "   totalPaymentDue as amountBalance " &
                "From salesOrderh p " &
                "Left Join customer V on p.customercode = V.code " &
                "Where p.transno='" & Trim(Replace(Replace(transno, "\", "\\"), "'", "''")) & "'"

        dt1 = dbHelper.GetSQLQuery(strSQL, Session("dbName"))
        ' If no header row matches, the form is left unchanged even though the lines were already
        ' inserted.
        For Each dr1 As DataRow In dt1.Rows

            ' Remarks are replaced with a pointer to the source order instead of the header's own
            ' remarks value.
            txtRemarks.Text = "Based From: " & transno
            ' Dates are written in MM/dd/yyyy form. A NULL deliveryDate or documentDate makes
            ' CDate throw.
            txtDeliveryDate.Text = Format(CDate(dr1.Item("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(dr1.Item("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = dr1.Item("customercode")
            txtCustomerName.Text = dr1.Item("customername")
            txtCustomerRefNo.Text = dr1.Item("customerRefNo").ToString()
            ' FormatNumber with 2 rounds to two decimals with digit grouping, e.g. 1234.567
            ' becomes "1,234.57" under a culture that groups with commas.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(dr1.Item("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(dr1.Item("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(dr1.Item("freight")), 2)
            ' tax is copied as stored, without the two-decimal formatting applied to the other
            ' totals.
            txtTax.Text = dr1.Item("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(dr1.Item("totalPaymentDue")), 2)
            ' The drop-down lists are set by value, so paymentTerms, currencyCode and docType must
            ' match items already loaded in those lists.
            cboPaymentTerms.SelectedValue = dr1.Item("paymentTerms")
            cboCurrency.SelectedValue = dr1.Item("currencyCode")
            txtExchangeRate.Text = FormatPrice(CDbl(dr1.Item("exchangeRate")))
            cboDocType.SelectedValue = dr1.Item("docType")


            For Each dr As DataRow In dtUDF.Rows
                If Trim(strFields) = "" Then
                    strFields = "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
                Else
                    strFields = strFields & "ifnull(U_" & dr("aliasID") & ",'') as U_" & dr("aliasID") & ","
                End If
                ' Each field's value comes from the header column U_ plus aliasID. validationType
                ' "N" writes it to the TextBox txtU_ plus aliasID, and "V" selects it in the
                ' DropDownList cboU_ plus aliasID; both controls are looked up in pnlUDF. Any
                ' other dataType or validationType leaves its control untouched.
                If dr.Item("dataType") = "A" Then
                    Select Case dr.Item("validationType")
                        Case "N"
                            CType(pnlUDF.FindControl("txtU_" & dr.Item("aliasID")), TextBox).Text = _
                                dr1.Item("U_" & dr.Item("aliasID"))
                        Case "V"
                            CType(pnlUDF.FindControl("cboU_" & dr.Item("aliasID")), DropDownList).SelectedValue = _
                               dr1.Item("U_" & dr.Item("aliasID"))
                    End Select
                ElseIf dr.Item("dataType") = "N" Then
                    Select Case dr.Item("validationType")
                        Case "N"
                            ' For dataType "N", the value is converted with CDbl. An ifnull
                            ' default of '' is left as empty text, since that conversion would throw.
                            CType(pnlUDF.FindControl("txtU_" & dr.Item("aliasID")), TextBox).Text = _
                                If(("" & dr1.Item("U_" & dr.Item("aliasID"))) = "", "", CStr(DisplayPrice(CDbl(dr1.Item("U_" & dr.Item("aliasID"))))))
                        Case "V"
                            CType(pnlUDF.FindControl("cboU_" & dr.Item("aliasID")), DropDownList).SelectedValue = _
                               dr1.Item("U_" & dr.Item("aliasID"))
                    End Select
                End If
            Next

            ' Only the first header row is applied to the form.
            Exit For

        Next

        ' Runs before the redirect below, which ends this response and starts a new request for
        ' the page, so the values set on controls here are not posted back on their own.
        SaveSession()


        ' Redirecting to the same absolute URL turns the postback into a fresh GET of this page.
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    ''' <summary>
    ''' The enclosing #If False is never true, so this function is not compiled. Its body turns the
    ''' value into text with "" &amp; and escapes it with MySqlHelper.EscapeString for use inside a
    ''' quoted SQL literal.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        Return MySqlHelper.EscapeString("" & value)
    End Function
#End If


End Class
