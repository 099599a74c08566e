' Copies a selected sales order into the delivery form: its open lines are inserted as delivery
' lines, and its header values fill the form's text boxes and drop-downs. The custom-field list
' from CustomFields is used twice, once to extend the header query with one column per field and
' once to pick which panel control receives each value. Every query and insert runs against the
' database named in Session("dbName") through one BasePage instance. The order is fixed: lines are
' inserted, the header is read and shown, SaveSession runs, and only then does the page redirect
' to itself.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs when a row of gvCopyFrom is selected, and takes the sales order number from that row's
    ''' first cell.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim strSQL As String = ""

        Dim aRS As New BasePage
        Dim aRS2 As New DataTable
        Dim aRS3 As New DataTable
        Dim aRSUDF As New DataTable

        ' Each row of this table describes one custom field; this handler reads its aliasID,
        ' dataType and validationType.
        aRSUDF = CustomFields(g_TableName)

        ' Builds a select-list fragment. For aliases A and B it becomes "ifnull(U_A,'') as
        ' U_A,ifnull(U_B,'') as U_B," with a trailing comma so it can sit in front of the next
        ' column. With no custom fields it stays empty and adds nothing.
        Dim udfFields As String = ""
        For Each row4 In aRSUDF.Rows
            If Trim(udfFields) = "" Then
                udfFields = "ifnull(U_" & row4("aliasID") & ",'') as U_" & row4("aliasID") & ","
            Else
                udfFields = udfFields & "ifnull(U_" & row4("aliasID") & ",'') as U_" & row4("aliasID") & ","
            End If
        Next


        Dim fTransNo As String

        ' Cells(0).Text is the grid's rendered cell text, and it is escaped before every use in
        ' SQL.
        fTransNo = gvCopyFrom.SelectedRow.Cells(0).Text
        ' Reads only lines that still have an open quantity, oldest first. Tax and line totals are
        ' scaled to the open part: taxAmount 12 with qty 10 and openqty 4 gives 12 * 4 / 10 = 4.8.
        ' If qty is 0, MySQL returns NULL for the division, and ifnull turns that into 0.
        strSQL = "select p.serNo, " & _
                " p.itemcd, " & _
                " p.itemnm, " & _
                " p.solid, " & _
                " ifnull(p.openqty, 0) as openqty, " & _
                " p.uomCode, " & _
                " ifnull(p.unitprice, 0) as unitprice, " & _
                " p.currencyCode, " & _
                " ifnull(p.exchangeRate, 0) as exchangeRate, " & _
                " p.qty, " & _
                " p.lnstatus, " & _
                " p.wrhse, " & _
                " p.UoMCode, " & _
                " ifnull(p.discount, 0) as discount, " & _
                "ifnull(p.discountAmount, 0) as discountAmount, " & _
                "ifnull(p.WarrntTmpl, '') as WarrntTmpl, " & _
                "p.inventoryUOM, " & _
                " ifnull(p.ItemsPerUnit, 0) as ItemsPerUnit, " & _
                " p.taxCode, " & _
                " ifnull(p.taxAmount * p.openqty / p.qty, 0) as taxAmount, " & _
                " ifnull(p.lineTotalLocal * p.openqty / p.qty, 0) as lineTotalLocal, " & _
                " p.lineCurrency, " & _
                " ifnull(p.lineTotalForeign * p.openqty / p.qty, 0) as lineTotalForeign, " & _
                " ifnull(i.isSalesBom,0) as isSalesBom, " & _
                " ifnull(p.bomID,0) as bomID, " & _
                " ifnull(p.bomClass,'') as bomClass, " & _
                " ifnull(p.vatinc,'N') as vatinc, " & _
                " ifnull(ocrCode,'') as ocrCode, " & _
                " ifnull(ocrCode2,'') as ocrCode2, " & _
                " ifnull(ocrCode3,'') as ocrCode3, " & _
                " ifnull(ocrCode4,'') as ocrCode4, " & _
                " ifnull(ocrCode5,'') as ocrCode5 " & _
                "From salesorderl p " & _
                "Left Join Item I on p.itemcd = I.itmcode " & _
                "where p.transno='" & MySqlHelper.EscapeString(fTransNo) & "' " & _
                "and p.openqty <> 0 " & _
                "Order by p.dtAdded "
        ' GetSQLQuery returns the result as a DataTable.
        aRS3 = aRS.GetSQLQuery(strSQL, Session("dbName"))
        ' Each open sales order line becomes exactly one delivery line, each inserted with its own
        ' statement.
        For Each oDataRow As Object In aRS3.Rows()

            ' The delivery quantity is the line's open quantity, not its original qty. basedFrom
            ' 'SO', basedTransNo and basedLineID (taken from solid) tie each new line back to its
            ' source line. Text values pass through MySqlHelper.EscapeString, either directly or
            ' through SqlValue. Numeric columns are quoted strings, and CDbl values are turned
            ' into text with the server's number format.
            strSQL = "Insert Into deliveryl ( " & _
                     " transno, " & _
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
                " ) Values ( " & _
                     " '', " & _
                     " '" & SqlValue(Session("brcode")) & "', " & _
                     " '" & SqlValue(Session("usercd")) & "', " & _
                     " '" & MySqlHelper.EscapeString(Trim(oDataRow("itemcd"))) & "', " & _
                     " '" & MySqlHelper.EscapeString(Trim(oDataRow("itemcd"))) & "', " & _
                     " '" & MySqlHelper.EscapeString(Trim(oDataRow("itemnm"))) & "', " & _
                     " '" & CDbl(oDataRow("unitprice")) & "', " & _
                     " '" & SqlValue(oDataRow("currencyCode")) & "', " & _
                     " '" & CDbl(oDataRow("exchangeRate")) & "', " & _
                     " '" & CDbl(oDataRow("openqty")) & "', " & _
                     " '', " & _
                     " '" & SqlValue(oDataRow("wrhse")) & "', " & _
                     " '" & SqlValue(oDataRow("UoMCode")) & "', " & _
                     " '" & SqlValue(oDataRow("discount")) & "', " & _
                     " '" & SqlValue(oDataRow("discountamount")) & "', " & _
                         " '" & SqlValue(oDataRow("WarrntTmpl")) & "', " & _
                     " '" & SqlValue(oDataRow("inventoryUOM")) & "', " & _
                     " '" & SqlValue(oDataRow("ItemsPerUnit")) & "', " & _
                     " '" & SqlValue(oDataRow("taxCode")) & "', " & _
                     " '" & SqlValue(oDataRow("taxAmount")) & "', " & _
                     " '" & SqlValue(oDataRow("lineTotalLocal")) & "', " & _
                     " '" & SqlValue(oDataRow("lineCurrency")) & "', " & _
                     " '" & SqlValue(oDataRow("lineTotalForeign")) & "', " & _
                     " 'SO', " & _
                     " '" & MySqlHelper.EscapeString(fTransNo) & "', " & _
                     " '" & SqlValue(oDataRow("solid")) & "', " & _
                     " '" & SqlValue(oDataRow("bomID")) & "', " & _
                     " '" & SqlValue(oDataRow("bomClass")) & "', " & _
                     " '" & SqlValue(oDataRow("vatinc")) & "', " & _
                     " '" & SqlValue(oDataRow("ocrCode")) & "', " & _
                     " '" & SqlValue(oDataRow("ocrCode2")) & "', " & _
                     " '" & SqlValue(oDataRow("ocrCode3")) & "', " & _
                     " '" & SqlValue(oDataRow("ocrCode4")) & "', " & _
                     " '" & SqlValue(oDataRow("ocrCode5")) & "' " & _
                   " ) "
            ' The inserts are not wrapped in a transaction here, so a failure partway leaves the
            ' earlier lines already inserted.
            aRS.RunSQL(strSQL, Session("dbName"))
        Next

        ' udfFields goes in just before "remarks", so its trailing comma keeps the column list
        ' valid. The Left Join keeps the header row even when no customer matches, and
        ' customername then comes back as an empty string.
        strSQL = "select " & _
                   "transno, " & _
                   "brcode, " & _
                   "status, " & _
                   "transDate, " & _
                   "remarks, " & _
                   "deliveryDate, " & _
                    "docType, " & _
                    "documentDate, " & _
                   "customercode, " & _
                   "ifnull(v.customername,'') as customername, " & _
                   "ifnull(p.exchangeRate,'1') as exchangeRate, " & _
                   "ifnull(p.currencyCode,'') as currencyCode, " & _
                   "p.paymentTerms, " & _
                   "customerRefNo, " & _
                   "totalBeforeDiscount, " & _
                   "discount, " & _
                   "freight, " & _
                   "tax, " & _
                   udfFields & _
                   "remarks, " & _
                   "salesPerson, " & _
                   "totalPaymentDue, " & _
                    "shipToAddress, " & _
                    "billToAddress " & _
               "From salesorderh p " & _
               "Left Join customer V on p.customerCode = V.code " & _
               "Where p.transno='" & MySqlHelper.EscapeString(Trim(fTransNo)) & "'"
        ' The result is expected to hold one row per transno. Only the first row is used either
        ' way.
        aRS2 = aRS.GetSQLQuery(strSQL, Session("dbName"))

        For Each oDataRow As Object In aRS2.Rows()
            ' The remarks start with the source order number, so the delivery shows which order it
            ' was copied from.
            txtRemarks.Text = "Based From: " & fTransNo & "  -  " & oDataRow("remarks")
            txtDeliveryDate.Text = Format(CDate(oDataRow("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(oDataRow("documentDate")), "MM/dd/yyyy")

            txtCustomerCode.Text = oDataRow("customerCode")
            txtCustomerName.Text = oDataRow("customerName")
            txtCustomerRefNo.Text = oDataRow("customerRefNo")

            ' Amounts are shown with two decimals. The tax value is copied as it is, without
            ' formatting.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(oDataRow("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(oDataRow("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(oDataRow("freight")), 2)
            txtTax.Text = oDataRow("tax")

            txtTotalPaymentDue.Text = FormatNumber(CDbl(oDataRow("totalPaymentDue")), 2)
            ' Assigning SelectedValue needs the value to be among the list's items already.
            cbosalesPerson.SelectedValue = oDataRow("salesPerson")
            cboPaymentTerms.SelectedValue = oDataRow("paymentTerms")
            cboCurrency.SelectedValue = oDataRow("currencyCode")
            txtExchangeRate.Text = FormatPrice(CDbl(oDataRow("exchangeRate")))
            cboDocType.SelectedValue = oDataRow("docType")

            cboShipTo.SelectedValue = oDataRow("shipToAddress")
            cboBillTo.SelectedValue = oDataRow("billToAddress")

            ' Repeats the custom-field walk for this header row. Each field's value is read from
            ' its U_ alias column.
            For Each oDataRow2 As Object In aRSUDF.Rows
                If Trim(udfFields) = "" Then
                    udfFields = "ifnull(U_" & oDataRow2("aliasID") & ",'') as U_" & oDataRow2("aliasID") & ","
                Else
                    udfFields = udfFields & "ifnull(U_" & oDataRow2("aliasID") & ",'') as U_" & oDataRow2("aliasID") & ","
                End If

                ' dataType "A" and "N" are handled; any other dataType leaves its control
                ' untouched. Within each, validationType "N" fills a text box named txtU_ plus the
                ' alias, and "V" selects in a drop-down named cboU_ plus the alias.
                If oDataRow2("dataType") = "A" Then

                    Select Case oDataRow2("validationType")
                        Case "N"
                            ' Besides the text box, this value is also stored in Session under the
                            ' control's name.
                            Dim txtName As TextBox = TryCast(pnlUDF.FindControl("txtU_" & oDataRow2("aliasID")), TextBox)
                            txtName.Text = oDataRow("U_" & oDataRow2("aliasID"))
                            Session("txtU_" & oDataRow2("aliasID")) = oDataRow("U_" & oDataRow2("aliasID"))
                        Case "V"
                            Dim cboName As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & oDataRow2("aliasID")), DropDownList)
                            cboName.SelectedValue = oDataRow("U_" & oDataRow2("aliasID"))
                    End Select

                ElseIf oDataRow2("dataType") = "N" Then

                    Select Case oDataRow2("validationType")
                        Case "N"
                            Dim txtName As TextBox = TryCast(pnlUDF.FindControl("txtU_" & oDataRow2("aliasID")), TextBox)
                            ' A blank numeric value stays blank instead of showing 0. Any other
                            ' value is converted with CDbl and shown through DisplayPrice.
                            txtName.Text = If(Trim(Convert.ToString(oDataRow("U_" & oDataRow2("aliasID")))) = "", "", DisplayPrice(CDbl(oDataRow("U_" & oDataRow2("aliasID")))))
                        Case "V"
                            Dim cboName As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & oDataRow2("aliasID")), DropDownList)
                            cboName.SelectedValue = oDataRow("U_" & oDataRow2("aliasID"))
                    End Select
                End If
            Next
        ' Leaves the loop after the first header row, so any extra rows are ignored.
        Exit For
        Next
        ' Runs before the redirect, because Response.Redirect ends the response and nothing after
        ' it would run.
        SaveSession()
        ' Reloads the same URL as a fresh request, which rebuilds the page without repeating this
        ' postback.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Turns any value into a string with Convert.ToString, which gives an empty string for DBNull,
    ''' then escapes it for a MySQL string literal.
    ''' </summary>
    Private Shared Function SqlValue(value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
End Class
