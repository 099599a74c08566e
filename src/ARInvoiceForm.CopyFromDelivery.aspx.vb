' Copies a selected delivery into the invoice being entered, running when a row is picked in the
' copy-from grid. Each delivery line with open quantity becomes an invoice line with an empty
' transno, and its serial rows are duplicated and linked to the new line's generated ID. The
' delivery header then fills the customer, totals, dropdown and user-defined field controls.
' Session state is saved and the page redirects to its own URL. EscapeSqlValue escapes each value
' before it is placed between quotes in the SQL text.
Imports System.Math
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Steps run in a fixed order: lines and serials are inserted first, then the header fills the
    ''' controls, then SaveSession runs, and the redirect comes last.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged

        Dim strSQL As String = ""
        Dim objBasePage As New BasePage
        Dim dtHeader As New DataTable
        Dim dtLine As New DataTable

        Dim dtUDF As DataTable = New DataTable
        ' The rows returned here drive two steps: the extra header columns selected below, and the
        ' later mapping of aliasID, dataType and validationType onto the controls in pnlUDF.
        dtUDF = CustomFields(g_TableName)

        Dim strUDF As String = ""
        ' Builds the column list for the header query, with each entry ending in a comma because
        ' it is spliced in before totalPaymentDue. For aliases A1 and B2 the result is
        ' "ifnull(U_A1,'') as U_A1,ifnull(U_B2,'') as U_B2,". With no custom fields it stays empty
        ' and the query still parses.
        For Each drUDF In dtUDF.Rows
            If Trim(strUDF) = "" Then
                strUDF = "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
            Else
                strUDF = strUDF & "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
            End If
        Next


        ' The transaction number is read by column index, so reordering gvCopyFrom's columns
        ' changes which value drives every query below.
        Dim strTransno As String = gvCopyFrom.SelectedRow.Cells(2).Text


        ' Only lines with openqty above zero are copied, ordered by dtAdded so the invoice keeps
        ' the delivery's line order. The left join keeps lines whose item is missing, and itemnm
        ' is then null, which is why it goes through Convert.ToString before Trim.
        strSQL = "select p.itemcd, " & _
                 "       p.itemcd, " & _
                 "       i.itmnme as itemnm, " & _
                 "       p.openqty, " & _
                 "       p.uomCode, " & _
                 "       p.unitprice, " & _
                 "       p.currencyCode, " & _
                 "       p.exchangeRate, " & _
                 "       p.qty, " & _
                 "       p.dellID, " & _
                 "       p.lnstatus, " & _
                 "       p.wrhse, " & _
                 "       p.UoMCode, " & _
                 "       p.discount, " & _
                 "       p.discountamount, " & _
                 "       p.WarrntTmpl, " & _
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
                 "       ifnull(p.vatinc,'N') as vatinc, " & _
                 "       ifnull(ocrCode,'') as ocrCode, " & _
                 "       ifnull(ocrCode2,'') as ocrCode2, " & _
                 "       ifnull(ocrCode3,'') as ocrCode3, " & _
                 "       ifnull(ocrCode4,'') as ocrCode4, " & _
                 "       ifnull(ocrCode5,'') as ocrCode5 " & _
                 "From deliveryl p " & _
                 "Left Join Item I on p.itemcd = I.itmcode " & _
                 "where p.transno='" & EscapeSqlValue(strTransno) & "' " & _
                 "and p.openqty > 0 " & _
                 "Order by p.dtAdded "

        dtLine = objBasePage.GetSQLQuery(strSQL, Session("dbName"))

        ' For each delivery line, three steps run in turn: insert the invoice line, read its new
        ' ID, then copy that line's serial rows.
        For Each drLine In dtLine.Rows
            ' transno is left empty and lnstatus blank. basedFrom 'DEL', basedTransNo and
            ' basedLineID (the delivery dellID) record where the line came from. Prices, rate and
            ' quantities are formatted with InvariantCulture so the decimal separator is always a
            ' dot; for example, 1234.5 stays "1234.5" instead of "1234,5".
            strSQL = "Insert Into invoicel ( transno, " & _
                     " brcode, " & _
                     " usercd, " & _
                     " serno, " & _
                     " itemcd, " & _
                     " itemnm, " & _
                     " unitprice, " & _
                     " currencyCode, " & _
                     " exchangeRate, " & _
                     " qty, " & _
                     " openQty, " & _
                     " lnstatus, " & _
                     " wrhse, " & _
                     " UoMCode, " & _
                     " discount, " & _
                     " discountamount, " & _
                     " WarrntTmpl, " & _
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
                     " vatinc, " & _
                     " ocrCode, " & _
                     " ocrCode2, " & _
                     " ocrCode3, " & _
                     " ocrCode4, " & _
                     " ocrCode5 " & _
                     " ) Values (  '', " & _
                     " '" & EscapeSqlValue(Session("brcode")) & "', " & _
                     " '" & EscapeSqlValue(Session("usercd")) & "', " & _
                     " '" & EscapeSqlValue(Trim(drLine("itemcd"))) & "', " & _
                     " '" & EscapeSqlValue(Trim(drLine("itemcd"))) & "', " & _
                     " '" & EscapeSqlValue(Trim(Convert.ToString(drLine("itemnm")))) & "', " & _
                     " '" & CDbl(drLine("unitprice")).ToString(System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                     " '" & EscapeSqlValue(drLine("currencyCode")) & "', " & _
                     " '" & CDbl(drLine("exchangeRate")).ToString(System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                     " '" & CDbl(drLine("qty")).ToString(System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                     " '" & CDbl(drLine("openqty")).ToString(System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                     " '', " & _
                     " '" & EscapeSqlValue(drLine("wrhse")) & "', " & _
                     " '" & EscapeSqlValue(drLine("UoMCode")) & "', " & _
                     " '" & EscapeSqlValue(drLine("discount")) & "', " & _
                     " '" & EscapeSqlValue(drLine("discountamount")) & "', " & _
                     " '" & EscapeSqlValue(drLine("WarrntTmpl")) & "', " & _
                     " '" & EscapeSqlValue(drLine("inventoryUOM")) & "', " & _
                     " '" & EscapeSqlValue(drLine("ItemsPerUnit")) & "', " & _
                     " '" & EscapeSqlValue(drLine("taxCode")) & "', " & _
                     " '" & EscapeSqlValue(drLine("taxAmount")) & "', " & _
                     " '" & EscapeSqlValue(drLine("lineTotalLocal")) & "', " & _
                     " '" & EscapeSqlValue(drLine("lineCurrency")) & "', " & _
                     " '" & EscapeSqlValue(drLine("lineTotalForeign")) & "', " & _
                     " 'DEL', " & _
                     " '" & EscapeSqlValue(strTransno) & "', " & _
                     " '" & EscapeSqlValue(drLine("dellID")) & "', " & _
                     " '" & EscapeSqlValue(drLine("bomID")) & "', " & _
                     " '" & EscapeSqlValue(drLine("bomClass")) & "', " & _
                     " '" & EscapeSqlValue(drLine("vatinc")) & "', " & _
                     " '" & EscapeSqlValue(drLine("ocrCode")) & "', " & _
                     " '" & EscapeSqlValue(drLine("ocrCode2")) & "', " & _
                     " '" & EscapeSqlValue(drLine("ocrCode3")) & "', " & _
                     " '" & EscapeSqlValue(drLine("ocrCode4")) & "', " & _
                     " '" & EscapeSqlValue(drLine("ocrCode5")) & "' " & _
                     " ) "

            Dim insertQuery As String = strSQL

            ' lID takes the new line's invlID, read with LAST_INSERT_ID() in the same batch as the
            ' insert, and the serial rows copied below are linked to the new line through it as LID.
            Dim lID As Double = 0
            Dim dtResult As DataTable = New DataTable
            strSQL = insertQuery & "; Select LAST_INSERT_ID() as invlID"
            ' The insert and LAST_INSERT_ID() go in one call because LAST_INSERT_ID() is per
            ' connection. If no row comes back, lID stays 0 and the serials below are linked to 0.
            dtResult = objBasePage.GetSQLQuery(strSQL, Session("dbName"))
            For Each drResult In dtResult.Rows
                lID = drResult("invlID")
            Next

            'SAVE SERIAL
            strSQL = "select p.serialNo, " & _
                 "       p.itemcode, " & _
                 "       p.qty " & _
                 "From serialtrans p where p.transno='" & EscapeSqlValue(strTransno) & "'" & _
                 "       and p.LID = '" & EscapeSqlValue(drLine("dellID")) & "' " & _
                 "Order by p.dtAdded "

            ' Serial rows belong to the delivery line through transno plus LID equal to dellID.
            ' Reassigning dtLine does not disturb the outer loop, whose Rows collection was fixed
            ' when that loop began.
            dtLine = objBasePage.GetSQLQuery(strSQL, Session("dbName"))

            For Each drLineSerial In dtLine.Rows
                ' Each copy is tagged fromModule 'ARI', gets an empty transNo and is linked
                ' through lID. Both remqty and qty take the source qty.
                strSQL = "Insert Into serialtrans ( LID, " & _
                 " fromModule, " & _
                 " transNo, " & _
                 " itemcode, " & _
                 " serialNo, " & _
                 " remqty, " & _
                 " qty, " & _
                 " addedByuser, " & _
                 " dtAdded, " & _
                 " isActive " & _
                 " ) Values (  '" & lID & "', " & _
                 " 'ARI', " & _
                 " '', " & _
                 " '" & EscapeSqlValue(Trim(drLineSerial("itemcode"))) & "', " & _
                 " '" & EscapeSqlValue(Trim(drLineSerial("serialNo"))) & "', " & _
                 " '" & CDbl(drLineSerial("qty")) & "', " & _
                 " '" & CDbl(drLineSerial("qty")) & "', " & _
                 " '" & EscapeSqlValue(Session("usercd")) & "', " & _
                 " now(), " & _
                 " '1' " & _
                 " ) "

                ' Each serial row is inserted with its own statement, so a delivery line with many
                ' serials makes that many round trips.
                objBasePage.RunSQL(strSQL, Session("dbName"))

            Next
        Next

        ' strUDF is spliced between salesPerson and totalPaymentDue. amountBalance starts equal to
        ' totalPaymentDue, and the customer left join yields '' for customername when no customer
        ' matches.
        strSQL = "select " & _
                 "   transno, " & _
                 "   brcode, " & _
                 "   status, " & _
                 "   transDate, " & _
                 "   remarks, " & _
                 "   deliveryDate, " & _
                 "   docType, " & _
                 "   documentDate, " & _
                 "   customercode, " & _
                 "   ifnull(v.customername,'') as customername, " & _
                 "   ifnull(p.exchangeRate,'0') as exchangeRate, " & _
                 "   ifnull(p.currencyCode,'') as currencyCode, " & _
                 "   p.paymentTerms, " & _
                 "   customerRefNo, " & _
                 "   totalBeforeDiscount, " & _
                 "   discount, " & _
                 "   freight, " & _
                 "   tax, " & _
                 "   salesPerson, " & strUDF & _
                 "   totalPaymentDue, " & _
                 "   totalPaymentDue as amountBalance, " & _
                 "   shipToAddress, " & _
                 "   billToAddress, " & _
                 "   childBP " & _
                 "From deliveryh p " & _
                 "Left Join customer V on p.customercode = V.code " & _
                 "Where p.transno='" & EscapeSqlValue(Trim(strTransno)) & "'"

        dtHeader = objBasePage.GetSQLQuery(strSQL, Session("dbName"))

        ' Only the first header row is used, since Exit For leaves after one pass.
        For Each drHeader In dtHeader.Rows
            ' The remarks are replaced outright, not appended, with the source transaction number.
            txtRemarks.Text = "Based From: " & strTransno
            txtCustomerCode.Text = drHeader("customercode")
            txtCustomerName.Text = drHeader("customername")
            txtCustomerRefNo.Text = drHeader("customerRefNo")
            ' FormatNumber with 2 gives two decimals and culture grouping; for example, 1234.5
            ' shows as "1,234.50" under an en-US culture. The tax value is assigned unformatted.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(drHeader("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(drHeader("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(drHeader("freight")), 2)
            txtTax.Text = drHeader("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(drHeader("totalPaymentDue")), 2)
            ' These selections have no FindByValue check, unlike the custom-field dropdowns below.
            ' The header values must therefore exist in each list, or ASP.NET raises
            ' ArgumentOutOfRangeException.
            cbosalesPerson.SelectedValue = drHeader("salesperson")
            cboPaymentTerms.SelectedValue = drHeader("paymentTerms")
            cboCurrency.SelectedValue = drHeader("currencyCode")
            txtExchangeRate.Text = FormatPrice(CDbl(drHeader("exchangeRate")))
            cboDocType.SelectedValue = drHeader("docType")
            cboShipTo.SelectedValue = drHeader("shipToAddress")
            cboBillTo.SelectedValue = drHeader("billToAddress")
            ' PopulateChildBP runs before cboChildBP is given its value, so that value is applied
            ' after the list has been refilled.
            PopulateChildBP()
            cboChildBP.SelectedValue = drHeader("childBP")

            For Each drUDF In dtUDF.Rows
                If Trim(strUDF) = "" Then
                    strUDF = "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
                Else
                    strUDF = strUDF & "ifnull(U_" & drUDF("aliasID") & ",'') as U_" & drUDF("aliasID") & ","
                End If
                ' dataType A and N choose between a raw text value and a formatted number.
                ' validationType N maps to a TextBox named txtU_<alias>, and V to a DropDownList
                ' named cboU_<alias>. A control missing from pnlUDF makes FindControl return
                ' Nothing and the assignment fail.
                If drUDF("dataType") = "A" Then
                    Select Case drUDF("validationType")
                        Case "N"
                            Dim txtUDF As TextBox = pnlUDF.FindControl("txtU_" & drUDF("aliasID"))
                            txtUDF.Text = drHeader("U_" & drUDF("aliasID"))
                            ' Only alphanumeric free-text fields are also copied into Session
                            ' under the control's name.
                            Session("txtU_" & drUDF("aliasID")) = drHeader("U_" & drUDF("aliasID"))
                        Case "V"
                            Dim cboUDF As DropDownList = pnlUDF.FindControl("cboU_" & drUDF("aliasID"))
                            ' The value is selected only when the list contains it; otherwise the
                            ' dropdown keeps its current selection.
                            If cboUDF.Items.FindByValue(CStr(drHeader("U_" & drUDF("aliasID")))) IsNot Nothing Then
                                cboUDF.SelectedValue = drHeader("U_" & drUDF("aliasID"))
                            End If
                    End Select
                ElseIf drUDF("dataType") = "N" Then
                    Select Case drUDF("validationType")
                        Case "N"
                            Dim txtUDF As TextBox = pnlUDF.FindControl("txtU_" & drUDF("aliasID"))
                            ' The ifnull in the header query turns null into "". An empty value
                            ' therefore stays empty instead of reaching CDbl, which would throw on
                            ' "". Any other value is shown through DisplayPrice.
                            txtUDF.Text = If(Trim(Convert.ToString(drHeader("U_" & drUDF("aliasID")))) = "", "", DisplayPrice(CDbl(drHeader("U_" & drUDF("aliasID")))))
                        Case "V"
                            Dim cboUDF As DropDownList = pnlUDF.FindControl("cboU_" & drUDF("aliasID"))
                            If cboUDF.Items.FindByValue(CStr(drHeader("U_" & drUDF("aliasID")))) IsNot Nothing Then
                                cboUDF.SelectedValue = drHeader("U_" & drUDF("aliasID"))
                            End If
                    End Select
                End If
            Next

            Exit For
        Next

        ' SaveSession runs before the redirect because Response.Redirect ends the current request,
        ' and only what is stored now carries over to the reloaded page.
        SaveSession()

        ' Redirecting to the page's own absolute URL issues a fresh GET. A browser refresh
        ' afterwards therefore does not repost the grid selection and copy the lines again.
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    ''' <summary>
    ''' Convert.ToString turns DBNull and Nothing into "". MySqlHelper.EscapeString escapes quote
    ''' and backslash characters. The result is only safe to embed between the single quotes that
    ''' every caller places around it.
    ''' </summary>
    Private Function EscapeSqlValue(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

End Class
