Imports QCore
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Linq
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports AjaxControlToolkit
Imports System.Data

Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Saves the edited grid lines of the credit memo back to apcreditmemol. For each data row it
    ''' reconciles the discount percent and amount, collects custom U_ fields and validates the
    ''' entries. It then recomputes VAT, withholding tax and line totals from the row's own controls
    ''' and updates the row by its ID. FG lines with a BOM also rescale their RM rows. Rows are
    ''' written one at a time, so an Exit Sub on a later invalid row leaves earlier rows saved and
    ''' skips the final refresh.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim strSQL As String = ""
        Dim DBSetting As New BasePage

        ' An empty grid has nothing to apply, so the handler stops before touching the database.
        If gvList.Rows.Count = 0 Then
            ShowPopupMessage("Kindly add an item before applying any changes.", "No Items in the list")
            Exit Sub
        End If

        ' Only presence is checked here. The per-line calculations below use each row's own
        ' cboVATInc instead.
        If cboDefVatInc.SelectedValue = "" Then
            ShowPopupMessage("Please select default vat inc.", "No default vat inc")
            Exit Sub
        End If

        Dim vendorCode As String = txtVendorCode.Text
        Dim vendorData As New DataTable
        Dim vendorCostCenter As String = ""
        Dim vendorRespCode As String = ""
        Dim vendorBrand As String = ""
        Dim vendorBranchCode As String = ""
        Dim percentDeduction As Double = 0
        Dim deductPercentOnWTax As String = "E"


        ' Cost center and brand come back as the fixed literals '' and 'ALL'. Only the sales
        ' employee code is looked up, through the vendor's slpcode, and it becomes '' when no
        ' match exists.
        strSQL = "SELECT '' as u_cost_center, " & _
            "       c.ECVatGroup, " & _
            "       ifnull((select rate from taxgroup where code=c.ECVatGroup) " & _
            ",0) as taxrate, " & _
            "       IFNULL((select s.U_SalesEmpCode from salesemp s join vendor ct on ct.slpcode=s.sempcd where ct.code = '" & Replace(Trim(txtVendorCode.Text), "'", "''") & "'),'') as U_SalesEmpCode, " & _
            "       'ALL' as u_brand From vendor c Where c.code = '" & Replace(vendorCode, "'", "''") & "'"
        vendorData = DBSetting.GetSQLQuery(strSQL, Session("dbName"))

        ' Only the first vendor row is read because of the Exit For. With no row, the three values
        ' stay empty.
        For Each rw In vendorData.Rows
            vendorCostCenter = rw("u_cost_center")
            vendorRespCode = rw("U_SalesEmpCode")
            vendorBrand = rw("u_brand")

            Exit For
        Next

        Dim gvRow As GridViewRow
        For Each gvRow In gvList.Rows
            ' Only data rows are processed; header, footer and pager rows are skipped.
            If gvRow.RowType = DataControlRowType.DataRow Then
                ' The cell 1 text is used only to name the line in error messages, with single
                ' quotes stripped.
                Dim lineCode As String = gvRow.Cells(1).Text

                ' Most editable values come in pairs: a TextBox or DropDownList with the current
                ' entry, and a Label holding the value as last loaded. The change tests below
                ' compare the two.
                Dim txtDescription As TextBox = TryCast(gvRow.Cells(0).FindControl("txtDescription"), TextBox)
                Dim lblDescription As Label = TryCast(gvRow.Cells(0).FindControl("lblDescription"), Label)

                Dim txtUnitPrice As TextBox = TryCast(gvRow.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblUnitPrice As Label = TryCast(gvRow.Cells(0).FindControl("lblUnitPrice"), Label)
                Dim txtItemQty As TextBox = TryCast(gvRow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemQty As Label = TryCast(gvRow.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblBomClass As Label = TryCast(gvRow.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(gvRow.Cells(0).FindControl("lblBomID"), Label)

                Dim cboGvTaxCode As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim lblTaxCode As Label = TryCast(gvRow.Cells(0).FindControl("lblTaxCode"), Label)
                Dim cboGvUom As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboGvUom"), DropDownList)
                Dim lblUOM As Label = TryCast(gvRow.Cells(0).FindControl("lblUOM"), Label)
                Dim txtUOM As TextBox = gvRow.Cells(0).FindControl("txtUOM")
                Dim lblItemsPerUnit As Label = gvRow.Cells(0).FindControl("lblItemsPerUnit")
                Dim txtItemsPerUnit As TextBox = gvRow.Cells(0).FindControl("txtItemsPerUnit")

                Dim cboGvWarehouse As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim lblWrhse As Label = TryCast(gvRow.Cells(0).FindControl("lblWrhse"), Label)


                Dim txtDiscount As TextBox = TryCast(gvRow.Cells(0).FindControl("txtDiscount"), TextBox)
                ' An empty discount becomes "0" so the numeric check below passes and the discount
                ' counts as zero.
                If txtDiscount.Text = "" Then
                    txtDiscount.Text = "0"
                End If
                Dim lblDiscount As Label = TryCast(gvRow.Cells(0).FindControl("lblDiscount"), Label)
                Dim txtDiscountAmount As TextBox = TryCast(gvRow.Cells(0).FindControl("txtDiscountAmount"), TextBox)
                Dim lblDiscountAmount As Label = TryCast(gvRow.Cells(0).FindControl("lblDiscountAmount"), Label)
                ' Percent and amount are reconciled only when both of them and the unit price are
                ' numeric. The amount is per unit, not per line. With a percent above zero and an
                ' amount of 0, the amount is derived: price 200 at 10% gives 20.
                If IsNumeric(txtDiscount.Text) AndAlso IsNumeric(txtDiscountAmount.Text) AndAlso IsNumeric(txtUnitPrice.Text) Then
                If CDbl(txtDiscount.Text) > 0 Then
                    If CDbl(txtDiscountAmount.Text) = 0 Then
                        txtDiscountAmount.Text = CDbl(txtUnitPrice.Text) * (CDbl(txtDiscount.Text) / 100)
                    ElseIf CDbl(txtUnitPrice.Text) <> 0 Then
                        ' When both are filled in, the amount wins and the percent is
                        ' recalculated: 30 on a price of 200 becomes 15. A zero price leaves both
                        ' values as entered.
                        txtDiscount.Text =
                            CDbl(txtDiscountAmount.Text) / CDbl(txtUnitPrice.Text) * 100
                    End If
                Else
                    ' With a percent of 0 and an amount above zero, the percent is derived: 25 on
                    ' 200 gives 12.5.
                    If CDbl(txtDiscountAmount.Text) > 0 AndAlso CDbl(txtUnitPrice.Text) <> 0 Then
                        txtDiscount.Text = CDbl(txtDiscountAmount.Text) / CDbl(txtUnitPrice.Text) * 100
                    End If
                End If
                End If

                Dim lblItemGroup As Label = TryCast(gvRow.Cells(15).FindControl("lblItemGroup"), Label)
                Dim lblInventoryUoM As Label = TryCast(gvRow.Cells(15).FindControl("lblInventoryUoM"), Label)
                Dim lblID As Label = TryCast(gvRow.Cells(15).FindControl("lblID"), Label)
                Dim strArray() As String

                ' Holds the line's database ID from the hidden label. Both UPDATEs below identify
                ' the row by it.
                Dim intLineID As String = lblID.Text

                ' These entered dimension codes are written directly to the ocrCode columns,
                ' unlike AddItem, which fills them through stored subqueries.
                Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

                Dim lblOcrCode As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode"), Label)
                Dim lblOcrCode2 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim lblOcrCode3 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim lblOcrCode4 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim lblOcrCode5 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode5"), Label)

                ' The line's own VAT-inclusive choice. A value of "Y" switches the VAT,
                ' withholding and total formulas to inclusive amounts, and it is stored as vatinc.
                Dim cboVATInc As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboVATInc"), DropDownList)
                Dim lblVATInc As Label = TryCast(gvRow.Cells(0).FindControl("lblVATInc"), Label)

                ' A value of "Y" turns on the withholding calculation for the line, and the value
                ' is stored as Wtax.
                Dim cboGvWtax As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboGvWtax"), DropDownList)
                Dim lblGvWtax As Label = TryCast(gvRow.Cells(0).FindControl("lblGvWtax"), Label)

                Dim strUField As String = ""


                Dim custField As New DataTable

                ' Builds assignments for the custom U_ columns of the line table. Every fragment
                ' ends in a comma because strUField is spliced into the UPDATE directly before
                ' another column assignment; when there are no custom fields it adds nothing.
                custField = CustomFields(g_TableNameLine)
                For Each C In custField.Rows
                    ' Alphanumeric fields ("A") are copied as text, from a TextBox when
                    ' validationType is "N" or from a DropDownList when it is "V". Text values
                    ' have backslashes and quotes escaped, e.g. U_Ref = 'O''Neil',.
                    If C("dataType") = "A" Then
                        Select Case C("validationType")
                            Case "N"
                                Dim txtUField As TextBox = TryCast(gvRow.Cells(0).FindControl("txtU_" & C("aliasID")), TextBox)
                                If Trim(strUField) = "" Then
                                    strUField = "U_" & C("aliasID") & " = '" & Trim(Replace(Replace(txtUField.Text, "\", "\\"), "'", "''")) & "',"
                                Else
                                    strUField = strUField & "U_" & C("aliasID") & " = '" & Trim(Replace(Replace(txtUField.Text, "\", "\\"), "'", "''")) & "',"
                                End If

                            Case "V"
                                Dim cboUfield As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboU_" & C("aliasID")), DropDownList)
                                If Trim(strUField) = "" Then
                                    strUField = "U_" & C("aliasID") & " = '" & Trim(Replace(cboUfield.SelectedValue, "'", "''")) & "',"
                                Else
                                    strUField = strUField & "U_" & C("aliasID") & " = '" & Trim(Replace(cboUfield.SelectedValue, "'", "''")) & "',"
                                End If

                        End Select
                    ElseIf C("dataType") = "N" Then
                        ' Numeric fields must parse as numbers, and the value is reformatted
                        ' through CDbl before quoting, so "1,000" or "1e3" is written in
                        ' normalized form.
                        Select Case C("validationType")
                            Case "N"
                                Dim txtUField As TextBox = TryCast(gvRow.Cells(0).FindControl("txtU_" & C("aliasID")), TextBox)
                                If IsNumeric(txtUField.Text) Then
                                    If Trim(strUField) = "" Then
                                        strUField = "U_" & C("aliasID") & " = '" & CDbl(txtUField.Text) & "',"
                                    Else
                                        strUField = strUField & "U_" & C("aliasID") & " = '" & CDbl(txtUField.Text) & "',"
                                    End If
                                Else
                                    ' Aborts the whole handler. Rows already processed stay
                                    ' updated, and later rows are left untouched.
                                    ShowPopupMessage("Please enter a valid numeric value for " &
                                                     Replace(C("descr"), "'", "") &
                                                     "", "Invalid entry")
                                    Exit Sub
                                End If

                            Case "V"
                                Dim cboUfield As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboU_" & C("aliasID")), DropDownList)
                                If IsNumeric(cboUfield.SelectedValue) Then
                                    If Trim(strUField) = "" Then
                                        strUField = "U_" & C("aliasID") & " = '" & CDbl(cboUfield.SelectedValue) & "', "
                                    Else
                                        strUField = strUField & "U_" & C("aliasID") & " = '" & CDbl(cboUfield.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " &
                                                     Replace(C("descr"), "'", "") &
                                                     "", "Invalid entry")
                                    Exit Sub
                                End If

                        End Select
                    End If
                Next

                ' On Service documents a non-numeric quantity is replaced with 1, which also
                ' updates the textbox. For other document types the handler stops.
                If Not IsNumeric(txtItemQty.Text) Then
                    If cboDocType.SelectedValue = "Service" Then
                        txtItemQty.Text = 1
                    Else
                        ShowPopupMessage("You have entered an invalid quantity for item code " &
                                         Replace(lineCode, "'", ""),
                                         "Invalid quantity")
                        Exit Sub
                    End If
                End If


                Dim strWarningMsg = ""
                ' The validator receives this row and the grid. The popup shows whatever
                ' strWarningMsg holds afterwards, and a failure stops the whole handler.
                If ValidateDimension(gvRow, gvList, strWarningMsg) = False Then
                    ShowPopupMessage(strWarningMsg, "No Entry")
                    Exit Sub
                End If



                'BEGIN VALIDATION FOR FG
                'validate if qty, unit price, discount% is numeric
                'validate unit price > 0
                If CDbl(txtItemQty.Text) > 0 Then
                    ' Only quantities above zero reach this point; lines with zero or negative
                    ' quantity are not written and keep their stored values. FG lines with a BOM
                    ' ID above zero take this branch. Every other line, including RM lines, takes
                    ' the Else branch.
                    If CDbl(lblBomID.Text) > 0 And UCase(lblBomClass.Text) = "FG" Then

                        If Not IsNumeric(txtItemQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " &
                                             Replace(lineCode, "'", ""),
                                             "Invalid quantity")
                            Exit Sub
                        End If

                        If Not IsNumeric(txtUnitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " &
                                             Replace(lineCode, "'", ""),
                                             "Invalid unit price")
                            Exit Sub
                        End If

                        ' A zero unit price is rejected only for FG BOM lines; the Else branch
                        ' accepts it.
                        If CDbl(txtUnitPrice.Text) = 0 Then
                            ShowPopupMessage("You have entered zero in the Unit Price for item code " &
                                             Replace(lineCode, "'", ""),
                                             "Invalid unit price")
                            Exit Sub
                        End If

                        If Not IsNumeric(txtDiscount.Text) Then
                            ShowPopupMessage(
                                "You have entered an invalid Discount % for item code " & Replace(lineCode, "'", ""),
                                "Invalid Discount %")
                            Exit Sub
                        End If


                        ' The enclosing check already requires a quantity above zero, so the last
                        ' clause always holds here. Every FG BOM line is therefore rewritten
                        ' whether or not a field changed.
                        If txtItemQty.Text <> lblItemQty.Text _
                    Or txtUnitPrice.Text <> lblUnitPrice.Text _
                    Or txtDiscount.Text <> lblDiscount.Text _
                    Or cboGvTaxCode.SelectedValue <> lblTaxCode.Text _
                    Or cboGvUom.SelectedValue <> lblUOM.Text _
                    Or txtOcrCode.Text <> lblOcrCode.Text _
                    Or txtOcrCode2.Text <> lblOcrCode2.Text _
                    Or txtOcrCode3.Text <> lblOcrCode3.Text _
                    Or txtOcrCode4.Text <> lblOcrCode4.Text _
                    Or txtOcrCode5.Text <> lblOcrCode5.Text _
                    Or Trim(txtDescription.Text) <> Trim(lblDescription.Text) _
                    Or cboGvWarehouse.SelectedValue <> lblWrhse.Text _
                    Or CDbl(txtItemQty.Text) > 0 Then

                            'makinas need mag check if numeric
                            If Not IsNumeric(txtItemQty.Text) Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " &
                                                 Replace(lineCode, "'", ""),
                                                 "Invalid quantity")
                                Exit Sub
                            End If

                            If Not IsNumeric(txtUnitPrice.Text) Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " &
                                                 Replace(lineCode, "'", ""),
                                                 "Invalid unit price")
                                Exit Sub
                            End If


                            If Not IsNumeric(txtDiscount.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " &
                                                 Replace(lineCode, "'", ""),
                                                 "Invalid Discount %")
                                Exit Sub
                            End If

                            Dim UnitPrice As Double = 0.0

                            ' For currencies other than PHP, a non-numeric or zero exchange rate
                            ' is reset to "1" in the textbox. That corrected value is what the
                            ' UPDATE writes as exchangeRate and what foreignTotal uses.
                            If cboCurrency.SelectedValue = "PHP" Then
                                UnitPrice = CDbl(txtUnitPrice.Text)
                            Else
                                If Not IsNumeric(txtExchangeRate.Text) Then
                                    txtExchangeRate.Text = "1"
                                End If
                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                UnitPrice = CDbl(txtUnitPrice.Text) * CDbl(txtExchangeRate.Text)
                            End If

                            ' Ends up holding the items-per-unit value written to ItemsPerUnit,
                            ' not the line quantity.
                            Dim ItemQty As Double = CDbl(1)


                            Dim UoMCode As String = ""
                            Dim invUom As String = ""
                            Dim ItemDiscount As Double = 0.0
                            Dim taxCode As String = ""
                            Dim vatPerc As String = ""
                            Dim taxRate As Double = 0.0
                            Dim taxAmount As Double = 0
                            Dim localCurr As String = "PHP"
                            Dim localTotal As Double = 0.0
                            Dim foreignTotal As Double = 0.0
                            Dim lineWtaxTcode As String = ""
                            Dim lineWtaxAmount As Double = 0.0
                            Dim rateDB As New DataTable
                            ' Reads the rate of the tax code selected on the line and the vendor's
                            ' withholding tax code in one query.
                            strSQL = "select  ifnull(t.name,'') as taxName, " &
                                     "         ifnull((SELECT wTCode from vendor where code='" & EscapeSqlText(txtVendorCode.Text) & "'),'') as wTCode, " &
                                     "         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & Replace(Trim(cboGvTaxCode.SelectedValue), "'", "''") & "' "
                            rateDB = DBSetting.GetSQLQuery(strSQL, Session("dbName"))

                            ' taxCode is set only when the selected code exists in TaxGroup.
                            ' Otherwise it stays empty, vatPerc becomes "E", no VAT is charged and
                            ' the stored taxCode is blank.
                            For Each rw In rateDB.Rows
                                taxCode = cboGvTaxCode.SelectedValue
                                taxRate = rw("rate")
                                lineWtaxTcode = rw("wTCode")
                            Next

                            'end of tax rate

                            If Trim(taxCode) = "" Then
                                vatPerc = "E"
                            Else
                                vatPerc = "L"
                            End If

                            If cboDocType.SelectedValue = "Service" Then
                                UoMCode = ""
                                invUom = ""
                                ItemQty = 1
                            Else

                                ' A UoM label of "-1" means the unit is typed in txtUOM. Otherwise
                                ' the dropdown value is cut at the first "<" and the part before
                                ' it is used, so "BOX<12" gives "BOX".
                                If lblUOM.Text = "-1" Then
                                    UoMCode = Trim(txtUOM.Text)
                                Else
                                    strArray = cboGvUom.SelectedValue.Split("<"c)
                                    UoMCode = strArray(0)
                                End If

                                invUom = lblInventoryUoM.Text
                                ' Non-Service FG lines need a numeric items-per-unit value before
                                ' it is assigned to ItemQty.
                                If Not IsNumeric(txtItemsPerUnit.Text) Then
                                    ShowPopupMessage("You have entered an invalid Items per Unit for item code " &
                                                     Replace(lineCode, "'", ""),
                                                     "Invalid Items per Unit")
                                    Exit Sub
                                End If
                                ' The validated text is converted to Double on assignment.
                                ItemQty = txtItemsPerUnit.Text
                            End If

                            ' The discount in money for the whole line: price 200, quantity 3 and
                            ' 10% give 60.
                            ItemDiscount = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) * (CDbl(txtDiscount.Text) / 100)

                            ' VAT is charged on the discounted amount, here 600 - 60 = 540 at 12%.
                            ' Inclusive extracts 540 - 540/1.12 = 57.86; exclusive adds 540 x 0.12
                            ' = 64.80.
                            If taxRate > 0 And vatPerc = "L" Then
                                If UCase(cboVATInc.SelectedValue) = "Y" Then
                                    taxAmount = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount -
                                                ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount) /
                                                 (1 + ((CDbl(taxRate) / 100))))
                                Else
                                    taxAmount =
                                        (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount) * (taxRate / 100)
                                End If
                            Else
                                taxAmount = 0
                            End If

                            ' Withholding is computed only when the line's Wtax dropdown is "Y".
                            ' It uses the vendor's withholding code and its latest rate effective
                            ' before now; without a matching rate the amount stays 0.
                            If cboGvWtax.SelectedValue = "Y" Then
                                'withHolding tax.
                                Dim withHoldingTaxData As New DataTable
                                strSQL = "Select Rate, " +
                                         "       category, " +
                                         "       BaseType FRom withholdingtax Where wtcode = '" & Replace(lineWtaxTcode, "'", "''") &
                                         "'    and effecDate < now() Order by effecdate desc Limit 1"
                                withHoldingTaxData = DBSetting.GetSQLQuery(strSQL, Session("dbName"))

                                For Each rw In withHoldingTaxData.Rows
                                    ' BaseType "N" excludes VAT from the base. At 2% on 540,
                                    ' inclusive gives (540 - 57.86) x 0.02 = 9.64 and exclusive
                                    ' gives 540 x 0.02 = 10.80. Other base types give 10.80 when
                                    ' inclusive and (540 + 64.80) x 0.02 = 12.10 when exclusive.
                                    If Trim(rw("BaseType")) = "N" Then
                                        If UCase(cboVATInc.SelectedValue) = "Y" Then
                                            lineWtaxAmount =
                                                (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount -
                                                 taxAmount) * (CDbl(rw("rate")) / 100)
                                        Else
                                            lineWtaxAmount =
                                                (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount) *
                                                (CDbl(rw("rate")) / 100)
                                        End If
                                    Else
                                        If UCase(cboVATInc.SelectedValue) = "Y" Then
                                            lineWtaxAmount =
                                                (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount) *
                                                (CDbl(rw("rate")) / 100)
                                        Else
                                            lineWtaxAmount =
                                                (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount +
                                                 taxAmount) * (CDbl(rw("rate")) / 100)
                                        End If
                                    End If

                                    If Trim(rw("category")) = "I" Then
                                        lineWtaxAmount = lineWtaxAmount
                                    Else
                                        lineWtaxAmount = lineWtaxAmount
                                    End If
                                Next
                                'end of withhholding tax
                            Else
                                lineWtaxAmount = 0
                            End If

                            'line total in local currency
                            If UCase(cboVATInc.SelectedValue) = "Y" Then
                                ' Inclusive lines keep the discounted amount of 540, since VAT is
                                ' already inside; exclusive lines add it, 540 + 64.80 = 604.80.
                                ' The next step multiplies this by the exchange rate, e.g. 540 x
                                ' 50 = 27000 for foreignTotal.
                                localTotal = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount
                            Else
                                localTotal = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount + taxAmount
                            End If

                            'line total in foreign currency
                            foreignTotal = localTotal * CDbl(txtExchangeRate.Text)

                            ' Rewrites the line by ID. unitprice, qty and discount store the
                            ' entered price, quantity and percent, so unitprice no longer holds
                            ' the line total AddItem wrote. currencyCode is always PHP, while
                            ' lineCurrency holds the selected currency. The custom U_ fragments
                            ' sit between Wtax and WtaxAmount and rely on their trailing comma.
                            Dim txtQuery = "Update apcreditmemol set " &
                                   "  itemnm = '" & Replace(Replace(Trim(txtDescription.Text), "\", "\\"), "'", "''") & "', " &
                                   "   unitprice = '" & CDbl(txtUnitPrice.Text) & "', " &
                                   "   currencyCode  = '" & localCurr & "', " &
                                   "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " &
                                   "   qty = '" & CDbl(txtItemQty.Text) & "', " &
                                   "   wrhse = '" & Replace(cboGvWarehouse.SelectedValue, "'", "''") & "', " &
                                   "    UoMCode = '" & Replace(Replace(UoMCode, "\", "\\"), "'", "''") & "', " &
                                   "   discount = '" & CDbl(txtDiscount.Text) & "', " &
                                   "   inventoryUOM = '" & Replace(invUom, "'", "''") & "', " &
                                   "   ItemsPerUnit = '" & ItemQty & "', " &
                                   "   taxCode = '" & Replace(taxCode, "'", "''") & "', " &
                                   "   taxAmount = '" & taxAmount & "', " &
                                   "   lineTotalLocal = '" & localTotal & "', " &
                                   "   lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " &
                                   "   lineTotalForeign = '" & foreignTotal & "', " &
                                   "   Wtax = '" & Replace(cboGvWtax.SelectedValue, "'", "''") & "', " & strUField & "   WtaxAmount = '" _
                                   & lineWtaxAmount & "', " &
                                   "   vatinc = '" & Replace(cboVATInc.SelectedValue, "'", "''") & "', " &
                                   "   ocrCode = '" & Trim(Replace(Replace(txtOcrCode.Text, "\", "\\"), "'", "''")) & "', " &
                                   "  ocrCode2 = '" & Trim(Replace(Replace(txtOcrCode2.Text, "\", "\\"), "'", "''")) & "', " &
                                   "  ocrCode3 = '" & Trim(Replace(Replace(txtOcrCode3.Text, "\", "\\"), "'", "''")) & "', " &
                                   "  ocrCode4 = '" & Trim(Replace(Replace(txtOcrCode4.Text, "\", "\\"), "'", "''")) & "', " &
                                   "  ocrCode5 = '" & Trim(Replace(Replace(txtOcrCode5.Text, "\", "\\"), "'", "''")) & "' " &
                                   "where ID = '" & Replace(intLineID, "'", "''") & "' "

                            DBSetting.RunSQL(txtQuery, Session("dbName"))

                            ' Scales every RM row of the same BOM in this transaction, branch and
                            ' user by the new FG quantity: an FG quantity of 2 and a BOM quantity
                            ' of 3 give 6. Rows are matched on bomID and on item code against
                            ' bomrawmaterials. The FG row itself is excluded by the bomClass
                            ' filter.
                            txtQuery =
                                "Update apcreditmemol ln" & _
                                " JOIN bomrawmaterials b on b.bomID = ln.bomID" & _
                                " and ln.itemcd= b.itemcode " & _
                                " set " & _
                                "  ln.qty = (" & CDbl(txtItemQty.Text) & " * b.qty)" & _
                                " where " & _
                                "ln.transno='" & Session("transNo") & "' " & _
                                "       and ln.brcode='" & Session("brcode") & "' " & _
                                "       and ln.usercd='" & Session("usercd") & "' " & _
                                "       and ln.bomID='" & Replace(lblBomID.Text, "'", "''") & "' " & _
                                "       and ln.bomClass='RM' "
                            DBSetting.RunSQL(txtQuery, Session("dbName"))
                        End If
                    Else
                        ' Non-FG lines use the same change test. With quantity already above zero
                        ' it always holds as well, so each such line is rewritten.
                        If txtItemQty.Text <> lblItemQty.Text _
                     Or txtUnitPrice.Text <> lblUnitPrice.Text _
                     Or txtDiscount.Text <> lblDiscount.Text _
                     Or cboGvTaxCode.SelectedValue <> lblTaxCode.Text _
                     Or cboGvWarehouse.SelectedValue <> lblWrhse.Text _
                     Or cboGvUom.SelectedValue <> lblUOM.Text _
                     Or txtOcrCode.Text <> lblOcrCode.Text _
                     Or txtOcrCode2.Text <> lblOcrCode2.Text _
                     Or txtOcrCode3.Text <> lblOcrCode3.Text _
                     Or txtOcrCode4.Text <> lblOcrCode4.Text _
                     Or txtOcrCode5.Text <> lblOcrCode5.Text _
                     Or Trim(txtDescription.Text) <> Trim(lblDescription.Text) _
                     Or CDbl(txtItemQty.Text) > 0 Then
                            ' Service lines default a non-numeric items-per-unit or discount to 0
                            ' so the checks below pass.
                            If UCase(cboDocType.SelectedValue) = "SERVICE" Then
                                If Not IsNumeric(txtItemsPerUnit.Text) Then
                                    txtItemsPerUnit.Text = 0
                                End If
                                If Not IsNumeric(txtDiscount.Text) Then
                                    txtDiscount.Text = 0
                                End If
                            End If
                            If Not IsNumeric(txtItemQty.Text) Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " &
                                                 Replace(lineCode, "'", ""),
                                                 "Invalid quantity")
                                Exit Sub
                            End If

                            ' Every line in this branch needs a numeric items-per-unit value,
                            ' including Service lines, which were defaulted just above.
                            If Not IsNumeric(txtItemsPerUnit.Text) Then
                                ShowPopupMessage("You have entered an invalid Items per Unit for item code " &
                                                 Replace(lineCode, "'", ""),
                                                 "Invalid Items per Unit")
                                Exit Sub
                            End If

                            If Not IsNumeric(txtUnitPrice.Text) Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " &
                                                 Replace(lineCode, "'", ""),
                                                 "Invalid unit price")
                                Exit Sub
                            End If

                            If Not IsNumeric(txtDiscount.Text) Then
                                ShowPopupMessage(
                                    "You have entered an invalid Discount % for item code " & Replace(lineCode, "'", ""),
                                    "Invalid Discount %")
                                Exit Sub
                            End If

                            Dim UnitPrice As Double = 0.0

                            ' The same exchange-rate reset as in the FG branch; the corrected
                            ' textbox value feeds exchangeRate and foreignTotal.
                            If cboCurrency.SelectedValue = "PHP" Then
                                UnitPrice = CDbl(txtUnitPrice.Text)
                            Else
                                If Not IsNumeric(txtExchangeRate.Text) Then
                                    txtExchangeRate.Text = "1"
                                End If
                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                UnitPrice = CDbl(txtUnitPrice.Text) * CDbl(txtExchangeRate.Text)
                            End If

                            Dim ItemQty As Double = CDbl(1)


                            Dim UoMCode As String = ""
                            Dim invUom As String = ""
                            Dim ItemDiscount As Double = 0.0
                            Dim taxCode As String = ""
                            Dim vatPerc As String = ""
                            Dim taxRate As Double = 0.0
                            Dim taxAmount As Double = 0
                            Dim localCurr As String = "PHP"
                            Dim localTotal As Double = 0.0
                            Dim foreignTotal As Double = 0.0
                            Dim lineWtaxTcode As String = ""
                            Dim lineWtaxAmount As Double = 0.0
                            Dim rateDB As New DataTable
                            strSQL = "select  ifnull(t.name,'') as taxName, " & _
                                     "         ifnull((SELECT wTCode from vendor where code='" & _
                                     EscapeSqlText(txtVendorCode.Text) & "'),'') as wTCode, " & _
                                     "         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & _
                                     Replace(Trim(cboGvTaxCode.SelectedValue), "'", "''") & "' "
                            rateDB = DBSetting.GetSQLQuery(strSQL, Session("dbName"))

                            For Each rw In rateDB.Rows
                                taxCode = cboGvTaxCode.SelectedValue
                                taxRate = rw("rate")
                                lineWtaxTcode = rw("wTCode")
                            Next

                            'end of tax rate

                            If Trim(taxCode) = "" Then
                                vatPerc = "E"
                            Else
                                vatPerc = "L"
                            End If

                            ' Service lines store no UoM and an ItemsPerUnit of 1, regardless of
                            ' the 0 that may have been put in txtItemsPerUnit above.
                            If cboDocType.SelectedValue = "Service" Then
                                UoMCode = ""
                                invUom = ""
                                ItemQty = 1
                            Else
                                ' The same UoM rule as the FG branch: either the typed unit, or
                                ' the dropdown value up to the first "<".
                                If lblUOM.Text = "-1" Then
                                    UoMCode = Trim(txtUOM.Text)
                                Else
                                    strArray = cboGvUom.SelectedValue.Split("<"c)
                                    UoMCode = strArray(0)
                                End If

                                invUom = lblInventoryUoM.Text
                                ' Already checked as numeric above, so the conversion to Double
                                ' succeeds.
                                ItemQty = txtItemsPerUnit.Text
                            End If

                            ' The discount, VAT, withholding and total formulas match the FG
                            ' branch. For example, price 200, quantity 3 and 10% give a 60
                            ' discount on a 600 gross and 540 as the VAT base.
                            ItemDiscount = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) * (CDbl(txtDiscount.Text) / 100)

                            If taxRate > 0 And vatPerc = "L" Then
                                If UCase(cboVATInc.SelectedValue) = "Y" Then
                                    taxAmount = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount -
                                                ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount) /
                                                 (1 + ((CDbl(taxRate) / 100))))
                                Else
                                    taxAmount =
                                        (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount) *
                                        (taxRate / 100)
                                End If
                            Else
                                taxAmount = 0
                            End If

                            If cboGvWtax.SelectedValue = "Y" Then
                                'withHolding tax.
                                Dim withHoldingTaxData As New DataTable
                                strSQL = "Select Rate, " +
                                         "       category, " +
                                         "       BaseType FRom withholdingtax Where wtcode = '" & Replace(lineWtaxTcode, "'", "''") &
                                         "'    and effecDate < now() Order by effecdate desc Limit 1"
                                withHoldingTaxData = DBSetting.GetSQLQuery(strSQL, Session("dbName"))

                                For Each rw In withHoldingTaxData.Rows
                                    If Trim(rw("BaseType")) = "N" Then
                                        If UCase(cboVATInc.SelectedValue) = "Y" Then
                                            lineWtaxAmount =
                                                (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount -
                                                 taxAmount) * (CDbl(rw("rate")) / 100)
                                        Else
                                            lineWtaxAmount =
                                                (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount) *
                                                (CDbl(rw("rate")) / 100)
                                        End If
                                    Else
                                        If UCase(cboVATInc.SelectedValue) = "Y" Then
                                            lineWtaxAmount =
                                                (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount) *
                                                (CDbl(rw("rate")) / 100)
                                        Else
                                            lineWtaxAmount =
                                                (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount +
                                                 taxAmount) * (CDbl(rw("rate")) / 100)
                                        End If
                                    End If

                                    If Trim(rw("category")) = "I" Then
                                        lineWtaxAmount = lineWtaxAmount
                                    Else
                                        lineWtaxAmount = lineWtaxAmount
                                    End If
                                Next
                                'end of withhholding tax
                            Else
                                lineWtaxAmount = 0
                            End If


                            'line total in local currency
                            If UCase(cboVATInc.SelectedValue) = "Y" Then
                                localTotal = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount
                            Else
                                localTotal = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - ItemDiscount + taxAmount
                            End If

                            'line total in foreign currency
                            foreignTotal = localTotal * CDbl(txtExchangeRate.Text)

                            ' The same update as the FG branch, except that the custom U_
                            ' fragments are spliced after lineTotalForeign. No RM quantities are
                            ' rescaled for these lines.
                            Dim txtQuery = "Update apcreditmemol set " & _
                                           "  itemnm = '" & Replace(Replace(Trim(txtDescription.Text), "\", "\\"), "'", "''") & "', " & _
                                           "   unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                                           "   currencyCode  = '" & localCurr & "', " & _
                                           "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                           "   qty = '" & CDbl(txtItemQty.Text) & "', " & _
                                           "   wrhse = '" & Replace(cboGvWarehouse.SelectedValue, "'", "''") & "', " & _
                                           "    UoMCode = '" & Replace(Replace(UoMCode, "\", "\\"), "'", "''") & "', " & _
                                           "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                           "   inventoryUOM = '" & Replace(invUom, "'", "''") & "', " & _
                                           "   ItemsPerUnit = '" & ItemQty & "', " & _
                                           "   taxCode = '" & Replace(taxCode, "'", "''") & "', " & _
                                           "   taxAmount = '" & taxAmount & "', " & _
                                           "   lineTotalLocal = '" & localTotal & "', " & _
                                           "   lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                           "   lineTotalForeign = '" & foreignTotal & "', " & strUField & _
                                           "   Wtax = '" & Replace(cboGvWtax.SelectedValue, "'", "''") & "', " & _
                                           "   WtaxAmount = '" & lineWtaxAmount & "', " & _
                                           "   vatinc = '" & Replace(cboVATInc.SelectedValue, "'", "''") & "', " & _
                                           "   ocrCode = '" & Trim(Replace(Replace(txtOcrCode.Text, "\", "\\"), "'", "''")) & "', " & _
                                           "  ocrCode2 = '" & Trim(Replace(Replace(txtOcrCode2.Text, "\", "\\"), "'", "''")) & "', " & _
                                           "  ocrCode3 = '" & Trim(Replace(Replace(txtOcrCode3.Text, "\", "\\"), "'", "''")) & "', " & _
                                           "  ocrCode4 = '" & Trim(Replace(Replace(txtOcrCode4.Text, "\", "\\"), "'", "''")) & "', " & _
                                           "  ocrCode5 = '" & Trim(Replace(Replace(txtOcrCode5.Text, "\", "\\"), "'", "''")) & "' " & _
                                           "where ID = '" & Replace(intLineID, "'", "''") & "' "

                            DBSetting.RunSQL(txtQuery, Session("dbName"))
                        End If
                    End If
                End If
            End If
        Next


        ' Runs only when every row passed validation. An earlier Exit Sub skips this, leaving the
        ' buttons and the exchange-rate field as they were while earlier rows are already saved.
        PopulateItems()
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False


        ' The exchange rate field is locked again together with the grid.
        txtExchangeRate.Enabled = False
    End Sub

End Class
