' The page recalculates invoice totals from its amount boxes, loads one stored invoice header into
' the form, and resets the form to blank. ComputeTotalPaymentDue makes every amount box numeric,
' chooses between VAT-exempt and taxed handling by looking up the customer's VAT group, and writes
' the total due. ViewData reads the header row, including user-defined columns listed by
' CustomFields(g_TableName), and copies it into the controls. ClearFields undoes that, and both
' depend on user-defined controls named "txtU_" or "cboU_" plus the aliasID existing inside
' pnlUDF.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    Sub ComputeTotalPaymentDue()

        ' Each amount box is rewritten to two decimals when numeric, and set to "0.00" when empty
        ' or non-numeric. Every CDbl call further down relies on this normalization having run
        ' first.
        If IsNumeric(txtTotalBeforeDiscount.Text) = True Then
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 2)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If

        If IsNumeric(txtDiscount.Text) = True Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 2)
        Else
            txtDiscount.Text = "0.00"
        End If

        If IsNumeric(txtFreight.Text) = True Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 2)
        Else
            txtFreight.Text = "0.00"
        End If

        If IsNumeric(txtWtaxAmount.Text) = True Then
            txtWtaxAmount.Text = FormatNumber(CDbl(txtWtaxAmount.Text), 2)
        Else
            txtWtaxAmount.Text = "0.00"
        End If

        If IsNumeric(txtDownPayment.Text) = True Then
            txtDownPayment.Text = FormatNumber(CDbl(txtDownPayment.Text), 2)
        Else
            txtDownPayment.Text = "0.00"
        End If


        Dim lnDiscount As Double
        ' With the VAT-inclusive flag "Y", the discount is treated as including 12% VAT and is
        ' reduced to its net amount, so 112.00 becomes 100.00. A zero discount is used unchanged.
        If cboDefVatInc.SelectedValue = "Y" And CDbl(txtDiscount.Text) <> 0 Then
            lnDiscount = CDbl(txtDiscount.Text) / 1.12
        Else
            lnDiscount = CDbl(txtDiscount.Text)
        End If

        Dim lnSQL As String
        Dim lrChk As New BasePage
        Dim laDT As New DataTable
        ' The query returns a row only when the customer's VAT group is one of the three listed
        ' codes. The row count alone picks the branch below.
        lnSQL = "select ECVatGroup from customer where `code` = '" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "' AND ECVatGroup IN ('ONREG','VOX','VOZ') "
        laDT = lrChk.GetSQLQuery(lnSQL, Session("dbname"))


        ' For a matching customer, tax is zero and the discount goes back to the entered amount,
        ' undoing the VAT reduction above. Otherwise tax is Session("taxrate") percent of the
        ' total before discount, so 1,000.00 at a rate of 12 gives 120.00.
        If laDT.Rows.Count > 0 Then
            txtTax.Text = 0

            lnDiscount = CDbl(txtDiscount.Text)
        Else

            txtTax.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) * (Session("taxrate") / 100), 2)

        End If

        ' Example: total 1,000.00, freight 50.00, tax 120.00, VAT-inclusive discount 100.00 (net
        ' 89.2857), down payment 0 and withholding 10.00 give 1,070.71.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - lnDiscount - CDbl(txtDownPayment.Text) - CDbl(txtWtaxAmount.Text), 2)
    End Sub

    ''' <summary>
    ''' Builds the header query for the number in txtTransNo, then copies the first returned row
    ''' into the header controls, the address and child BP lists, and the user-defined controls.
    ''' </summary>
    Sub ViewData()
        Dim lrChk As New BasePage
        Dim laDT As New DataTable
        Dim lc As String = ""
        Dim ln_QueryFields As String = ""

        Dim dt As New DataTable
        ' Each user-defined field adds "ifnull(U_alias,'') as U_alias," to the select list. The
        ' trailing comma works because the fragment is spliced in ahead of the wtaxamount column.
        dt = CustomFields(g_TableName)
        For Each r In dt.Rows
            If Trim(ln_QueryFields) = "" Then
                ln_QueryFields = "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            Else
                ln_QueryFields = ln_QueryFields & "ifnull(U_" & r("aliasID") & ",'') as U_" & r("aliasID") & ","
            End If
        Next

        ' A "DRAFT" status, in any letter case, matches the entered number against draftNo. Any
        ' other status matches it against transno. Both queries are limited to the session branch
        ' and select the same columns, so a column change has to be made in both.
        If UCase(Session("stat")) = "DRAFT" Then
            lc = "select " &
                    "   transno, " &
                    "   brcode, " &
                    "   status, " &
                    "   transDate, " &
                    "   remarks, " &
                    "   deliveryDate, " &
                    "   documentDate, " &
                    "   customercode, " &
                    "   ifnull(v.customerName,'') as supplier, " &
                    "   ifnull(p.docType,'') as docType, " &
                    "   ifnull(p.downpayment,'0') as downpayment, " &
                    "   ifnull(p.currencyCode,'PHP') as currencyCode, " &
                    "   ifnull(p.exchangeRate,'1') as exchangeRate, " &
                    "   p.paymentTerms, " &
                    "   ifnull(p.docType,'') as docType, " &
                    "   customerRefNo, " &
                    "   totalBeforeDiscount, " &
                    "   discount, " &
                    "   freight, " &
                    "   tax, " &
                    ln_QueryFields &
                    "   ifnull(wtaxamount,0) as wtaxamount, " &
                    "   salesPerson, " &
                    "   totalPaymentDue, " &
                    "   amountBalance, " &
                    "   p.dtAdded, " &
                    "   p.addedByuser, " &
                    "   ifNUll((Case p.approvalStat " &
                   "            when 1 then 'Pending' " &
                   "            when 2 then 'Approved' " &
                   "            when 3 then 'Rejected' when 4 then 'For Edit' " &
                   "            Else '' " &
                   "            End),'') as approvalStat, " &
                   "   shipToAddress, " &
                    "   billToAddress, " &
                    "   childBP " &
                    "From invoiceh p " &
                    "Left Join customer V on p.customercode = V.code " &
                    "Where p.draftNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' " &
                    "and brcode='" & Session("brcode") & "'"
        Else
            lc = "select " &
                    "   transno, " &
                    "   brcode, " &
                    "   status, " &
                    "   transDate, " &
                    "   remarks, " &
                    "   deliveryDate, " &
                    "   documentDate, " &
                    "   customercode, " &
                    "   ifnull(v.customerName,'') as supplier, " &
                    "   ifnull(p.docType,'') as docType, " &
                    "   ifnull(p.downpayment,'0') as downpayment, " &
                    "   ifnull(p.currencyCode,'PHP') as currencyCode, " &
                    "   ifnull(p.exchangeRate,'1') as exchangeRate, " &
                    "   p.paymentTerms, " &
                    "   ifnull(p.docType,'') as docType, " &
                    "   customerRefNo, " &
                    "   totalBeforeDiscount, " &
                    "   discount, " &
                    "   freight, " &
                    "   tax, " &
                    ln_QueryFields &
                    "   ifnull(wtaxamount,0) as wtaxamount, " &
                    "   salesPerson, " &
                    "   totalPaymentDue, " &
                    "   amountBalance, " &
                    "   p.dtAdded, " &
                    "   p.addedByuser, " &
                    "   ifNUll((Case p.approvalStat " &
                    "            when 1 then 'Pending' " &
                    "            when 2 then 'Approved' " &
                    "            when 3 then 'Rejected' when 4 then 'For Edit' " &
                    "            Else '' " &
                    "            End),'') as approvalStat, " &
                    "   shipToAddress, " &
                    "   billToAddress, " &
                    "   childBP " &
                    "From invoiceh p " &
                    "Left Join customer V on p.customercode = V.code " &
                    "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' " &
                    "and brcode='" & Session("brcode") & "'"
        End If


        laDT = lrChk.GetSQLQuery(lc, Session("dbName"))
        ' Only the first row is used, because of the Exit For at the end of the loop. When no row
        ' is found, every control keeps its current value.
        For Each r In laDT.Rows
            lblStatus.Text = r("status")
            txtTransDate.Text = Format(CDate(r("transDate")), "MM/dd/yyyy")
            lblStatus.Attributes("title") = "Audit Trail"
            ' Builds the audit-trail popover for the status label. Apostrophes are removed from
            ' the user name, and the date added is shown only when it parses as a date.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(r("addedByUser"), "'", "") & "</br>" &
                                                    "Date Added: " & If(IsDate(r("dtAdded")), Format(CDate(r("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")

            txtRemarks.Text = r("remarks")
            txtDeliveryDate.Text = Format(CDate(r("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(r("documentDate")), "MM/dd/yyyy")
            txtCustomerCode.Text = r("customercode")
            txtCustomerName.Text = r("supplier")
            ' The stored value must already be one of the list's items before it can be selected.
            cboPaymentTerms.SelectedValue = r("paymentTerms")
            txtCustomerRefNo.Text = r("customerRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r("totalBeforeDiscount")), 2)
            txtDiscount.Text = FormatNumber(CDbl(r("discount")), 2)
            ' A null freight is shown as 0.00.
            txtFreight.Text = FormatNumber(If(IsDBNull(r("freight")), 0, CDbl(r("freight"))), 2)
            ' Tax and withholding are copied as stored, without two-decimal formatting.
            txtTax.Text = r("tax")
            txtWtaxAmount.Text = r("wtaxamount")
            txtDownPayment.Text = FormatNumber(CDbl(r("downpayment")), 2)
            txtTotalPaymentDue.Text = FormatNumber(CDbl(r("totalPaymentDue")), 2)
            txtBalance.Text = FormatNumber(CDbl(r("amountBalance")), 2)
            cbosalesPerson.SelectedValue = r("salesPerson")
            cboDocType.SelectedValue = r("docType")
            cboCurrency.SelectedValue = r("currencyCode")
            txtExchangeRate.Text = FormatNumber(CDbl(r("exchangeRate")), 2)

            lblApprovalStatus.Text = r("approvalStat")
            lblAddedByUser.Text = r("addedByuser")

            'ShipTo / BillTo Address
            Call PopulateShipToAddress(txtCustomerCode.Text)
            cboShipTo.SelectedValue = r("shipToAddress")
            Call PopulateBillToAddress(txtCustomerCode.Text)
            cboBillTo.SelectedValue = r("BillToAddress")

            'Child BP
            Call PopulateChildBP()
            cboChildBP.SelectedValue = r("childBP")

            '--- Fill UDF
            For Each rUDF In dt.Rows
                If Trim(ln_QueryFields) = "" Then
                    ln_QueryFields = "ifnull(U_" & rUDF("aliasID") & ",'') as U_" & rUDF("aliasID") & ","
                Else
                    ln_QueryFields = ln_QueryFields & "ifnull(U_" & rUDF("aliasID") & ",'') as U_" & rUDF("aliasID") & ","
                End If
                ' Text-type ("A") fields put the raw value into their text box. Numeric ("N")
                ' fields show it through DisplayPrice. In both cases a "V" validation selects the
                ' value in the dropdown, and any other data type or validation type is left
                ' untouched.
                If rUDF("dataType") = "A" Then
                    Select Case rUDF("validationType")
                        Case "N"
                            ' When no control with this ID exists in pnlUDF, FindControl returns
                            ' Nothing and the assignment below throws.
                            Dim txt As TextBox = pnlUDF.FindControl("txtU_" & rUDF("aliasID"))
                            txt.Text = r("U_" & rUDF("aliasID"))
                        Case "V"
                            Dim ddl As DropDownList = pnlUDF.FindControl("cboU_" & rUDF("aliasID"))
                            ddl.SelectedValue = r("U_" & rUDF("aliasID"))
                    End Select
                ElseIf rUDF("dataType") = "N" Then
                    Select Case rUDF("validationType")
                        Case "N"
                            Dim txt As TextBox = pnlUDF.FindControl("txtU_" & rUDF("aliasID"))
                            txt.Text = DisplayPrice(r("U_" & rUDF("aliasID")))
                        Case "V"
                            Dim ddl As DropDownList = pnlUDF.FindControl("cboU_" & rUDF("aliasID"))
                            ddl.SelectedValue = r("U_" & rUDF("aliasID"))
                    End Select
                End If
            Next

            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Resets the header for a new entry. Amounts become "0" rather than "0.00", while balance and
    ''' withholding become empty; ComputeTotalPaymentDue later turns the empty withholding into
    ''' "0.00".
    ''' </summary>
    Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""
        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""
        txtCustomerCode.Text = ""
        txtCustomerName.Text = ""
        ' An index of -1 clears the payment-terms selection, while the warehouse goes to its first
        ' item.
        cboPaymentTerms.SelectedIndex = -1
        txtCustomerRefNo.Text = ""
        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtDownPayment.Text = "0"
        txtTotalPaymentDue.Text = "0"
        txtRemarks.Text = ""
        txtBalance.Text = ""
        cboWarehouse.SelectedIndex = 0
        txtWtaxAmount.Text = ""
        ' The address lists are emptied rather than reset, so ViewData has to repopulate them
        ' before it can select stored addresses.
        cboShipTo.Items.Clear()
        cboBillTo.Items.Clear()
        Dim dt As New DataTable
        dt = CustomFields(g_TableName)
        For Each r In dt.Rows
            ' User-defined controls are reset by validation type alone, whatever their data type.
            ' Text boxes are emptied and dropdowns go to their first item, which must exist.
            Select Case r("validationType")
                Case "N"
                    Dim txt As TextBox = pnlUDF.FindControl("txtU_" & r("aliasID"))
                    txt.Text = ""
                Case "V"
                    Dim ddl As DropDownList = pnlUDF.FindControl("cboU_" & r("aliasID"))
                    ddl.SelectedIndex = 0
            End Select

        Next

    End Sub

End Class
