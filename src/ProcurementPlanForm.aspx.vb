' Loads and totals the line items and header of a procurement plan page, choosing what to show by
' session state. PopulateItems checks whether Session("transNo") is empty. If it is, it reads the
' unsaved lines of the current branch and user. If not, it reads the lines of that transaction. It
' binds the non-BOM and 'FG' lines to gvList, then sums a second query over non-BOM and 'RM' lines
' into the tax and total boxes before handing off to ComputeTotalPaymentDue. ViewData fills the
' header controls from one header row keyed by txtTransNo. ClearFields and EnableFields reset and
' toggle those same header inputs.
Imports System.Data

Partial Public Class ProcurementPlanForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs two queries on the same line table: the first feeds the grid and the second feeds the
    ''' totals. Lines with no BOM (null or 0 bomID) match both filters, so they appear in the grid
    ''' and are also counted in the totals.
    ''' </summary>
    Sub PopulateItems()
        Dim xDataSet As DataTable = New DataTable
        Dim xSQL As String = ""
        Dim ap As New BasePage

        ' An empty transNo means a document that has not been saved yet. Its lines have an empty
        ' transno and lnstatus and are limited to the session's brcode and usercd, and openQty is
        ' simply copied from qty.
        If Session("transNo") = "" Then
            ' The filter reads as "bomID is 0, or (bomID is not 0 and bomClass is 'FG')" because
            ' AND binds tighter than OR. A row with bomID 5 and bomClass 'RM' is left out here and
            ' picked up by the second query. lineTotal takes lineTotalLocal when lineCurrency is
            ' 'PHP' and lineTotalForeign otherwise, with null turned into 0 and six decimals kept.
            xSQL = "select p.serNo," & _
                              "        p.itemcd," & _
                              "        p.itemnm," & _
                              "        p.qty," & _
                              "        p.qty as openQty," & _
                              "        ifnull(p.UoMCode,'') as UoMCode," & _
                              "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                              "        format(ifnull(p.unitPrice,0),6) as uprice," & _
                              "        ifnull(p.bomID,'0') as bomID," & _
                              "        ifnull(p.bomClass,'') as bomClass," & _
                              "        p.discount," & _
                              "        p.inventoryUoM," & _
                              "        p.ItemsPerUnit," & _
                              "        p.taxCode," & _
                              "        p.taxAmount," & _
                              "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal," & _
                              "        p.lineCurrency," & _
                              "        p.currencyCode," & _
                              "        p.wrhse," & _
                              "        p.lineID From Procurementl p Left Join Item I on p.itemcd = I.itmcode where p.transno=''" & _
                              "        and p.lnstatus=''" & _
                              "        and p.brcode='" & Session("brcode") & "'" & _
                              "       and p.usercd='" & Session("usercd") & "' " & _
                              "       and ( " & _
                              "                (ifnull(p.bomID,'0') = 0) " & _
                              "                or " & _
                              "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                              "           ) " & _
                              "Order by p.dtAdded desc "
        ElseIf UCase(Session("stat")) = "DRAFT" Then
            ' For a saved document only the transno filter applies, and openQty comes from its own
            ' column with null read as 0. The nested Replace doubles backslashes and single quotes
            ' so the session value stays inside the quoted literal.
            xSQL = "select p.serNo," & _
                              "        p.itemcd," & _
                              "        p.itemnm," & _
                              "        p.qty," & _
                              "        ifnull(p.openQty,0) as openQty," & _
                              "        ifnull(p.UoMCode,'') as UoMCode," & _
                              "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                              "        format(ifnull(p.unitPrice,0),6) as uprice," & _
                              "        ifnull(p.bomID,'0') as bomID," & _
                              "        ifnull(p.bomClass,'') as bomClass," & _
                              "        p.discount," & _
                              "        p.inventoryUoM," & _
                              "        p.ItemsPerUnit," & _
                              "        p.taxCode," & _
                              "        p.taxAmount," & _
                              "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal," & _
                              "        p.lineCurrency," & _
                              "        p.currencyCode," & _
                              "        p.wrhse," & _
                              "        p.lineID From Procurementl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & Replace(Replace(CStr(Session("transNo")), "\", "\\"), "'", "''") & "' " & _
                              "       and ( " & _
                              "                (ifnull(p.bomID,'0') = 0) " & _
                              "                or " & _
                              "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                              "           ) " & _
                              "Order by p.dtAdded desc "
        Else
            xSQL = "select p.serNo," & _
                              "        p.itemcd," & _
                              "        p.itemnm," & _
                              "        p.qty," & _
                              "        ifnull(p.openQty,0) as openQty," & _
                              "        ifnull(p.UoMCode,'') as UoMCode," & _
                              "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                              "        format(ifnull(p.unitPrice,0),6) as uprice," & _
                              "        ifnull(p.bomID,'0') as bomID," & _
                              "        ifnull(p.bomClass,'') as bomClass," & _
                              "        p.discount," & _
                              "        p.inventoryUoM," & _
                              "        p.ItemsPerUnit," & _
                              "        p.taxCode," & _
                              "        p.taxAmount," & _
                              "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal," & _
                              "        p.lineCurrency," & _
                              "        p.currencyCode," & _
                              "        p.wrhse," & _
                              "        p.lineID From Procurementl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & Replace(Replace(CStr(Session("transNo")), "\", "\\"), "'", "''") & "' " & _
                              "       and ( " & _
                              "                (ifnull(p.bomID,'0') = 0) " & _
                              "                or " & _
                              "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                              "           ) " & _
                              "Order by p.dtAdded desc "
        End If

        ' Rows come back newest first because of the dtAdded descending order, and the whole table
        ' becomes the grid's data source.
        xDataSet = ap.GetSQLQuery(xSQL, Session("dbName"))
        Me.gvList.DataSource = xDataSet
        Me.gvList.DataBind()

        ' The grid column at index 13 and the add button are shown only while building an unsaved
        ' document. The index follows the column order in gvList, so reordering the columns
        ' changes which one this toggles.
        If Session("transNo") = "" Then
            Me.gvList.Columns(13).Visible = True
            Me.btnAddItem.Visible = True
        Else
            Me.gvList.Columns(13).Visible = False
            Me.btnAddItem.Visible = False
        End If

        'get raw materials

        Dim xDataRM As DataTable = New DataTable
        ' Same shape as the grid query, but the BOM branch keeps 'RM' rows instead of 'FG' rows,
        ' so these lines are summed rather than displayed.
        If Session("transNo") = "" Then
            xSQL = "select p.serNo," & _
                              "        p.itemcd," & _
                              "        p.itemnm," & _
                              "        p.qty," & _
                              "        p.qty as openQty," & _
                              "        ifnull(p.UoMCode,'') as UoMCode," & _
                              "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                              "        format(ifnull(p.unitPrice,0),6) as uprice," & _
                              "        ifnull(p.bomID,'0') as bomID," & _
                              "        ifnull(p.bomClass,'') as bomClass," & _
                              "        p.discount," & _
                              "        p.inventoryUoM," & _
                              "        p.ItemsPerUnit," & _
                              "        p.taxCode," & _
                              "        p.taxAmount," & _
                              "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal," & _
                              "        p.lineCurrency," & _
                              "        p.currencyCode," & _
                              "        p.wrhse From Procurementl p Left Join Item I on p.itemcd = I.itmcode where p.transno=''" & _
                              "        and p.lnstatus=''" & _
                              "        and p.brcode='" & Session("brcode") & "'" & _
                              "       and p.usercd='" & Session("usercd") & "' " & _
                              "       and ( " & _
                              "                (ifnull(p.bomID,'0') = 0) " & _
                              "                or " & _
                              "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='RM' " & _
                              "           ) " & _
                              "Order by p.dtAdded desc "
        Else
            xSQL = "select p.serNo," & _
                                             "        p.itemcd," & _
                                             "        p.itemnm," & _
                                             "        p.qty," & _
                                             "        ifnull(p.openQty,0) as openQty," & _
                                             "        ifnull(p.UoMCode,'') as UoMCode," & _
                                             "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                                             "        format(ifnull(p.unitPrice,0),6) as uprice," & _
                                             "        ifnull(p.bomID,'0') as bomID," & _
                                             "        ifnull(p.bomClass,'') as bomClass," & _
                                             "        p.discount," & _
                                             "        p.inventoryUoM," & _
                                             "        p.ItemsPerUnit," & _
                                             "        p.taxCode," & _
                                             "        p.taxAmount," & _
                                             "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal," & _
                                             "        p.lineCurrency," & _
                                             "        p.currencyCode," & _
                                             "        p.wrhse," & _
                                             "        p.lineID From Procurementl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & Replace(Replace(CStr(Session("transNo")), "\", "\\"), "'", "''") & "' " & _
                                             "       and ( " & _
                                             "                (ifnull(p.bomID,'0') = 0) " & _
                                             "                or " & _
                                             "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='RM' " & _
                                             "           ) " & _
                                             "Order by p.dtAdded desc "
        End If

        ' Each row's lineTotal and taxAmount is added to a running sum. txtExchangeRate ends up
        ' holding the last row's rate, and stays unchanged when there are no rows.
        xDataRM = ap.GetSQLQuery(xSQL, Session("dbName"))
        Dim xTotalAmount As Double = 0
        Dim xTaxAmount As Double = 0

        For Each xRow As DataRow In xDataRM.Rows
            xTotalAmount += xRow("lineTotal")
            xTaxAmount += xRow("taxAmount")
            txtExchangeRate.Text = FormatNumber(xRow("exchangeRate"), 6)
        Next

        ' txtDocCurrency mirrors whatever currency is currently selected in the combo.
        txtDocCurrency.Text = Me.cboCurrency.SelectedValue
        ' The lock depends on the grid rows, not the summed rows. Once any grid line exists, the
        ' document type and exchange rate can no longer be edited.
        If xDataSet.Rows.Count > 0 Then
            Me.cboDocType.Enabled = False
            Me.txtExchangeRate.Enabled = False
        End If
        ' Holds the raw sum of lineTotal for now; the tax is taken out of it a few lines further
        ' down.
        txtTotalBeforeDiscount.Text = xTotalAmount


        ' A blank currency or 'PHP' keeps the tax as summed. Any other currency multiplies it by
        ' the exchange rate, so a tax of 10 at a rate of 56.5 becomes 565.
        If cboCurrency.SelectedValue = "" Then
            txtTax.Text = xTaxAmount
        ElseIf cboCurrency.SelectedValue <> "PHP" Then
            txtTax.Text = xTaxAmount * txtExchangeRate.Text
        Else
            txtTax.Text = xTaxAmount
        End If

        ' The total before discount becomes the line sum less the tax. For example, lines summing
        ' to 1120 with a tax of 120 leave 1000, which ComputeTotalPaymentDue then formats and
        ' carries into the amount due.
        txtTotalBeforeDiscount.Text = txtTotalBeforeDiscount.Text - txtTax.Text
        ComputeTotalPaymentDue()

    End Sub

    ''' <summary>
    ''' First rewrites each amount box as six-decimal text, turning anything non-numeric into
    ''' "0.00". It then adds the before-discount total, freight and tax and subtracts the discount.
    ''' For example, 1000 + 50 + 120 − 20 gives 1,150.000000 under a locale that groups digits.
    ''' </summary>
    Sub ComputeTotalPaymentDue()
        If IsNumeric(txtTotalBeforeDiscount.Text) Then
            txtTotalBeforeDiscount.Text = FormatNumber(txtTotalBeforeDiscount.Text, 6)
        Else
            txtTotalBeforeDiscount.Text = "0.00"
        End If

        If IsNumeric(txtDiscount.Text) Then
            txtDiscount.Text = FormatNumber(txtDiscount.Text, 6)
        Else
            txtDiscount.Text = "0.00"
        End If

        If IsNumeric(txtFreight.Text) Then
            txtFreight.Text = FormatNumber(txtFreight.Text, 6)
        Else
            txtFreight.Text = "0.00"
        End If

        If IsNumeric(txtTax.Text) Then
            txtTax.Text = FormatNumber(txtTax.Text, 6)
        Else
            txtTax.Text = "0.00"
        End If


        ' Every CDbl here gets numeric text because the checks above have already normalised all
        ' four boxes.
        txtTotalPaymentDue.Text = FormatNumber(CDbl(txtTotalBeforeDiscount.Text) + CDbl(txtFreight.Text) + CDbl(txtTax.Text) - CDbl(txtDiscount.Text), 6)

    End Sub

    ''' <summary>
    ''' Looks up the header by the trimmed txtTransNo. When the session status is DRAFT it matches
    ''' the draftNo column, otherwise the transno column. The same escaping as the line queries is
    ''' applied to the key.
    ''' </summary>
    Sub ViewData()
        Dim xSQL As String = ""
        Dim ap As New BasePage
        Dim xDataSet As DataTable = New DataTable

        If UCase(Session("stat")) = "DRAFT" Then
            xSQL = "select    transno," & _
                   "    brcode," & _
                   "    status," & _
                   "    transDate," & _
                   "    remarks," & _
                   "    deliveryDate," & _
                   "    documentDate," & _
                   "    vendorcode," & _
                   "    ifnull(v.vendorname,'') as supplier," & _
                   "    ifnull(doctype,'') as doctype," & _
                   "    ifnull(p.paymentTerms,'') as paymentTerms," & _
                   "    ifnull(p.currencyCode,'PHP') as currencyCode," & _
                   "    vendorContactPerson," & _
                   "    vendorRefNo," & _
                   "    totalBeforeDiscount," & _
                   "    departmentCode," & _
                   "    budgetYear," & _
                   "    discount," & _
                   "    freight," & _
                   "    tax," & _
                   "    buyer," & _
                   "    totalPaymentDue From Procurementh p Left Join vendor V on p.vendorcode = V.code Where p.draftNo='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "'"
        Else
            xSQL = "select    transno," & _
                   "    brcode," & _
                   "    status," & _
                   "    transDate," & _
                   "    remarks," & _
                   "    deliveryDate," & _
                   "    documentDate," & _
                   "    vendorcode," & _
                   "    ifnull(v.vendorname,'') as supplier," & _
                   "    ifnull(doctype,'') as doctype," & _
                   "    ifnull(p.paymentTerms,'') as paymentTerms," & _
                   "    ifnull(p.currencyCode,'PHP') as currencyCode," & _
                   "    vendorContactPerson," & _
                   "    vendorRefNo," & _
                   "    totalBeforeDiscount," & _
                   "    departmentCode," & _
                   "    budgetYear," & _
                   "    discount," & _
                   "    freight," & _
                   "    tax," & _
                   "    buyer," & _
                   "    totalPaymentDue From Procurementh p Left Join vendor V on p.vendorcode = V.code Where p.transno='" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "'"

        End If

        ' Only the first returned row is used, because the loop exits after one pass. If no row
        ' matches, every header control keeps its current value.
        xDataSet = ap.GetSQLQuery(xSQL, Session("dbName"))

        For Each xRow As DataRow In xDataSet.Rows
            lblStatus.Text = xRow("status")

            ' Dates are shown as MM/dd/yyyy. CDate needs a real date value, so a null transDate,
            ' deliveryDate or documentDate would raise an error here.
            txtTransDate.Text = Format(CDate(xRow("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = xRow("remarks")
            txtDeliveryDate.Text = Format(CDate(xRow("deliveryDate")), "MM/dd/yyyy")
            txtDocumentDate.Text = Format(CDate(xRow("documentDate")), "MM/dd/yyyy")
            txtVendorCode.Text = xRow("vendorcode")
            txtVendorName.Text = xRow("supplier")
            ' A DropDownList rejects a SelectedValue that is not among its items. This line and
            ' the other combo assignments below therefore need the stored codes to exist in each
            ' list.
            cboDocType.SelectedValue = xRow("doctype")
            txtVendorRefNo.Text = xRow("vendorRefNo")
            txtTotalBeforeDiscount.Text = FormatNumber(xRow("totalBeforeDiscount"), 6)
            txtDiscount.Text = FormatNumber(xRow("discount"), 6)
            txtFreight.Text = FormatNumber(xRow("freight"), 6)
            ' Unlike the other amounts, the tax is assigned as stored, without six-decimal
            ' formatting.
            txtTax.Text = xRow("tax")
            txtTotalPaymentDue.Text = FormatNumber(xRow("totalPaymentDue"), 6)
            txtBuyer.Text = xRow("buyer")
            cboDepartment.SelectedValue = xRow("departmentcode")
            cboBudgetYear.SelectedValue = xRow("BudgetYear")
            cboPaymentTerms.SelectedValue = xRow("paymentTerms")
            ' A missing currency arrives as 'PHP' because of the ifnull in the query. A missing
            ' vendor arrives as an empty supplier name because of the left join.
            cboCurrency.SelectedValue = xRow("currencyCode")

            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Puts the header back to new-document defaults: amount boxes at "0", the current year as
    ''' budget year, currency 'PHP' with an exchange rate of 1. The current year has to be one of
    ''' cboBudgetYear's items for the assignment to succeed.
    ''' </summary>
    Sub ClearFields()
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
        cboDepartment.SelectedIndex = 0
        cboBudgetYear.SelectedValue = Year(Now)
        cboPaymentTerms.SelectedIndex = 0
        cboCurrency.SelectedValue = "PHP"
        txtExchangeRate.Text = "1"
        ' Copied after cboCurrency is set to 'PHP', so the document-currency box matches the reset
        ' currency; running it earlier would keep the old one.
        txtDocCurrency.Text = Me.cboCurrency.SelectedValue
        cboWarehouse.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Turns the editable header inputs on or off together. The transaction number, vendor boxes,
    ''' currency combo and exchange rate are not touched. cboDocType is switched here, but
    ''' PopulateItems disables it again whenever the grid has rows, so the call order decides its
    ''' final state.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)

        Me.txtDeliveryDate.Enabled = mEnable
        Me.txtDocumentDate.Enabled = mEnable
        Me.cboDocType.Enabled = mEnable
        Me.txtVendorRefNo.Enabled = mEnable
        Me.txtDiscount.Enabled = mEnable
        Me.txtFreight.Enabled = mEnable
        Me.txtTax.Enabled = mEnable
        Me.txtBuyer.Enabled = mEnable
        Me.txtRemarks.Enabled = mEnable
        Me.cboDepartment.Enabled = mEnable
        Me.cboBudgetYear.Enabled = mEnable
        Me.cboPaymentTerms.Enabled = mEnable
        Me.cboWarehouse.Enabled = mEnable
    End Sub

End Class
