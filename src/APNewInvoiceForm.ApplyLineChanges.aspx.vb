Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Applies the user's edits to every grid line of the draft invoice. Each data row is
    ''' validated, then its discount, VAT, withholding and line totals are recomputed from the row's
    ''' controls, the apinvoicel row is updated by its ID, and the ApInvoiceWTax summary is rebuilt.
    ''' A failed check shows a popup and leaves the handler at once. Rows processed before the
    ''' failing one keep their database updates, later rows are untouched, and the grid stays in
    ''' edit mode.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim sSQL As String = ""
        ' This single BasePage instance runs every query and statement here against the database
        ' named in Session("dbName").
        Dim BP As New BasePage

        ' With no rows there is nothing to recompute, so the handler stops before touching the
        ' database.
        If gvList.Rows.Count = 0 Then
            ShowPopupMessage("Kindly add an item before applying any changes.", "No Items in the list")
            Exit Sub
        End If

        ' A default VAT-inclusive choice must be made before any line is processed, although the
        ' per-line cboVATInc values are what drive the calculations below.
        If cboDefVatInc.SelectedValue = "" Then
            ShowPopupMessage("Please select default vat inc.", "No default vat inc")
            Exit Sub
        End If

        Dim vendorcode As String = txtVendorCode.Text
        Dim vendor As New DataTable
        Dim prcCode As String = ""
        Dim rvcode As String = ""
        Dim brCode As String = ""
        Dim doctype As String = ""
        Dim exchangeRate As Double = 0.0
        Dim defWtxCode As String = "E"
        ' Holds the withholding code read from the vendor record during each row's tax lookup. It
        ' persists across rows, and if it is still empty after the loop, no ApInvoiceWTax row is
        ' inserted.
        Dim wtxcode As String = ""
        ' Running sum of each processed row's withholding amount, later stored in the WTAmnt
        ' columns of the ApInvoiceWTax row.
        Dim doctotal As Double = 0.0
        ' Base type of the last withholding rate read; only its first letter, upper-cased, is
        ' stored.
        Dim wtxBaseType As String = ""
        ' Holds the withholding category of the last rate read, which is stored as Category.
        Dim rvname As String = ""
        ' Running sum of each line's withholding base (the amount the withholding rate is applied
        ' to), stored as the taxable amounts of the ApInvoiceWTax row.
        Dim taxTotal As Double = 0.0
        ' Holds the withholding record's account column, not a currency; it is written to the
        ' Account column.
        Dim docCurrency As String = ""
        ' Rate of the last withholding record read, stored as Rate in the summary row.
        Dim wtxrate As Double = 0.0

        'get vendor level dats
        sSQL = "SELECT '' as u_cost_center, " & _
            "       c.ECVatGroup, " & _
            "       ifnull((select rate from taxgroup where code=c.ECVatGroup) ,0) as taxrate, " & _
            "       IFNULL((select s.U_SalesEmpCode from salesemp s join Vendor ct on ct.slpcode=s.sempcd where ct.code = '" & Replace(Trim(txtVendorCode.Text), "'", "''") & "'),'') as U_SalesEmpCode, " & _
            "       'ALL' as u_brand From Vendor c Where c.code = '" & Replace(vendorcode, "'", "''") & "'"
        ' Cost center and brand come back as the constants '' and 'ALL', and the sales employee
        ' code is resolved through the vendor's slpcode; quotes in the vendor code are doubled
        ' before embedding.
        vendor = BP.GetSQLQuery(sSQL, Session("dbName"))

        ' Only the first row is read. If the vendor code matches nothing, prcCode, rvcode and
        ' brCode keep their empty defaults.
        For Each dr As Object In vendor.Rows
            prcCode = dr("u_cost_center")
            rvcode = dr("U_SalesEmpCode")
            brCode = dr("u_brand")
            Exit For
        Next

        For Each gvr As GridViewRow In gvList.Rows
            ' Header, footer and pager rows are skipped; only data rows carry the controls looked
            ' up below.
            If gvr.RowType = DataControlRowType.DataRow Then
                ' The item code comes from cell 1's text and is used only inside messages, with
                ' quotes stripped.
                Dim itemCode As String = gvr.Cells(1).Text
                ' Each editable control is paired with a label holding the value as bound from the
                ' database, and the pairs are compared further down. The code relies on every
                ' control existing in the row template, since TryCast yields Nothing for a missing
                ' one and reading its properties would then throw.
                Dim itemDesc As TextBox = TryCast(gvr.Cells(0).FindControl("txtDescription"), TextBox)
                Dim itemDesc_2 As Label = TryCast(gvr.Cells(0).FindControl("lblDescription"), Label)
                Dim unitPrice As TextBox = TryCast(gvr.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim unitPrice_2 As Label = TryCast(gvr.Cells(0).FindControl("lblUnitPrice"), Label)
                Dim itemQty As TextBox = TryCast(gvr.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim itemQty_2 As Label = TryCast(gvr.Cells(0).FindControl("lblItemQty"), Label)
                Dim bomClass As Label = TryCast(gvr.Cells(0).FindControl("lblBomClass"), Label)
                Dim bomID As Label = TryCast(gvr.Cells(0).FindControl("lblBomID"), Label)
                Dim taxcode As DropDownList = TryCast(gvr.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim taxcode_2 As Label = TryCast(gvr.Cells(0).FindControl("lblTaxCode"), Label)
                Dim uom As DropDownList = TryCast(gvr.Cells(0).FindControl("cboGvUom"), DropDownList)
                Dim uom_2 As Label = TryCast(gvr.Cells(0).FindControl("lblUOM"), Label)
                ' When lblUOM holds "-1" the unit of measure is typed into txtUOM instead of being
                ' chosen from cboGvUom.
                Dim uom_2o As TextBox = CType(gvr.Cells(0).FindControl("txtUOM"), TextBox)
                Dim itemsPerUnitLbl As Label = CType(gvr.Cells(0).FindControl("lblItemsPerUnit"), Label)
                Dim itemsPerUnit_2 As TextBox = CType(gvr.Cells(0).FindControl("txtItemsPerUnit"), TextBox)
                Dim wrhse As DropDownList = TryCast(gvr.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim wrhse_2 As Label = TryCast(gvr.Cells(0).FindControl("lblWrhse"), Label)
                Dim discount As TextBox = TryCast(gvr.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim discount_2 As Label = TryCast(gvr.Cells(0).FindControl("lblDiscount"), Label)
                ' Item group, inventory UOM and the row ID are searched from cell 15 rather than
                ' cell 0.
                Dim itemGroup As Label = TryCast(gvr.Cells(15).FindControl("lblItemGroup"), Label)
                Dim invtoryUOM As Label = TryCast(gvr.Cells(15).FindControl("lblInventoryUoM"), Label)
                ' lblID carries the apinvoicel row ID, which is the only key used by the line
                ' UPDATE.
                Dim getApInvoiceDID As Label = TryCast(gvr.Cells(15).FindControl("lblID"), Label)
                Dim apInvoiceDID As String = getApInvoiceDID.Text

                Dim ocrCode As TextBox = TryCast(gvr.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim ocrCode2 As TextBox = TryCast(gvr.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim ocrCode3 As TextBox = TryCast(gvr.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim ocrCode4 As TextBox = TryCast(gvr.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim ocrCode5 As TextBox = TryCast(gvr.Cells(0).FindControl("txtOcrCode5"), TextBox)

                ' Original dimension codes, compared with the five text boxes above.
                Dim ocrCode_O As Label = TryCast(gvr.Cells(0).FindControl("lblOcrCode"), Label)
                Dim ocrCode2_O As Label = TryCast(gvr.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim ocrCode3_O As Label = TryCast(gvr.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim ocrCode4_O As Label = TryCast(gvr.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim ocrCode5_O As Label = TryCast(gvr.Cells(0).FindControl("lblOcrCode5"), Label)
                Dim vatInc As DropDownList = TryCast(gvr.Cells(0).FindControl("cboVATInc"), DropDownList)
                Dim vatInc_2 As Label = TryCast(gvr.Cells(0).FindControl("lblVATInc"), Label)
                ' A cboGvWtax value of "Y" turns on the withholding calculation for this line, and
                ' its value is also saved to the Wtax column.
                Dim gvWtax As DropDownList = TryCast(gvr.Cells(0).FindControl("cboGvWtax"), DropDownList)
                Dim gvWtax_O As Label = TryCast(gvr.Cells(0).FindControl("lblGvWtax"), Label)

                'For custom fields
                Dim customStrData As String = ""
                ' Custom line fields become "U_alias = 'value'," fragments that are spliced into
                ' the UPDATE just before taxAmount, so every fragment must end with a comma. For
                ' example, aliasID "Color" with text "Red" yields "U_Color = 'Red',". The fragment
                ' list is rebuilt for each row.
                Dim otherFields As New DataTable
                otherFields = CustomFields(g_TableNameLine)
                ' Fields whose data type or validation type matches none of the cases below add
                ' nothing to the fragment list.
                For Each dr As Object In otherFields.Rows
                    Dim newField As TextBox
                    Dim ddlBox As DropDownList
                    ' For alphanumeric fields, validation "N" reads a free-text box and "V" reads
                    ' a dropdown; quotes are doubled and surrounding spaces trimmed.
                    If dr("dataType") = "A" Then    'if Alphanumeric
                        Select Case dr("validationType")
                            Case "N"
                                newField = TryCast(gvr.Cells(0).FindControl("txtU_" & dr("aliasID")), TextBox)
                                If Trim(customStrData) = "" Then
                                    customStrData = "U_" & dr("aliasID") & " = '" & Trim(Replace(newField.Text, "'", "''")) & "',"
                                Else
                                    customStrData = customStrData & "U_" & dr("aliasID") & " = '" & Trim(Replace(newField.Text, "'", "''")) & "',"
                                End If
                            Case "V"
                                ddlBox = TryCast(gvr.Cells(0).FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If Trim(customStrData) = "" Then
                                    customStrData = "U_" & dr("aliasID") & " = '" & Trim(Replace(ddlBox.SelectedValue, "'", "''")) & "',"
                                Else
                                    customStrData = customStrData & "U_" & dr("aliasID") & " = '" & Trim(Replace(ddlBox.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf dr("dataType") = "N" Then    'if Numeric
                        ' Numeric values are converted with CDbl but are still written inside
                        ' quotes. A non-numeric text box stops the whole handler.
                        Select Case dr("validationType")
                            Case "N"    'if Numeric
                                newField = TryCast(gvr.Cells(0).FindControl("txtU_" & dr("aliasID")), TextBox)
                                If IsNumeric(newField.Text) Then
                                    If Trim(customStrData) = "" Then
                                        customStrData = "U_" & dr("aliasID") & " = '" & CDbl(newField.Text) & "',"
                                    Else
                                        customStrData = customStrData & "U_" & dr("aliasID") & " = '" & CDbl(newField.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                            Case "V"    'if Valid values
                                ddlBox = TryCast(gvr.Cells(0).FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If IsNumeric(ddlBox.SelectedValue) Then
                                    If Trim(customStrData) = "" Then
                                        customStrData = "U_" & dr("aliasID") & " = '" & CDbl(ddlBox.SelectedValue) & "', "
                                    Else
                                        customStrData = customStrData & "U_" & dr("aliasID") & " = '" & CDbl(ddlBox.SelectedValue) & "', "
                                    End If
                                Else
                                    ' The message is shown without leaving the handler; this field
                                    ' contributes no fragment and the row carries on.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next

                ' For service documents, a non-numeric quantity is replaced by 1, and items per
                ' unit is also set to 1, in the text boxes themselves, so later numeric checks and
                ' CDbl calls pass. For other document types the handler stops.
                If Not IsNumeric(itemQty.Text) Then
                    If cboDocType.SelectedValue = "Service" Then
                        itemQty.Text = 1
                        itemsPerUnit_2.Text = 1
                    Else
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemCode, "'", ""), "Invalid quantity")
                        Exit Sub
                    End If
                Else
                    ' For rows with a numeric quantity, a "-1" UOM label means the typed UOM must
                    ' be non-empty; otherwise the UOM dropdown selection must have text. Service
                    ' documents skip both UOM checks but not the tax-code check.
                    If uom_2.Text = "-1" And uom_2o.Text = "" And cboDocType.SelectedValue <> "Service" Then
                        ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemCode, "'", ""), "Invalid Unit of Measure")
                        Exit Sub
                    ElseIf taxcode.SelectedItem.Text = "" Then
                        ShowPopupMessage("You have entered/selected an invalid Tax Code for item code " & Replace(itemCode, "'", ""), "Invalid Tax Code")
                        Exit Sub
                    ElseIf uom_2.Text <> "-1" And cboDocType.SelectedValue <> "Service" Then
                        If uom.SelectedItem.Text = "" Then
                            ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemCode, "'", ""), "Invalid Unit of Measure")
                            Exit Sub
                        End If
                    End If
                End If

                Dim errMsg As String = ""
                ' ValidateDimension receives the row and the grid. When it fails, the text it
                ' leaves in errMsg is shown and the handler stops.
                If Not ValidateDimension(gvr, gvList, errMsg) Then
                    ShowPopupMessage(errMsg, "No Entry")
                    Exit Sub
                End If

                ' The quantity is numeric by this point. Rows with a negative quantity are not
                ' updated, but they still reach the ApInvoiceWTax rebuild further down.
                If CDbl(itemQty.Text) >= 0 Then 'quantity must not be less than zero
                    ' Finished goods with a bill of materials take this branch, which also
                    ' rescales their raw-material lines. bomID must hold a number, because CDbl is
                    ' evaluated on it for every row.
                    If CDbl(bomID.Text) > 0 And UCase(bomClass.Text) = "FG" Then    'if item is a finished good with bom
                        ' Quantity, price and discount must be numeric, and the UOM and tax-code
                        ' rules are applied again; each failure stops the handler.
                        If Not IsNumeric(itemQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        ElseIf Not IsNumeric(unitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemCode, "'", ""), "Invalid unit price")
                            Exit Sub
                        ElseIf Not IsNumeric(discount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemCode, "'", ""), "Invalid Discount %")
                            Exit Sub
                        ElseIf uom_2.Text = "-1" And uom_2o.Text = "" And cboDocType.SelectedValue <> "Service" Then
                            ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemCode, "'", ""), "Invalid Unit of Measure")
                            Exit Sub
                        ElseIf taxcode.SelectedItem.Text = "" Then
                            ShowPopupMessage("You have entered/selected an invalid Tax Code for item code " & Replace(itemCode, "'", ""), "Invalid Tax Code")
                            Exit Sub
                        ElseIf uom_2.Text <> "-1" And cboDocType.SelectedValue <> "Service" Then
                            If uom.SelectedItem.Text = "" Then
                                ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemCode, "'", ""), "Invalid Unit of Measure")
                                Exit Sub
                            End If
                        End If
                        ' The last clause holds whenever the outer quantity test passed. The block
                        ' below therefore runs for every finished good with a bill of materials,
                        ' whether or not a field differs from its label.
                        If itemQty.Text <> itemQty_2.Text Or _
                            unitPrice.Text <> unitPrice_2.Text Or _
                            discount.Text <> discount_2.Text Or _
                            taxcode.SelectedValue <> taxcode_2.Text Or _
                            uom.SelectedValue <> uom_2.Text Or _
                            ocrCode.Text <> ocrCode_O.Text Or _
                            ocrCode2.Text <> ocrCode2_O.Text Or _
                            ocrCode3.Text <> ocrCode3_O.Text Or _
                            ocrCode4.Text <> ocrCode4_O.Text Or _
                            ocrCode5.Text <> ocrCode5_O.Text Or _
                            Trim(itemDesc.Text) <> Trim(itemDesc_2.Text) Or _
                            wrhse.SelectedValue <> wrhse_2.Text Or _
                            CDbl(itemQty.Text) >= 0 Then

                            ' The same numeric, UOM and tax-code checks are evaluated once more
                            ' before any arithmetic uses CDbl on these fields.
                            If Not IsNumeric(itemQty.Text) Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemCode, "'", ""), "Invalid quantity")
                                Exit Sub
                            ElseIf Not IsNumeric(unitPrice.Text) Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemCode, "'", ""), "Invalid unit price")
                                Exit Sub
                            ElseIf Not IsNumeric(discount.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemCode, "'", ""), "Invalid Discount %")
                                Exit Sub
                            ElseIf uom_2.Text = "-1" And uom_2o.Text = "" And cboDocType.SelectedValue <> "Service" Then
                                ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemCode, "'", ""), "Invalid Unit of Measure")
                                Exit Sub
                            ElseIf taxcode.SelectedItem.Text = "" Then
                                ShowPopupMessage("You have entered/selected an invalid Tax Code for item code " & Replace(itemCode, "'", ""), "Invalid Tax Code")
                                Exit Sub
                            ElseIf uom_2.Text <> "-1" And cboDocType.SelectedValue <> "Service" Then
                                If uom.SelectedItem.Text = "" Then
                                    ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemCode, "'", ""), "Invalid Unit of Measure")
                                    Exit Sub
                                End If
                            End If

                            Dim Unitprice_fc As Double = 0.0

                            'get exchange rate and convert local to foreign
                            If cboCurrency.SelectedValue = "PHP" Then
                                Unitprice_fc = CDbl(unitPrice.Text)
                            Else
                                ' For any currency other than PHP, a non-numeric or zero exchange
                                ' rate is reset to 1 in the text box itself. The reset therefore
                                ' affects every later row and the stored exchangeRate.
                                If Not IsNumeric(txtExchangeRate.Text) Then
                                    txtExchangeRate.Text = "1"
                                End If
                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                Unitprice_fc = CDbl(unitPrice.Text) * CDbl(txtExchangeRate.Text)
                            End If

                            ' These are the working values for this line. Itemsperunit_O starts at
                            ' 1, so service lines store 1.
                            Dim Itemsperunit_O As Double = 1.0
                            Dim UoMCode_O As String = ""
                            Dim InvtryUOM_0 As String = ""
                            Dim discount_O As Double = 0.0
                            Dim wtaxcode_0 As String = ""
                            Dim wtaxval_O As String = ""

                            Dim taxinc_0 As Double = 0.0
                            Dim taxtotal_O As Double = 0.0
                            ' The currencyCode column is written as "PHP" from linecurr, while
                            ' lineCurrency receives the selected document currency.
                            Dim linecurr As String = "PHP"
                            Dim linetotal_O As Double = 0.0
                            Dim linetotfc_O As Double = 0.0
                            Dim wtaxamount_O As Double = 0.0

                            Dim taxcodes As New DataTable

                            ' Returns the tax group's rate together with the vendor's withholding
                            ' code. When the selected tax code matches no TaxGroup row, the loop
                            ' below never runs: the line is saved with a blank taxCode and no VAT,
                            ' and wtxcode keeps whatever an earlier row set.
                            sSQL = "select  ifnull(t.name,'') as taxName, " & _
                                "         ifnull((SELECT wTCode from Vendor where code='" & MySqlHelper.EscapeString(txtVendorCode.Text) & "'),'') as wTCode, " & _
                                "         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & Replace(Trim(taxcode.SelectedValue), "'", "''") & "' "
                            taxcodes = BP.GetSQLQuery(sSQL, Session("dbName"))

                            For Each dr As Object In taxcodes.Rows
                                wtaxcode_0 = taxcode.SelectedValue
                                taxinc_0 = dr("rate")
                                wtxcode = dr("wTCode")
                            Next

                            ' "L" marks a line whose tax group was found, and only such lines can
                            ' get VAT.
                            If Trim(wtaxcode_0) = "" Then
                                wtaxval_O = "E"
                            Else
                                wtaxval_O = "L"
                            End If

                            ' Service lines have no UOM and one item per unit. Otherwise the UOM
                            ' is either the typed text or the part of the dropdown value before
                            ' the first "<"; for example, "PCS<12" gives "PCS".
                            If cboDocType.SelectedValue = "Service" Then
                                UoMCode_O = ""
                                InvtryUOM_0 = ""
                                Itemsperunit_O = 1
                            Else
                                If uom_2.Text = "-1" Then
                                    UoMCode_O = Trim(uom_2o.Text)
                                Else
                                    Dim str() As String = uom.SelectedValue.Split("<"c)
                                    UoMCode_O = str(0)
                                End If
                                ' The inventory UOM comes from the bound label, not from user
                                ' input.
                                InvtryUOM_0 = invtoryUOM.Text
                                ' Items per unit is checked only here in this branch, after the
                                ' other checks have passed.
                                If Not IsNumeric(itemsPerUnit_2.Text) Then
                                    ShowPopupMessage("You have entered an invalid Items per Unit for item code " & Replace(itemCode, "'", ""), "Invalid Items per Unit")
                                    Exit Sub
                                End If
                                Itemsperunit_O = CDbl(itemsPerUnit_2.Text)
                            End If

                            ' The discount is converted from a percentage to an amount. Price 100,
                            ' quantity 3 and discount 10 give 100 × 3 × 0.10 = 30.
                            discount_O = CDbl(unitPrice.Text) * CDbl(itemQty.Text) * (CDbl(discount.Text) / 100)

                            ' VAT is computed on the discounted amount. Continuing the example
                            ' with a 12% rate and a net of 270, VAT-inclusive extracts 270 − 270 /
                            ' 1.12 ≈ 28.93, while VAT-exclusive adds 270 × 0.12 = 32.40. Lines
                            ' with a zero rate or no tax group get 0.
                            If taxinc_0 > 0 And wtaxval_O = "L" Then
                                If UCase(vatInc.SelectedValue) = "Y" Then
                                    taxtotal_O = (CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O - ((CDbl(unitPrice.Text) * CDbl(itemQty.Text) - discount_O) / (1 + (taxinc_0 / 100)))
                                Else
                                    taxtotal_O = (CDbl(unitPrice.Text) * CDbl(itemQty.Text) - discount_O) * (taxinc_0 / 100)
                                End If
                            Else
                                taxtotal_O = 0
                            End If

                            'get wtax code
                            If gvWtax.SelectedValue = "Y" Then
                                ' Withholding uses the latest rate for wtxcode whose effective
                                ' date is before now. With Limit 1 the loop runs at most once, and
                                ' when no rate exists the amount stays 0.
                                Dim wTaxAcct As New DataTable

                                sSQL = "Select Rate, " & _
                                        "       category, " & _
                                        "       account, " & _
                                        "       BaseType FRom withholdingtax Where wtcode = '" & wtxcode & "' " & _
                                        "   and effecDate < now() Order by effecdate desc Limit 1"
                                wTaxAcct = BP.GetSQLQuery(sSQL, Session("dbName"))

                                ' The rate's base type, category, rate and account go into
                                ' method-level variables for the ApInvoiceWTax row, so the last
                                ' line that reads a rate decides them.
                                For Each dr As Object In wTaxAcct.Rows
                                    wtxBaseType = Trim(dr("BaseType"))
                                    rvname = Trim(dr("category"))
                                    wtxrate = CDbl(dr("Rate"))
                                    docCurrency = Trim(dr("account"))

                                    ' Base type "N" withholds on the amount without VAT: inclusive
                                    ' 270 − 28.93 = 241.07, which at 2% is ≈ 4.82; exclusive 270 ×
                                    ' 2% = 5.40. Any other base type uses the amount with VAT:
                                    ' inclusive 270 × 2% = 5.40; exclusive (270 + 32.40) × 2% ≈
                                    ' 6.05. The same base is added to taxTotal.
                                    If Trim(dr("BaseType")) = "N" Then
                                        If UCase(vatInc.SelectedValue) = "Y" Then
                                            wtaxamount_O = ((CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O - taxtotal_O) * (CDbl(dr("rate")) / 100)
                                            taxTotal = taxTotal + (CDbl(unitPrice.Text) * CDbl(itemQty.Text) - discount_O - taxtotal_O)
                                        Else
                                            wtaxamount_O = ((CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O) * (CDbl(dr("rate")) / 100)
                                            taxTotal = taxTotal + (CDbl(unitPrice.Text) * CDbl(itemQty.Text) - discount_O)
                                        End If
                                    Else
                                        If UCase(vatInc.SelectedValue) = "Y" Then
                                            wtaxamount_O = ((CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O) * (CDbl(dr("rate")) / 100)
                                            taxTotal = taxTotal + ((CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O)
                                        Else
                                            wtaxamount_O = ((CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O + taxtotal_O) * (CDbl(dr("rate")) / 100)
                                            taxTotal = taxTotal + ((CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O + taxtotal_O)
                                        End If
                                    End If

                                    If Trim(dr("category")) = "I" Then
                                        wtaxamount_O = wtaxamount_O
                                    Else
                                        wtaxamount_O = wtaxamount_O
                                    End If
                                Next
                            Else
                                wtaxamount_O = 0
                            End If

                            ' Adds this line's withholding to the document-wide sum, which is
                            ' never reset inside the row loop.
                            doctotal = doctotal + wtaxamount_O

                            ' Inclusive lines already contain VAT, so the example's foreign total
                            ' is 270. Exclusive lines add VAT, giving 302.40.
                            If UCase(vatInc.SelectedValue) = "Y" Then
                                linetotfc_O = (CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O
                            Else
                                linetotfc_O = (CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O + taxtotal_O
                            End If
                            ' Only a non-numeric rate is reset here, so with PHP a rate of 0
                            ' passes through and the local total becomes 0.
                            If Not IsNumeric(txtExchangeRate.Text) Then
                                txtExchangeRate.Text = "1"
                            End If
                            ' The local total is the foreign total times the exchange rate; for
                            ' example, 302.40 at a rate of 1 stays 302.40.
                            linetotal_O = linetotfc_O * CDbl(txtExchangeRate.Text)

                            ' Rewrites every editable column of the line, matched by its ID. The
                            ' custom field fragments land between taxCode and taxAmount, each
                            ' supplying its own trailing comma.
                            sSQL = "Update apinvoicel set" & _
                                "   itemnm = '" & Replace(Trim(itemDesc.Text), "'", "''") & "', " & _
                                "   unitprice = '" & CDbl(unitPrice.Text) & "', " & _
                                "   currencyCode  = '" & linecurr & "', " & _
                                "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "   qty = '" & CDbl(itemQty.Text) & "', " & _
                                "   wrhse = '" & MySqlHelper.EscapeString(wrhse.SelectedValue) & "',  " & _
                                "   UoMCode = '" & Replace(UoMCode_O, "'", "''") & "', " & _
                                "   discount = '" & CDbl(discount.Text) & "', " & _
                                "   inventoryUOM = '" & InvtryUOM_0 & "', " & _
                                "   ItemsPerUnit = '" & Itemsperunit_O & "', " & _
                                "   taxCode = '" & MySqlHelper.EscapeString(wtaxcode_0) & "', " & _
                                customStrData & "" & _
                                "   taxAmount = '" & taxtotal_O & "', " & _
                                "   lineTotalLocal = '" & linetotal_O & "', " & _
                                "   lineCurrency = '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                "   lineTotalForeign = '" & linetotfc_O & "', " & _
                                "   Wtax = '" & MySqlHelper.EscapeString(gvWtax.SelectedValue) & "', " & _
                                "   WtaxAmount = '" & wtaxamount_O & "', " & _
                                "   vatinc = '" & MySqlHelper.EscapeString(vatInc.SelectedValue) & "', " & _
                                "   ocrCode = '" & Trim(Replace(ocrCode.Text, "'", "''")) & "', " & _
                                "  ocrCode2 = '" & Trim(Replace(ocrCode2.Text, "'", "''")) & "', " & _
                                "  ocrCode3 = '" & Trim(Replace(ocrCode3.Text, "'", "''")) & "', " & _
                                "  ocrCode4 = '" & Trim(Replace(ocrCode4.Text, "'", "''")) & "', " & _
                                "  ocrCode5 = '" & Trim(Replace(ocrCode5.Text, "'", "''")) & "'" & _
                                " where ID = '" & apInvoiceDID & "' "
                            ' The line update runs before the raw-material rescale that follows.
                            BP.RunSQL(sSQL, Session("dbName"))

                            'update quantity of the bom's raw materials
                            sSQL = "Update apinvoicel ln " & _
                                    "JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode " & _
                                    " set   ln.qty = (" & CDbl(itemQty.Text) & " * b.qty)" & _
                                    " where ln.transno='' " & _
                                    "       and ln.brcode='" & Session("brcode") & "' " & _
                                    "       and ln.usercd='" & Session("usercd") & "' " & _
                                    "       and ln.bomID='" & bomID.Text & "' " & _
                                    "       and ln.bomClass='RM' "
                            ' The statement just built rescales the raw-material lines of the same
                            ' BOM in the current user's unsaved draft (empty transno, session
                            ' branch and user). Each line's quantity becomes the finished good's
                            ' quantity times the BOM quantity, e.g. 5 × 2 = 10. Only qty changes;
                            ' the raw lines' totals are not recomputed here.
                            BP.RunSQL(sSQL, Session("dbName"))

                        End If

                    ElseIf itemQty.Text <> itemQty_2.Text Or _
                        unitPrice.Text <> unitPrice_2.Text Or _
                        discount.Text <> discount_2.Text Or _
                        taxcode.SelectedValue <> taxcode_2.Text Or _
                        wrhse.SelectedValue <> wrhse_2.Text Or _
                        uom.SelectedValue <> uom_2.Text Or _
                        ocrCode.Text <> ocrCode_O.Text Or _
                        ocrCode2.Text <> ocrCode2_O.Text Or _
                        ocrCode3.Text <> ocrCode3_O.Text Or _
                        ocrCode4.Text <> ocrCode4_O.Text Or _
                        ocrCode5.Text <> ocrCode5_O.Text Or _
                        Trim(itemDesc.Text) <> Trim(itemDesc_2.Text) Or _
                        CDbl(itemQty.Text) >= 0 Then
                        'something changed for items without bom
                        If Not IsNumeric(itemQty.Text) Then
                            ' This branch handles items without a bill of materials, and its
                            ' change test ends with the same clause that holds for any
                            ' non-negative quantity, so every such row is updated. The checks here
                            ' also test items per unit before the others.
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        ElseIf Not IsNumeric(itemsPerUnit_2.Text) Then
                            ShowPopupMessage("You have entered an invalid Items per Unit for item code " & Replace(itemCode, "'", ""), "Invalid Items per Unit")
                            Exit Sub
                        ElseIf Not IsNumeric(unitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemCode, "'", ""), "Invalid unit price")
                            Exit Sub
                        ElseIf Not IsNumeric(discount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemCode, "'", ""), "Invalid Discount %")
                            Exit Sub
                        ElseIf uom_2.Text = "-1" And uom_2o.Text = "" And cboDocType.SelectedValue <> "Service" Then
                            ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemCode, "'", ""), "Invalid Unit of Measure")
                            Exit Sub
                        ElseIf taxcode.SelectedItem.Text = "" Then
                            ShowPopupMessage("You have entered/selected an invalid Tax Code for item code " & Replace(itemCode, "'", ""), "Invalid Tax Code")
                            Exit Sub
                        ElseIf uom_2.Text <> "-1" And cboDocType.SelectedValue <> "Service" Then
                            If uom.SelectedItem.Text = "" Then
                                ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemCode, "'", ""), "Invalid Unit of Measure")
                                Exit Sub
                            End If
                        End If

                        Dim Unitprice_fc As Double = 0.0

                        'get exchange rate and convert local to foreign
                        If cboCurrency.SelectedValue = "PHP" Then
                            ' Exchange-rate handling matches the BOM branch: for non-PHP
                            ' currencies, a non-numeric or zero rate is reset to 1 in the text
                            ' box.
                            Unitprice_fc = CDbl(unitPrice.Text)
                        Else
                            If Not IsNumeric(txtExchangeRate.Text) Then
                                txtExchangeRate.Text = "1"
                            End If
                            If CDbl(txtExchangeRate.Text) = 0 Then
                                txtExchangeRate.Text = "1"
                            End If
                            Unitprice_fc = CDbl(unitPrice.Text) * CDbl(txtExchangeRate.Text)
                        End If

                        Dim Itemsperunit_O As Double = 1.0
                        Dim UoMCode_O As String = ""
                        Dim InvtryUOM_0 As String = ""
                        Dim discount_O As Double = 0.0
                        Dim wtaxcode_0 As String = ""
                        Dim wtaxval_O As String = ""

                        Dim taxinc_0 As Double = 0.0
                        Dim taxtotal_O As Double = 0.0
                        Dim linecurr As String = "PHP"
                        Dim linetotal_O As Double = 0.0
                        Dim linetotfc_O As Double = 0.0
                        Dim wtaxamount_O As Double = 0.0

                        Dim taxcodes As New DataTable

                        ' From here to the UPDATE, the BOM branch's steps repeat: tax lookup, UOM,
                        ' discount, VAT, withholding and totals.
                        sSQL = "select  ifnull(t.name,'') as taxName, " & _
                            "         ifnull((SELECT wTCode from Vendor where code='" & MySqlHelper.EscapeString(txtVendorCode.Text) & "'),'') as wTCode, " & _
                            "         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & Replace(Trim(taxcode.SelectedValue), "'", "''") & "' "
                        taxcodes = BP.GetSQLQuery(sSQL, Session("dbName"))

                        For Each dr As Object In taxcodes.Rows
                            wtaxcode_0 = taxcode.SelectedValue
                            taxinc_0 = dr("rate")
                            wtxcode = dr("wTCode")
                        Next

                        If Trim(wtaxcode_0) = "" Then
                            wtaxval_O = "E"
                        Else
                            wtaxval_O = "L"
                        End If

                        If cboDocType.SelectedValue = "Service" Then
                            UoMCode_O = ""
                            InvtryUOM_0 = ""
                            Itemsperunit_O = 1
                        Else
                            If uom_2.Text = "-1" Then
                                UoMCode_O = Trim(uom_2o.Text)
                            Else
                                Dim str() As String = uom.SelectedValue.Split("<"c)
                                UoMCode_O = str(0)
                            End If
                            InvtryUOM_0 = invtoryUOM.Text
                            ' Items per unit was already checked as numeric at the top of this
                            ' branch, so this CDbl call succeeds.
                            Itemsperunit_O = CDbl(itemsPerUnit_2.Text)
                        End If

                        ' The discount amount is price × quantity × discount% / 100, as in the
                        ' other branch.
                        discount_O = CDbl(unitPrice.Text) * CDbl(itemQty.Text) * (CDbl(discount.Text) / 100)

                        ' Lines without a found tax group, or with a zero rate, get no VAT.
                        If taxinc_0 > 0 And wtaxval_O = "L" Then
                            If UCase(vatInc.SelectedValue) = "Y" Then
                                taxtotal_O = (CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O - ((CDbl(unitPrice.Text) * CDbl(itemQty.Text) - discount_O) / (1 + (taxinc_0 / 100)))
                            Else
                                taxtotal_O = (CDbl(unitPrice.Text) * CDbl(itemQty.Text) - discount_O) * (taxinc_0 / 100)
                            End If
                        Else
                            taxtotal_O = 0
                        End If

                        'get wtax code
                        If gvWtax.SelectedValue = "Y" Then
                            ' Only the last rate read determines the values used for the
                            ' ApInvoiceWTax row.
                            Dim wTaxAcct As New DataTable
                            sSQL = "Select Rate, " & _
                                    "       category, " & _
                                    "       account, " & _
                                    "       BaseType FRom withholdingtax Where wtcode = '" & wtxcode & "' " & _
                                    "   and effecDate < now() Order by effecdate desc Limit 1"
                            wTaxAcct = BP.GetSQLQuery(sSQL, Session("dbName"))

                            For Each dr As Object In wTaxAcct.Rows
                                wtxBaseType = Trim(dr("BaseType"))
                                wtxrate = CDbl(dr("Rate"))
                                rvname = Trim(dr("category"))
                                docCurrency = Trim(dr("account"))

                                ' Base type "N" excludes VAT from the withholding base; the other
                                ' base types include it for VAT-exclusive lines.
                                If Trim(dr("BaseType")) = "N" Then
                                    If UCase(vatInc.SelectedValue) = "Y" Then
                                        wtaxamount_O = ((CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O - taxtotal_O) * (CDbl(dr("rate")) / 100)
                                        taxTotal = taxTotal + (CDbl(unitPrice.Text) * CDbl(itemQty.Text) - discount_O - taxtotal_O)
                                    Else
                                        wtaxamount_O = ((CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O) * (CDbl(dr("rate")) / 100)
                                        taxTotal = taxTotal + (CDbl(unitPrice.Text) * CDbl(itemQty.Text) - discount_O)
                                    End If
                                Else
                                    If UCase(vatInc.SelectedValue) = "Y" Then
                                        wtaxamount_O = ((CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O) * (CDbl(dr("rate")) / 100)
                                        taxTotal = taxTotal + (CDbl(unitPrice.Text) * CDbl(itemQty.Text) - discount_O)
                                    Else
                                        wtaxamount_O = ((CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O + taxtotal_O) * (CDbl(dr("rate")) / 100)
                                        taxTotal = taxTotal + (CDbl(unitPrice.Text) * CDbl(itemQty.Text) - discount_O + taxtotal_O)
                                    End If
                                End If

                                If Trim(dr("category")) = "I" Then
                                    wtaxamount_O = wtaxamount_O
                                Else
                                    wtaxamount_O = wtaxamount_O
                                End If
                            Next
                        Else
                            wtaxamount_O = 0
                        End If

                        ' This accumulates into the same document-wide sum as the BOM branch, so
                        ' both kinds of line feed one summary row.
                        doctotal = doctotal + wtaxamount_O

                        If UCase(vatInc.SelectedValue) = "Y" Then
                            linetotfc_O = (CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O
                        Else
                            linetotfc_O = (CDbl(unitPrice.Text) * CDbl(itemQty.Text)) - discount_O + taxtotal_O
                        End If
                        If Not IsNumeric(txtExchangeRate.Text) Then
                            txtExchangeRate.Text = "1"
                        End If
                        ' Both foreign and local totals are stored; the local one depends on the
                        ' exchange rate as left in the text box.
                        linetotal_O = linetotfc_O * CDbl(txtExchangeRate.Text)

                        ' This is the same UPDATE as in the BOM branch, keyed by the row's ID, and
                        ' no raw-material step follows it.
                        sSQL = "Update apinvoicel set" & _
                            "   itemnm = '" & Replace(Trim(itemDesc.Text), "'", "''") & "', " & _
                            "   unitprice = '" & CDbl(unitPrice.Text) & "', " & _
                            "   currencyCode  = '" & linecurr & "', " & _
                            "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                            "   qty = '" & CDbl(itemQty.Text) & "', " & _
                            "   wrhse = '" & MySqlHelper.EscapeString(wrhse.SelectedValue) & "',  " & _
                            "   UoMCode = '" & Replace(UoMCode_O, "'", "''") & "', " & _
                            "   discount = '" & CDbl(discount.Text) & "', " & _
                            "   inventoryUOM = '" & InvtryUOM_0 & "', " & _
                            "   ItemsPerUnit = '" & Itemsperunit_O & "', " & _
                            "   taxCode = '" & MySqlHelper.EscapeString(wtaxcode_0) & "', " & _
                            customStrData & "" & _
                            "   taxAmount = '" & taxtotal_O & "', " & _
                            "   lineTotalLocal = '" & linetotal_O & "', " & _
                            "   lineCurrency = '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "   lineTotalForeign = '" & linetotfc_O & "', " & _
                            "   Wtax = '" & MySqlHelper.EscapeString(gvWtax.SelectedValue) & "', " & _
                            "   WtaxAmount = '" & wtaxamount_O & "', " & _
                            "   vatinc = '" & MySqlHelper.EscapeString(vatInc.SelectedValue) & "', " & _
                            "   ocrCode = '" & Trim(Replace(ocrCode.Text, "'", "''")) & "', " & _
                            "  ocrCode2 = '" & Trim(Replace(ocrCode2.Text, "'", "''")) & "', " & _
                            "  ocrCode3 = '" & Trim(Replace(ocrCode3.Text, "'", "''")) & "', " & _
                            "  ocrCode4 = '" & Trim(Replace(ocrCode4.Text, "'", "''")) & "', " & _
                            "  ocrCode5 = '" & Trim(Replace(ocrCode5.Text, "'", "''")) & "'" & _
                            " where ID = '" & apInvoiceDID & "' "
                        BP.RunSQL(sSQL, Session("dbName"))

                    End If
                End If

                ' Makes the exchange rate numeric before the withholding amounts are multiplied by
                ' it. This runs for every data row, whether or not the row was updated.
                If Not IsNumeric(txtExchangeRate.Text) Then
                    txtExchangeRate.Text = 1
                End If

                ' Runs inside the row loop, so the withholding row for this transaction and user
                ' is deleted and, if the condition holds, re-inserted once per data row. Only the
                ' last insert survives, and because doctotal and taxTotal are cumulative, it
                ' carries the totals of all rows processed.
                sSQL = "Delete from ApInvoiceWTax Where transNo = '" & Session("transno") & "' " & _
                       "   and addedByUser = '" & Session("usercd") & "' "
                BP.RunSQL(sSQL, Session("dbName"))

                ' No row is written when the vendor has no withholding code or when no withholding
                ' has accumulated yet.
                If Trim(wtxcode) <> "" And doctotal > 0 Then
                    sSQL = "Insert Into apInvoiceWTax (" & _
                        "   WTCode, " & _
                        "   Rate, " & _
                        "   TaxbleAmnt, " & _
                        "   TxblAmntSC, " & _
                        "   TxblAmntFC, " & _
                        "   WTAmnt, " & _
                        "   WTAmntSC, " & _
                        "   WTAmntFC, " & _
                        "   ApplAmnt, " & _
                        "   ApplAmntSC, " & _
                        "   ApplAmntFC, " & _
                        "   Category, " & _
                        "   baseType, " & _
                        "   Account, " & _
                        "   RoundType, " & _
                        "   transNo, " & _
                        "   dtAdded, " & _
                        "   addedByUser ) values ( " & _
                        "   '" & wtxcode & "', " & _
                        "   '" & wtxrate & "', " & _
                        "   '" & taxTotal & "', " & _
                        "   '" & taxTotal & "', " & _
                        "   '" & taxTotal * CDbl(txtExchangeRate.Text) & "', " & _
                        "   '" & doctotal & "', " & _
                        "   '" & doctotal & "', " & _
                        "   '" & doctotal * CDbl(txtExchangeRate.Text) & "', " & _
                        "   0, " & _
                        "   0, " & _
                        "   0, " & _
                        "   '" & rvname & "', " & _
                        "   '" & UCase(Mid(wtxBaseType, 1, 1)) & "', " & _
                        "   '" & docCurrency & "', " & _
                        "   '', " & _
                        "   '" & Session("transno") & "', " & _
                        "   now(), " & _
                        "   '" & Session("usercd") & "' " & _
                        ") "

                    ' The taxable amounts come from taxTotal and the withholding amounts from
                    ' doctotal, and the FC columns multiply both by the exchange rate. Applied
                    ' amounts start at 0, the base type is stored as its first letter upper-cased,
                    ' and the rounding type is blank.
                    BP.RunSQL(sSQL, Session("dbName"))
                End If

            End If
        Next

        ' Once every row is saved, the grid is repopulated through PopulateItems and editing is
        ' switched off. The buttons then swap so that Edit is available and Apply is not, and the
        ' exchange rate field is locked.
        PopulateItems(Nothing)
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
        txtExchangeRate.Enabled = False
    End Sub
End Class
