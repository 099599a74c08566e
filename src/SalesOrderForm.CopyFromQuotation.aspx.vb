' Copies an open sales quotation into the sales order being entered when a row is picked in the
' copy-from grid. The handler takes the quotation number from the selected row and loads that
' quotation's lines that still have open quantity. It inserts each of those lines as a sales order
' line that records the quotation number and source line ID. It then reads the quotation header,
' including any user-defined fields, and fills the page's header and UDF controls from it. Last,
' it saves the session and redirects to the same URL.
Imports System.Data
Imports System.Data.OleDb
Imports BeldeTix.FormatModule
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VBDBHelper
Imports Corebase
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports MySql.Data.MySqlClient

Partial Class SalesOrderForm
    Inherits System.Web.UI.Page


#Region "Dropdowns"

#Region "Selected Index Change"

    ''' <summary>
    ''' Runs when a quotation row is selected in gvCopyFrom; line inserts happen before the header
    ''' is read, so lines are written even if the header query returns no row.
    ''' </summary>
    Protected Sub OnSelectedCopyFromIndexChanged(sender As Object, e As EventArgs) Handles gvCopyFrom.SelectedIndexChanged
        Dim sql As String = ""
        Dim bp As New BasePage
        Dim _basedOnSO As New DataTable
        Dim _soItems As New DataTable
        Dim dtUDF As New DataTable
        ' The custom-field table drives both the extra header columns selected below and which UDF
        ' controls are filled; each row supplies aliasID, dataType and validationType.
        dtUDF = CustomFields(g_TableName)

        ' Both branches append the same fragment, and each fragment ends with a comma. For aliases
        ' Color and Size the result is "ifnull(U_Color,'') as U_Color,ifnull(U_Size,'') as
        ' U_Size,". With no custom fields it stays empty.
        Dim _UDFFields As String = ""
        For Each dRow In dtUDF.Rows
            If Trim(_UDFFields) = "" Then
                _UDFFields = "ifnull(U_" & dRow("aliasID") & ",'') as U_" & dRow("aliasID") & ","
            Else
                _UDFFields = _UDFFields & "ifnull(U_" & dRow("aliasID") & ",'') as U_" & dRow("aliasID") & ","
            End If
        Next

        ' The quotation number is read from the third cell (index 2) of the selected grid row.
        Dim _transNox As String = gvCopyFrom.SelectedRow.Cells(2).Text

        ' Selects only quotation lines with openqty above zero, ordered by dtAdded, so order lines
        ' are inserted in the quotation's entry order. The left join keeps lines whose item is
        ' missing, with isSalesBom defaulting to 0. The ifnull wrappers give '', 0 or 'N' instead
        ' of nulls for the insert.
        sql = "select p.itemcd, " &
                "        p.itemcd, " &
                "        p.itemnm, " &
                "        p.openqty, " &
                "        p.uomCode, " &
                "        p.unitprice, " &
                "        p.currencyCode, " &
                "        p.exchangeRate, " &
                "        p.qty, " &
                "        p.sqlID, " &
                "        p.lnstatus, " &
                "        p.wrhse, " &
                "        p.UoMCode, " &
                "        p.discount, " &
                "        p.discountamount, " &
                "        p.WarrntTmpl, " &
                "        p.inventoryUOM, " &
                "        p.ItemsPerUnit, " &
                "        p.taxCode, " &
                "        p.taxAmount, " &
                "        p.lineTotalLocal, " &
                "        p.lineCurrency, " &
                "        p.lineTotalForeign, " &
                "        ifnull(i.isSalesBom,0) as isSalesBom, " &
                "        ifnull(p.bomID,0) as bomID, " &
                "        ifnull(p.bomClass,'') as bomClass, " &
                "        ifnull(p.vatinc,'N') as vatinc, " &
                "        ifnull(ocrCode,'') as ocrCode, " &
                "        ifnull(ocrCode2,'') as ocrCode2, " &
                "        ifnull(ocrCode3,'') as ocrCode3, " &
                "        ifnull(ocrCode4,'') as ocrCode4, " &
                "        ifnull(ocrCode5,'') as ocrCode5 " &
             "From salesquotationl p " &
            "Left  Outer Join Item I on p.itemcd = I.itmcode " & _
               "where p.transno='" & SqlText(_transNox) & "'and p.openqty > 0 Order by p.dtAdded "

        _soItems = bp.GetSQLQuery(sql, Session("dbName"))

        For Each dr2 In _soItems.Rows

            ' qty is filled from openqty rather than the quotation's qty. A line quoted at 10 with
            ' 6 still open becomes an order line of 6. basedFrom 'SQ', basedTransNo and
            ' basedLineID (the quotation line's sqlID) record where the line came from. transno
            ' and lnstatus are written as empty strings.
            sql = "Insert Into salesOrderl ( " & _
                " transno,  " & _
                " brcode,  " & _
                " usercd,  " & _
                " serno,  " & _
                " itemcd,  " & _
                " itemnm,  " & _
                " unitprice,  " & _
                " currencyCode,  " & _
                " exchangeRate,  " & _
                " qty,  " & _
                " lnstatus,  " & _
                " wrhse,  " & _
                " UoMCode,  " & _
                " discount,  " & _
                " discountamount,  " & _
                " WarrntTmpl,  " & _
                " inventoryUOM,  " & _
                " ItemsPerUnit,  " & _
                " taxCode,  " & _
                " taxAmount,  " & _
                " lineTotalLocal,  " & _
                " lineCurrency,  " & _
                " lineTotalForeign,  " & _
                " basedFrom,  " & _
                " basedTransNo,  " & _
                " basedLineID,  " & _
                " bomID,  " & _
                " bomClass,  " & _
                " vatinc,  " & _
                " ocrCode,  " & _
                " ocrCode2,  " & _
                " ocrCode3,  " & _
                " ocrCode4,  " & _
                " ocrCode5  " & _
                ") Values ( " & _
                " '',  " &
                " '" & SqlText(Session("brcode")) & "', " & _
                " '" & SqlText(Session("usercd")) & "', " & _
                " '" & SqlText(Trim(dr2("itemcd"))) & "', " & _
                " '" & SqlText(Trim(dr2("itemcd"))) & "', " & _
                " '" & SqlText(Trim(dr2("itemnm"))) & "', " & _
                " '" & CDbl(dr2("unitprice")) & "', " & _
                " '" & SqlText(dr2("currencyCode")) & "', " & _
                " '" & CDbl(dr2("exchangeRate")) & "', " & _
                " '" & CDbl(dr2("openqty")) & "', " & _
                " '', " & _
                " '" & SqlText(dr2("wrhse")) & "', " & _
                " '" & SqlText(dr2("UoMCode")) & "', " & _
                " '" & SqlText(dr2("discount")) & "', " & _
                " '" & SqlText(dr2("discountamount")) & "', " & _
                " '" & SqlText(dr2("WarrntTmpl")) & "', " & _
                " '" & SqlText(dr2("inventoryUOM")) & "', " & _
                " '" & SqlText(dr2("ItemsPerUnit")) & "', " & _
                " '" & SqlText(dr2("taxCode")) & "', " & _
                " '" & SqlText(dr2("taxAmount")) & "', " & _
                " '" & SqlText(dr2("lineTotalLocal")) & "', " & _
                " '" & SqlText(dr2("lineCurrency")) & "', " & _
                " '" & SqlText(dr2("lineTotalForeign")) & "', " & _
                " 'SQ', " & _
                " '" & SqlText(_transNox) & "', " & _
                " '" & SqlText(dr2("sqlID")) & "', " & _
                " '" & SqlText(dr2("bomID")) & "', " & _
                " '" & SqlText(dr2("bomClass")) & "', " & _
                " '" & SqlText(dr2("vatinc")) & "', " & _
                " '" & SqlText(dr2("ocrCode")) & "', " & _
                " '" & SqlText(dr2("ocrCode2")) & "', " & _
                " '" & SqlText(dr2("ocrCode3")) & "', " & _
                " '" & SqlText(dr2("ocrCode4")) & "', " & _
                " '" & SqlText(dr2("ocrCode5")) & "' " & _
                " ) "
            ' Each quotation line is written by its own separate statement.
            bp.RunSQL(sql, Session("dbName"))

        Next


        ' The UDF fragment sits just before salesPerson because it carries its own trailing comma.
        ' An empty fragment therefore leaves the column list valid.
        sql = "select    transno,
    brcode,
    status,
    transDate,
    remarks,
    deliveryDate,
    docType,
    documentDate,
    customercode,
    ifnull(v.customername,'') as customername,
    ifnull(p.exchangeRate,'0') as exchangeRate,
    ifnull(p.currencyCode,'') as currencyCode,
    p.paymentTerms,
    customerRefNo,
    totalBeforeDiscount,
    discount,
    freight,
    tax,
   " & _UDFFields & "
    salesPerson,
    totalPaymentDue,
    totalPaymentDue as amountBalance,
    shipToAddress,
    billToAddress,
    childBP 
From salesquotationh p 
Left Join customer V on p.customerCode = V.code
Where p.transno='" & SqlText(Trim(_transNox)) & "'"
        _basedOnSO = bp.GetSQLQuery(sql, Session("dbName"))

        ' Only the first header row is used, because of the Exit For at the end of the body. If no
        ' row comes back, the controls keep their values but the session save and redirect still
        ' run.
        For Each dr In _basedOnSO.Rows
            ' Remarks are replaced with a reference to the source quotation rather than the
            ' quotation's own remarks.
            txtRemarks.Text = "Based From: " & _transNox
            ' Dates are shown month first with two-digit month and day and a four-digit year.
            txtDeliveryDate.Text = Format(CDate(dr("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(dr("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = dr("customercode")
            txtCustomerName.Text = dr("customername")
            txtCustomerRefNo.Text = dr("customerRefNo")
            ' Amounts are shown with two decimals, so 1234.5 is displayed as 1,234.50 under
            ' default grouping.
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(dr("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(dr("discount")), 2)
            txtFreight.Text = FormatNumber(CDbl(dr("freight")), 2)
            txtTax.Text = dr("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(dr("totalPaymentDue")), 2)
            cboPaymentTerms.SelectedValue = dr("paymentTerms")
            cboCurrency.SelectedValue = dr("currencyCode")
            ' exchangeRate arrives as '0' when the quotation has none, so FormatPrice receives 0
            ' instead of a null.
            txtExchangeRate.Text = FormatPrice(CDbl(dr("exchangeRate")))
            cboDocType.SelectedValue = dr("docType")
            ' Each list is filled for the customer before its SelectedValue is set. Setting a
            ' value that is not among a DropDownList's items raises an exception, so this order
            ' must be kept.
            PopulateShipToAddress(txtCustomerCode.Text)
            cboShipTo.SelectedValue = dr("shipToAddress")
            PopulateBillToAddress(txtCustomerCode.Text)
            cboBillTo.SelectedValue = dr("billToAddress")
            PopulateChildBP()
            cboChildBP.SelectedValue = dr("childBP")

            '-- Populate UDF Header
            For Each dRow In dtUDF.Rows
                ' Text-type fields copy the raw value. For the text-box case the value is also
                ' stored in Session under the control's name.
                If dRow("dataType") = "A" Then
                    Select Case dRow("validationType")
                        Case "N"
                            ' The panel must already hold a control named txtU_ plus the alias; if
                            ' none is found, the assignment fails on a null reference.
                            Dim _txtU As TextBox = pnlUDF.FindControl("txtU_" & dRow("aliasID"))
                            _txtU.Text = dr("U_" & dRow("aliasID"))
                            Session("txtU_" & dRow("aliasID")) = dr("U_" & dRow("aliasID"))
                        Case "V"
                            Dim _cboU As DropDownList = pnlUDF.FindControl("cboU_" & dRow("aliasID"))
                            _cboU.SelectedValue = dr("U_" & dRow("aliasID"))

                    End Select
                ElseIf dRow("dataType") = "N" Then
                    Select Case dRow("validationType")
                        Case "N"
                            Dim _txtU As TextBox = pnlUDF.FindControl("txtU_" & dRow("aliasID"))
                            ' The header query turns null UDF values into '', and CDbl cannot
                            ' convert a blank. A blank value therefore stays blank, while "1250"
                            ' is passed through DisplayPrice(1250).
                            _txtU.Text = If(Trim(Convert.ToString(dr("U_" & dRow("aliasID")))) = "", "", DisplayPrice(CDbl(dr("U_" & dRow("aliasID")))))
                        Case "V"
                            Dim _cboU As DropDownList = pnlUDF.FindControl("cboU_" & dRow("aliasID"))
                            _cboU.SelectedValue = dr("U_" & dRow("aliasID"))
                    End Select
                End If
            Next
            Exit For
        Next
        ' SaveSession runs first because Response.Redirect ends the current response. Control
        ' values set above do not carry over to the new request unless they were stored.
        SaveSession()
        ' Redirecting to the current URL makes the browser issue a fresh GET, so the page reloads
        ' and shows the newly inserted lines.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    ''' <summary>
    ''' Backslashes are doubled first, then single quotes, so a value like a\'b becomes a\\''b for
    ''' use inside a quoted MySQL literal.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("\", "\\").Replace("'", "''")
    End Function
#End If

#End Region

#End Region
    
End Class
