' When a sales order is picked in the copy-from grid, its open lines are copied into the invoice
' line table and its header values fill the reserve invoice form. Each open line is inserted into
' invoicel, linked back to the order by 'SO', the order number and the order line ID, while the
' line discounts are added up. The header is then read with any user-defined columns, and the
' values go to the form controls and session. If no header row comes back, values from the first
' order line are used. The running line discount is saved in session, and the page redirects to
' itself.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

    Protected Sub OnSelectedCopyFromIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim strSQL As String = ""
        ' Both the line and header queries and every insert run through this BasePage instance,
        ' against the database named in Session("dbName").
        Dim o As New BasePage
        Dim dtHead As New DataTable
        Dim dtDetl As New DataTable
        Dim discamount As String = ""

        'copy header
        '~~udf header copy
        Dim dtHeadUDF As New DataTable
        ' Each row of this table describes one user-defined header field; its aliasID, dataType
        ' and validationType columns are read below.
        dtHeadUDF = CustomFields(g_TableName)

        ' Each alias adds "ifnull(U_alias,'') as U_alias,", so a NULL field reads as an empty
        ' string. The trailing comma lets the list go straight before salesPerson in the header
        ' query. With no user-defined fields the string stays empty and the query is unchanged.
        ' Both branches build the same text.
        Dim fieldString = ""
        For Each udfRow In dtHeadUDF.Rows
            If Trim(fieldString) = "" Then
                fieldString = "ifnull(U_" & udfRow("aliasID") & ",'') as U_" & udfRow("aliasID") & ","
            Else
                fieldString = fieldString & "ifnull(U_" & udfRow("aliasID") & ",'') as U_" & udfRow("aliasID") & ","
            End If
        Next

        '~~
        Dim transNo As String
        ' The first cell of the selected grid row holds the sales order number. It is also kept in
        ' Session("cftransno").
        transNo = gvCopyFrom.SelectedRow.Cells(0).Text
        Session.Item("cftransno") = gvCopyFrom.SelectedRow.Cells(0).Text

        'lines
        strSQL = "select p.itemcd, " &
                 "       p.itemcd, " &
                 "       p.itemnm, " &
                 "       p.openqty, " &
                 "       p.uomCode, " &
                 "       p.unitprice, " &
                 "       p.currencyCode, " &
                 "       p.exchangeRate, " &
                 "       p.qty, " &
                 "       p.solID, " &
                 "       p.lnstatus, " &
                 "       p.wrhse, " &
                 "       p.UoMCode, " &
                 "       p.discount, " &
                 "       so.discount as sodiscount, " &
                 "       so.customerrefno, " &
                 "       so.totalbeforediscount, " &
                 "       so.totalpaymentdue, " &
                 "       so.paymentterms, " &
                 "       so.doctype, " &
                 "       p.discountamount, " &
                 "       p.WarrntTmpl, " &
                 "       p.inventoryUOM, " &
                 "       p.ItemsPerUnit, " &
                 "       p.taxCode, " &
                 "       p.taxAmount, " &
                 "       p.lineTotalLocal, " &
                 "       p.lineCurrency, " &
                 "       p.lineTotalForeign, " &
                 "       ifnull(i.isSalesBom,0) as isSalesBom, " &
                 "       ifnull(p.bomID,0) as bomID, " &
                 "       ifnull(p.bomClass,'') as bomClass, " &
                 "       ifnull(p.vatinc,'N') as vatinc, " &
                 "       ifnull(ocrCode,'') as ocrCode, " &
                 "       ifnull(ocrCode2,'') as ocrCode2, " &
                 "       ifnull(ocrCode3,'') as ocrCode3, " &
                 "       ifnull(ocrCode4,'') as ocrCode4, " &
                 "       ifnull(ocrCode5,'') as ocrCode5 " &
                 "From salesOrderl p inner join salesorderh so on p.transno=so.transno Left Join Item I on p.itemcd = I.itmcode " &
                 "where p.transno='" & EscapeSqlText(transNo) & "' and p.openqty > 0 " &
                 "Order by p.dtAdded "

        ' Only order lines with openqty > 0 are returned, in the order they were added. Each row
        ' also carries header columns (sodiscount, customerrefno, totals, paymentterms, doctype)
        ' from the join, which the fallback branch below uses.
        dtDetl = o.GetSQLQuery(strSQL, Session.Item("dbName"))
        ' The header-level discount is taken from the first line row, so the code expects at least
        ' one open line. With none, Rows(0) raises an exception before anything is inserted.
        discamount = dtDetl.Rows(0).Item("sodiscount")

        ' Sums the discount money across the copied lines. It is later subtracted from the total
        ' payment due in the fallback branch and stored in Session("linediscount").
        Dim linediscount As Double = 0.0
        For Each objrow In dtDetl.Rows
            ' A positive per-unit discountamount is multiplied by qty. With discountamount 5 and
            ' qty 4 this adds 20, and the percentage is then ignored.
            If CDbl(objrow("discountamount")) > 0 Then
                linediscount = linediscount + CDbl(objrow("discountamount")) * CDbl(objrow("qty"))
            Else
                If CDbl(objrow("discount")) > 0 Then
                    ' The discount is taken on price times quantity. With unitprice 200, qty 3
                    ' and discount 10, this adds 60. A positive (unit)
                    ' discountamount takes precedence over the percentage.
                    linediscount = linediscount + ((objrow("unitprice") * CDbl(objrow("qty")) * CDbl(objrow("discount"))) / 100)
                End If
            End If

            ' One invoicel row is written per open order line. transno and lnstatus are left as
            ' empty strings, and serno receives the item code. basedFrom 'SO', basedTransNo and
            ' basedLineID (the order's solID) tie the new line back to its source line. Text
            ' values pass through EscapeSqlText, while numeric ones are converted with CDbl and
            ' quoted.
            strSQL = "Insert Into invoicel ( " &
                     "transno,  " &
                     "brcode,  " &
                     "usercd,  " &
                     "serno,  " &
                     "itemcd,  " &
                     "itemnm,  " &
                     "unitprice,  " &
                     "currencyCode,  " &
                     "exchangeRate,  " &
                     "qty,  " &
                     "openqty,  " &
                     "lnstatus,  " &
                     "wrhse,  " &
                     "UoMCode,  " &
                     "discount,  " &
                     "discountamount,  " &
                     "WarrntTmpl,  " &
                     "inventoryUOM,  " &
                     "ItemsPerUnit,  " &
                     "taxCode,  " &
                     "taxAmount,  " &
                     "lineTotalLocal,  " &
                     "lineCurrency,  " &
                     "lineTotalForeign,  " &
                     "basedFrom,  " &
                     "basedTransNo,  " &
                     "basedLineID,  " &
                     "bomID,  " &
                     "bomClass,  " &
                     "vatinc,  " &
                     "ocrCode,  " &
                     "ocrCode2,  " &
                     "ocrCode3,  " &
                     "ocrCode4,  " &
                     "ocrCode5  " &
                     ") Values (  " &
                     "'',  " &
                     "'" & EscapeSqlText(Session.Item("brcode")) & "',  " &
                     "'" & EscapeSqlText(Session.Item("usercd")) & "',  " &
                     "'" & EscapeSqlText(Trim(objrow("itemcd"))) & "',  " &
                     "'" & EscapeSqlText(Trim(objrow("itemcd"))) & "',  " &
                     "'" & EscapeSqlText(Trim(objrow("itemnm"))) & "',  " &
                     "'" & CDbl(objrow("unitprice")) & "',  " &
                     "'" & EscapeSqlText(objrow("currencyCode")) & "',  " &
                     "'" & CDbl(objrow("exchangeRate")) & "',  " &
                     "'" & CDbl(objrow("qty")) & "',  " &
                     "'" & CDbl(objrow("openqty")) & "',  " &
                     "'',  " &
                     "'" & EscapeSqlText(objrow("wrhse")) & "',  " &
                     "'" & EscapeSqlText(objrow("UoMCode")) & "',  " &
                     "'" & EscapeSqlText(objrow("discount")) & "',  " &
                     "'" & EscapeSqlText(objrow("discountamount")) & "',  " &
                     "'" & EscapeSqlText(objrow("WarrntTmpl")) & "',  " &
                     "'" & EscapeSqlText(objrow("inventoryUOM")) & "',  " &
                     "'" & EscapeSqlText(objrow("ItemsPerUnit")) & "',  " &
                     "'" & EscapeSqlText(objrow("taxCode")) & "',  " &
                     "'" & EscapeSqlText(objrow("taxAmount")) & "',  " &
                     "'" & EscapeSqlText(objrow("lineTotalLocal")) & "',  " &
                     "'" & EscapeSqlText(objrow("lineCurrency")) & "',  " &
                     "'" & EscapeSqlText(objrow("lineTotalForeign")) & "',  " &
                     "'SO',  " &
                     "'" & EscapeSqlText(transNo) & "',  " &
                     "'" & EscapeSqlText(objrow("solID")) & "',  " &
                     "'" & EscapeSqlText(objrow("bomID")) & "',  " &
                     "'" & EscapeSqlText(objrow("bomClass")) & "',  " &
                     "'" & EscapeSqlText(objrow("vatinc")) & "',  " &
                     "'" & EscapeSqlText(objrow("ocrCode")) & "',  " &
                     "'" & EscapeSqlText(objrow("ocrCode2")) & "',  " &
                     "'" & EscapeSqlText(objrow("ocrCode3")) & "',  " &
                     "'" & EscapeSqlText(objrow("ocrCode4")) & "',  " &
                     "'" & EscapeSqlText(objrow("ocrCode5")) & "' " &
                     " ) "
            o.RunSQL(strSQL, Session.Item("dbName"))
        Next

        ' The remark records the source order number, for example "Based From: SO-0001" when
        ' SO-0001 is selected.
        txtRemarks.Text = "Based From: " & transNo

        'headers
        strSQL = "select    transno," &
"    brcode," &
"    status," &
"    transDate," &
"    remarks," &
"    deliveryDate," &
"    docType," &
"    documentDate," &
"    customercode," &
"    ifnull(v.customername,'') as customername," &
"    ifnull(p.exchangeRate,'0') as exchangeRate," &
"    ifnull(p.currencyCode,'') as currencyCode," &
"    p.paymentTerms," &
"    customerRefNo," &
"    totalBeforeDiscount," &
"    discount," &
"    freight," &
"    tax, " & fieldString &
"   salesPerson," &
"    totalPaymentDue," &
"    totalPaymentDue as amountBalance," &
"    shipToAddress," &
"    billToAddress," &
"    childBP " &
"From salesorderh p Left Join customer V on p.customercode = V.code " &
"Where p.transno='" & EscapeSqlText(Trim(transNo)) & "'"

        ' This selects the same order's header. Any user-defined U_ columns are aliased to their
        ' own names, so they can be read back as objrow("U_" & aliasID).
        dtHead = o.GetSQLQuery(strSQL, Session.Item("dbName"))

        If dtHead.Rows.Count > 0 Then
            ' Only the first header row is used, because the loop leaves through Exit For after
            ' filling the form.
            For Each objrow In dtHead.Rows
                ' Dates are shown as month/day/year. A stored delivery date of 5 March 2024
                ' displays as "03/05/2024".
                txtDeliveryDate.Text = Format(CDate(objrow("deliveryDate")), "MM/dd/yyyy")
                txtDocumentDate.Text = Format(CDate(objrow("documentDate")), "MM/dd/yyyy")
                txtCustomerCode.Text = objrow("customercode")
                txtCustomerName.Text = objrow("customername")
                txtCustomerRefNo.Text = objrow("customerRefNo").ToString()
                ' Money fields are shown with two decimal places through FormatNumber. The tax
                ' value is copied as returned, without formatting.
                txtTotalBeforeDiscount.Text = FormatNumber(CDbl(objrow("totalBeforeDiscount")), 2)
                txtDiscount.Text = FormatNumber(CDbl(objrow("discount")), 2)
                txtFreight.Text = FormatNumber(CDbl(objrow("freight")), 2)
                txtTax.Text = objrow("tax")
                txtTotalPaymentDue.Text = FormatNumber(CDbl(objrow("totalPaymentDue")), 2)
                cboPaymentTerms.SelectedValue = objrow("paymentTerms")
                cboCurrency.SelectedValue = objrow("currencyCode")
                txtExchangeRate.Text = FormatPrice(objrow("exchangeRate"))
                cboDocType.SelectedValue = objrow("docType")

                'Bill to & Ship to
                PopulateChildBP()
                ' The child business partner list is filled before its SelectedValue is set,
                ' because a DropDownList rejects a value that is not among its items.
                cboChildBP.SelectedValue = objrow("childBP")
                ' The order's ship-to and bill-to addresses are carried in session rather than in
                ' visible controls.
                Session.Item("shipToAddress") = objrow("shipToAddress")
                Session.Item("billToAddress") = objrow("billToAddress")

                '/////////////////////////////////////
                '//////////////start udf
                '/////////////////////////////////////
                '~~udf header copy
                For Each udfRow In dtHeadUDF.Rows

                    ' fieldString keeps growing here, but the header query has already run by this
                    ' point.
                    If Trim(fieldString) = "" Then
                        fieldString = "ifnull(U_" & udfRow("aliasID") & ",'') as U_" & udfRow("aliasID") & ","
                    Else
                        fieldString = fieldString & "ifnull(U_" & udfRow("aliasID") & ",'') as U_" & udfRow("aliasID") & ","
                    End If

                    ' Controls are found in pnlUDF by naming convention: "txtU_" plus the alias
                    ' for free-entry fields (validationType N), and "cboU_" plus the alias for
                    ' list fields (validationType V). Alphanumeric ("A") and numeric ("N") data
                    ' types are handled separately.
                    If udfRow("dataType") = "A" Then

                        Select Case udfRow("validationType")
                            Case "N"
                                Dim txtName As TextBox = TryCast(pnlUDF.FindControl("txtU_" & udfRow("aliasID")), TextBox)
                                txtName.Text = objrow("U_" & udfRow("aliasID"))
                                ' Only alphanumeric free-entry values are also copied into session
                                ' under the control's ID.
                                Session.Item("txtU_" & udfRow("aliasID")) = objrow("U_" & udfRow("aliasID"))
                            Case "V"
                                Dim ddlCboName As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & udfRow("aliasID")), DropDownList)
                                ddlCboName.SelectedValue = objrow("U_" & udfRow("aliasID"))
                        End Select

                    ElseIf udfRow("dataType") = "N" Then
                        Select Case udfRow("validationType")
                            Case "N"
                                Dim txtName As TextBox = TryCast(pnlUDF.FindControl("txtU_" & udfRow("aliasID")), TextBox)
                                ' Numeric free-entry values are shown through DisplayPrice, while
                                ' numeric list values are selected as returned.
                                txtName.Text = DisplayPrice(objrow("U_" & udfRow("aliasID")))
                            Case "V"
                                Dim ddlCboName As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & udfRow("aliasID")), DropDownList)
                                ddlCboName.SelectedValue = objrow("U_" & udfRow("aliasID"))
                        End Select

                    End If
                Next
                '/////////////////////////////////////
                '//////////////end udf
                '/////////////////////////////////////
                Exit For
            Next
        Else
            ' Without a header row, the header columns joined into the first line row are used
            ' instead. The discount comes from the value saved earlier in discamount.
            txtCustomerRefNo.Text = dtDetl.Rows(0).Item("customerRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(dtDetl.Rows(0).Item("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(discamount), 2)
            txtTax.Text = dtDetl.Rows(0).Item("taxamount")
            ' The total is before-discount plus tax plus freight, minus the summed line discount,
            ' header discount, down payment and withholding tax. Freight, down payment and
            ' withholding are read from the form's current text. With before-discount 1000, tax
            ' 120, freight 0, line discount 60 and the other fields 0, it shows 1,060.00.
            txtTotalPaymentDue.Text = FormatNumber((CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtTax.Text) + CDbl(txtFreight.Text)) - (linediscount + CDbl(txtDiscount.Text) + CDbl(txtDownPayment.Text) + CDbl(txtWtaxAmount.Text)), 2)
            cboPaymentTerms.SelectedValue = dtDetl.Rows(0).Item("paymentTerms")
            cboCurrency.SelectedValue = dtDetl.Rows(0).Item("currencyCode")
            txtExchangeRate.Text = FormatPrice(dtDetl.Rows(0).Item("exchangeRate"))
            cboDocType.SelectedValue = dtDetl.Rows(0).Item("docType")
            cboChildBP.SelectedValue = dtDetl.Rows(0).Item("childBP")
        End If

        ' The line discount total is saved before the redirect so that it survives the reload of
        ' the page.
        Session("linediscount") = linediscount
        SaveSession()
        ' The browser is redirected to the same URL, query string included, so the form reloads
        ' with the copied lines and saved session values. This call also ends the current request.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing or DBNull into an empty string. MySqlHelper.EscapeString then
    ''' escapes quote and backslash characters so the value can sit inside a single-quoted SQL
    ''' literal.
    ''' </summary>
    Private Shared Function EscapeSqlText(value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
End Class
