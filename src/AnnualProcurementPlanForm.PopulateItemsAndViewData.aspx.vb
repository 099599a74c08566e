' Loads the lines and header of an annual procurement plan and keeps the form's totals and
' editable state in step with them. PopulateItems runs two queries on the AProcurementl table. The
' grid shows lines with no BOM or with BOM class FG, and the totals come from lines with no BOM or
' with BOM class RM. Both queries read either the current user's unsaved lines for the branch or,
' when Session("transNo") is set, the lines of that transaction. PopulateItems ends by calling
' ComputeTotalPaymentDue, which normalises the total boxes and sums them. ViewData fills the
' header from AProcurementh, ClearFields resets the form, and EnableFields toggles editing.
Imports MySql.Data.MySqlClient
Imports System.Data
Partial Public Class AnnualProcurementPlanForm
    Inherits System.Web.UI.Page

    Public Sub PopulateItems()

        Dim dt As New DataTable
        Dim base As New BasePage
        Dim strSQL As String = ""


        ' An empty Session("transNo") means the lines are not yet saved under a transaction: rows
        ' are picked by empty transno and lnstatus plus the session branch and user, and openQty
        ' is just qty.
        If Session("transNo") = "" Then
            ' The bomID test keeps plain lines (bomID 0) and BOM lines of class FG. Because AND
            ' binds tighter than OR, a line with bomID 5 and class RM is left out here. MySQL
            ' format() returns text with six decimals and thousands separators, which the later
            ' CDbl calls parse back. lineTotal takes the local amount for PHP lines and the
            ' foreign amount otherwise.
            strSQL = "select p.serNo, " &
                        "       p.itemcd, " &
                        "       p.itemnm, " &
                        "       p.qty, " &
                        "       p.qty as openQty, " &
                        "       ifnull(p.UoMCode,'') as UoMCode, " &
                        "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " &
                        "       format(ifnull(p.unitPrice,0),6) as uprice, " &
                        "       ifnull(p.bomID,'0') as bomID, " &
                        "       ifnull(p.bomClass,'') as bomClass, " &
                        "       p.discount, " &
                        "       p.inventoryUoM, " &
                        "       p.ItemsPerUnit, " &
                        "       p.taxCode, " &
                        "       p.taxAmount, " &
                        "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " &
                        "       p.lineCurrency, " &
                        "       p.currencyCode, " &
                        "       p.wrhse, " &
                        "       p.lineID, " &
                        "       d.departmentName" &
                        " From AProcurementl p Left Join Item I on p.itemcd = I.itmcode Left Join Department D on p.departmentCode = D.departmentCode where p.transno='' " &
                        "       and p.lnstatus='' " &
                        "       and p.brcode='" & Session("brcode") & "'" &
                        "       and p.usercd='" & Session("usercd") & "' " &
                        "       and ( " &
                        "                (ifnull(p.bomID,'0') = 0) " &
                        "                or " &
                        "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                        "           ) " &
                        "Order by p.dtAdded desc "
        Else
            ' For a saved transaction, the filter is only transno and the BOM class, with no
            ' branch or user check, and openQty comes from the stored column with null read as 0.
            strSQL = "select p.serNo, " &
                        "       p.itemcd, " &
                        "       p.itemnm, " &
                        "       p.qty, " &
                        "       ifnull(p.openQty,0) as openQty, " &
                        "       ifnull(p.UoMCode,'') as UoMCode, " &
                        "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " &
                        "       format(ifnull(p.unitPrice,0),6) as uprice, " &
                        "       ifnull(p.bomID,'0') as bomID, " &
                        "       ifnull(p.bomClass,'') as bomClass, " &
                        "       p.discount, " &
                        "       p.inventoryUoM, " &
                        "       p.ItemsPerUnit, " &
                        "       p.taxCode, " &
                        "       p.taxAmount, " &
                        "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " &
                        "       p.lineCurrency, " &
                        "       p.currencyCode, " &
                        "       p.wrhse, " &
                        "       p.lineID, " &
                        "       d.departmentName" &
                        " From AProcurementl p Left Join Item I on p.itemcd = I.itmcode Left Join Department D on p.departmentCode = D.departmentCode where p.transno='" & MySqlHelper.EscapeString(CStr(Session("transNo"))) & "' " &
                        "       and ( " &
                        "                (ifnull(p.bomID,'0') = 0) " &
                        "                or " &
                        "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " &
                        "           ) " &
                        "Order by p.dtAdded desc "
        End If


        ' The FG/plain result in dt feeds the grid, and its row count later decides whether
        ' document type and exchange rate are locked.
        dt = base.GetSQLQuery(strSQL, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()


        ' Column 13 is shown only for unsaved lines. AddItemLink is hidden in both branches.
        If Session("transNo") = "" Then
            gvList.Columns(13).Visible = True
            AddItemLink.Visible = False
        Else
            gvList.Columns(13).Visible = False
            AddItemLink.Visible = False
        End If

        Dim dt1 As New DataTable


        ' This second query mirrors the first but keeps RM lines instead of FG and has no
        ' department join, and its rows are used only for the totals. Plain lines appear in both
        ' queries. With a plain line of 100, an FG line of 500 and RM lines of 200 and 300, the
        ' grid shows 100 and 500 while t1 becomes 600.
        If Session("transNo") = "" Then
            strSQL = "select p.serNo, " &
                        "       p.itemcd, " &
                        "       p.itemnm, " &
                        "       p.qty, " &
                        "       p.qty as openQty, " &
                        "       ifnull(p.UoMCode,'') as UoMCode, " &
                        "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " &
                        "       format(ifnull(p.unitPrice,0),6) as uprice, " &
                        "       ifnull(p.bomID,'0') as bomID, " &
                        "       ifnull(p.bomClass,'') as bomClass, " &
                        "       p.discount, " &
                        "       p.inventoryUoM, " &
                        "       p.ItemsPerUnit, " &
                        "       p.taxCode, " &
                        "       p.taxAmount, " &
                        "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " &
                        "       p.lineCurrency, " &
                        "       p.currencyCode, " &
                        "       p.wrhse" &
                        " From AProcurementl p Left Join Item I on p.itemcd = I.itmcode where p.transno='' " &
                        "       and p.lnstatus='' " &
                        "       and p.brcode='" & Session("brcode") & "'" &
                        "       and p.usercd='" & Session("usercd") & "' " &
                        "       and ( " &
                        "                (ifnull(p.bomID,'0') = 0) " &
                        "                or " &
                        "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='RM' " &
                        "           ) " &
                        "Order by p.dtAdded desc "
        Else
            strSQL = "select p.serNo, " &
                        "       p.itemcd, " &
                        "       p.itemnm, " &
                        "       p.qty, " &
                        "       ifnull(p.openQty,0) as openQty, " &
                        "       ifnull(p.UoMCode,'') as UoMCode, " &
                        "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " &
                        "       format(ifnull(p.unitPrice,0),6) as uprice, " &
                        "       ifnull(p.bomID,'0') as bomID, " &
                        "       ifnull(p.bomClass,'') as bomClass, " &
                        "       p.discount, " &
                        "       p.inventoryUoM, " &
                        "       p.ItemsPerUnit, " &
                        "       p.taxCode, " &
                        "       p.taxAmount, " &
                        "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " &
                        "       p.lineCurrency, " &
                        "       p.currencyCode, " &
                        "       p.wrhse, " &
                        "       p.lineID" &
                        " From AProcurementl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & MySqlHelper.EscapeString(CStr(Session("transNo"))) & "' " &
                        "       and ( " &
                        "                (ifnull(p.bomID,'0') = 0) " &
                        "                or " &
                        "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='RM' " &
                        "           ) " &
                        "Order by p.dtAdded desc "
        End If
        ' dt1 is never bound. It is only summed below.
        dt1 = base.GetSQLQuery(strSQL, Session("dbName"))

        Dim t1 As Double = 0
        Dim t2 As Double = 0

        ' Sums line totals and tax amounts over the RM/plain rows. With no rows, t1 and t2 stay 0
        ' and txtExchangeRate keeps its current text.
        For Each r As DataRow In dt1.Rows
            'compute
            t1 = t1 + CDbl(r("lineTotal"))
            t2 = t2 + CDbl(r("taxAmount"))

            ' The exchange rate is overwritten on every row, so the last row wins, which is the
            ' oldest line by dtAdded given the descending sort.
            txtExchangeRate.Text = FormatNumber(CDbl(r("exchangeRate")), 6)
        Next

        ' The document currency label mirrors the currency drop-down as it stands before any
        ' header load.
        txtDocCurrency.Text = cboCurrency.SelectedValue

        ' The lock depends on the grid rows (dt), not on the rows used for totals.
        If dt.Rows.Count > 0 Then

            cboDocType.Enabled = False
            txtExchangeRate.Enabled = False

        End If

        txtTotalBeforeDiscount.Text = t1

        ' Tax is converted only for a non-empty, non-PHP currency. With t2 = 10 and a rate of
        ' 56.5, the tax becomes 565. PHP and an empty selection keep t2 as is.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = t2
        ElseIf cboCurrency.SelectedValue <> "PHP" Then
            txtTax.Text = t2 * CDbl(txtExchangeRate.Text)
        Else
            txtTax.Text = t2
        End If

        ' Subtracting the tax, converted or not, from the summed line totals gives the
        ' before-discount figure. For example, t1 = 1130 and tax 130 leave 1000.
        txtTotalBeforeDiscount.Text = CDbl(txtTotalBeforeDiscount.Text) - CDbl(txtTax.Text)

        ' This must follow the tax assignment, because ComputeTotalPaymentDue reads txtTax and the
        ' other boxes as they stand.
        ComputeTotalPaymentDue()

    End Sub

    ''' <summary>
    ''' Normalises the four amount boxes and then derives the payment due from them. Formatting
    ''' comes first so that the final CDbl calls only ever see numeric text.
    ''' </summary>
    Public Sub ComputeTotalPaymentDue()

        'Format first
        If IsNumeric(txtTotalBeforeDiscount.Text) Then
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text), 6)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If

        If IsNumeric(txtDiscount.Text) Then
            txtDiscount.Text = FormatNumber(CDbl(txtDiscount.Text), 6)
        Else
            txtDiscount.Text = "0.00"
        End If

        If IsNumeric(txtFreight.Text) Then
            txtFreight.Text = FormatNumber(CDbl(txtFreight.Text), 6)
        Else
            txtFreight.Text = "0.00"
        End If

        If IsNumeric(txtTax.Text) Then
            txtTax.Text = FormatNumber(CDbl(txtTax.Text), 6)
        Else
            txtTax.Text = "0.00"
        End If

        ' Payment due equals before-discount plus freight plus tax minus discount. For example,
        ' 1000 + 50 + 130 − 20 = 1160.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text), 6)

    End Sub

    ''' <summary>
    ''' Loads the header of the transaction typed in txtTransNo into the form controls.
    ''' </summary>
    Public Sub ViewData()

        Dim base As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""

        ' A DRAFT status, compared without regard to case, looks the header up by draftNo. Any
        ' other status uses transno. Both lookups use the trimmed text of txtTransNo.
        If UCase(Session("stat")) = "DRAFT" Then
            ' Null document type and payment terms come back as empty text, and a null currency
            ' comes back as PHP, so the drop-down assignments below get a value.
            strSQL = "select    transno, " &
                            "   brcode, " &
                            "   status, " &
                            "   transDate, " &
                            "   remarks, " &
                            "   deliveryDate, " &
                            "   documentDate, " &
                            "   ifnull(doctype,'') as doctype, " &
                            "   ifnull(p.paymentTerms,'') as paymentTerms, " &
                            "   ifnull(p.currencyCode,'PHP') as currencyCode, " &
                            "   vendorContactPerson, " &
                            "   vendorRefNo, " &
                            "   totalBeforeDiscount, " &
                            "   budgetYear, " &
                            "   discount, " &
                            "   freight, " &
                            "   tax, " &
                            "   buyer, " &
                            "   totalPaymentDue" &
                            " From AProcurementh p Where p.draftNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"

        Else

            strSQL = "select    transno, " &
                            "   brcode, " &
                            "   status, " &
                            "   transDate, " &
                            "   remarks, " &
                            "   deliveryDate, " &
                            "   documentDate, " &
                            "   ifnull(doctype,'') as doctype, " &
                            "   ifnull(p.paymentTerms,'') as paymentTerms, " &
                            "   ifnull(p.currencyCode,'PHP') as currencyCode, " &
                            "   vendorContactPerson, " &
                            "   vendorRefNo, " &
                            "   totalBeforeDiscount, " &
                            "   budgetYear, " &
                            "   discount, " &
                            "   freight, " &
                            "   tax, " &
                            "   buyer, " &
                            "   totalPaymentDue" &
                            " From AProcurementh p Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"

        End If

        ' When no header row matches, the loop body never runs and every control keeps its
        ' previous value.
        dt = base.GetSQLQuery(strSQL, Session("dbName"))

        ' Only the first row is used, because the loop exits after filling the controls.
        For Each r As DataRow In dt.Rows

            lblStatus.Text = r("status")
            ' The three dates are shown in MM/dd/yyyy form.
            txtTransDate.Text = Format(CDate(r("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = r("remarks")
            txtDeliveryDate.Text = Format(CDate(r("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(r("documentDate")), "MM/dd/yyyy")
            cboDocType.SelectedValue = r("doctype")
            txtVendorRefNo.Text = r("vendorRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(CDbl(r("totalBeforeDiscount")), 6)
            txtDiscount.Text = FormatNumber(CDbl(r("discount")), 6)
            txtFreight.Text = FormatNumber(CDbl(r("freight")), 6)
            ' Unlike the other amounts, tax is copied as stored without six-decimal formatting.
            ' ComputeTotalPaymentDue would reformat it if called later.
            txtTax.Text = r("tax")
            txtTotalPaymentDue.Text = FormatNumber(CDbl(r("totalPaymentDue")), 6)
            txtBuyer.Text = r("buyer")
            cboBudgetYear.SelectedValue = r("BudgetYear")
            cboPaymentTerms.SelectedValue = r("paymentTerms")
            ' Setting the currency here changes the value that PopulateItems copies into
            ' txtDocCurrency and uses for the tax conversion, so calling ViewData before
            ' PopulateItems affects the totals.
            cboCurrency.SelectedValue = r("currencyCode")
            Exit For

        Next

    End Sub

    ''' <summary>
    ''' Puts the form back to a blank new document. Totals become "0", and the drop-downs return to
    ''' their first entry.
    ''' </summary>
    Public Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtDeliveryDate.Text = ""
        txtDocumentDate.Text = ""
        txtVendorCode.Text = ""
        txtVendorName.Text = ""
        cboDocType.SelectedIndex = 0
        txtVendorRefNo.Text = ""
        txtTotalBeforeDiscount.Text = "0"
        txtDiscount.Text = "0"
        txtFreight.Text = "0"
        txtTax.Text = "0"
        txtTotalPaymentDue.Text = "0"
        txtBuyer.Text = ""
        txtRemarks.Text = ""
        cboBudgetYear.SelectedIndex = 0
        cboPaymentTerms.SelectedIndex = 0

        'display settings
        cboCurrency.SelectedValue = "PHP"
        txtExchangeRate.Text = "1"
        txtDocCurrency.Text = cboCurrency.SelectedValue

    End Sub
    ''' <summary>
    ''' Turns editing of the header fields on or off together. Currency and exchange rate are not
    ''' touched here.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)

        txtDeliveryDate.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        ' PopulateItems disables cboDocType when the grid has rows. Calling EnableFields(True)
        ' afterwards re-enables it, so the order of these calls decides the final state.
        cboDocType.Enabled = mEnable
        txtVendorRefNo.Enabled = mEnable
        txtDiscount.Enabled = mEnable
        txtFreight.Enabled = mEnable
        txtTax.Enabled = mEnable
        txtBuyer.Enabled = mEnable
        txtRemarks.Enabled = mEnable

        ' Budget year can be edited only when enabling fields and no transaction number is in the
        ' session. In every other case it stays locked.
        If mEnable = True Then
            If Session("transNo") = "" Then
                cboBudgetYear.Enabled = True
            Else
                cboBudgetYear.Enabled = False
            End If
        Else
            cboBudgetYear.Enabled = False
        End If

        cboPaymentTerms.Enabled = mEnable

    End Sub

End Class
