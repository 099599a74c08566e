Imports QCore
Imports VBDBHelper
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext

Partial Class PurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Saves the grid's edited purchase order lines back to the purchaseorderl table. It first
    ''' checks that the grid has rows and a default VAT-inclusive choice, then reads the vendor's
    ''' VAT group and rate. It then walks each data row of gvList: it reconciles discount percent
    ''' against discount amount, builds a SET fragment for custom fields, validates the row,
    ''' computes tax and line totals, and updates the line by its polID. Rows with a positive
    ''' lblBomID and class FG also rescale the quantities of the RM lines of the same BOM. Any
    ''' failed check shows a popup and exits at once, so rows already updated stay saved and the
    ''' closing grid refresh and button reset are skipped.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        ' Holds the SQL text for every query and update in this handler; it is overwritten before
        ' each use.
        Dim sLineUpdate As String = ""

        ' oBase supplies GetSQLQuery for reads and RunSQL for updates, and each call is given
        ' Session("dbName") as the target database.
        Dim oBase As New BasePage

        ' These guards run before any database work: an empty grid or a blank default
        ' VAT-inclusive selection shows a popup and stops the handler.
        If gvList.Rows.Count = 0 Then
            ShowPopupMessage("Kindly add an item before applying any changes.", "No Items in the list")
            Exit Sub
        ElseIf cboDefVatInc.SelectedValue = "" Then
            ShowPopupMessage("Please select default vat inc.", "No default vat inc")
            Exit Sub
        End If

        ' The vendor code goes into the SQL text through SqlText.
        Dim supplierCode As String = txtVendorCode.Text

        Dim dtSupp As New DataTable
        Dim sBrand As String = ""
        Dim sSlsCode As String = ""
        Dim sOrigNo As String = ""

        ' These start with the vendor's tax settings, but every row that is written replaces them
        ' with its own tax code and rate before any tax is calculated.
        Dim supplierTax As String = ""
        Dim supplierTaxRate As Double = 0
        Dim supplierTaxType As String = ""

        ' Returns the vendor's ECVatGroup, or '' when it has none, and that group's rate, or 0
        ' through ifnull. The last two columns are constants, not table data.
        sLineUpdate = "SELECT ifnull(c.ECVatGroup,'') as ECVatGroup," & _
        "         ifnull((select rate from taxgroup where code=c.ECVatGroup) ,0) as taxrate, " & _
        "       '' as U_SalesEmpCode, " & _
        "       'ALL' as u_brand From vendor c Where c.code = '" & SqlText(supplierCode) & "'"

        ' dtSupp is reused further down for each row's tax-group lookup.
        dtSupp = oBase.GetSQLQuery(sLineUpdate, Session("dbName"))
        ' Exit For means only the first returned row is read; an unknown vendor returns no rows,
        ' so the defaults "", 0 and "" remain.
        For Each oRow In dtSupp.Rows
            sBrand = ""
            sSlsCode = oRow("U_SalesEmpCode")
            sOrigNo = oRow("u_brand")
            supplierTax = oRow("ECVatGroup")
            supplierTaxRate = oRow("taxrate")
            ' A blank VAT group gives type "E" and any group gives "L"; later, tax is computed
            ' only when the type is "L" and the rate is above 0.
            If supplierTax = "" Then
                supplierTaxType = "E"
            Else
                supplierTaxType = "L"
            End If
            Exit For
        Next

        ' The RowType check skips header and footer rows, so only item lines are processed.
        For Each row As GridViewRow In gvList.Rows
            If row.RowType = DataControlRowType.DataRow Then
                ' Cell 1 holds the item code and cell 2 the name; the name is HTML-decoded because
                ' bound cell text is rendered HTML-encoded.
                Dim itemcode As String = row.Cells(1).Text
                Dim itemName As String = System.Web.HttpUtility.HtmlDecode(row.Cells(2).Text)

                ' A table cell is not a naming container, so FindControl on Cells(0) searches the
                ' whole row's controls. Each editable control pairs with a label that keeps the
                ' value as loaded, and the two are compared later to detect changes.
                Dim txtDescription As TextBox = TryCast(row.Cells(0).FindControl("txtDescription"), TextBox)
                Dim lblDescription As Label = TryCast(row.Cells(0).FindControl("lblDescription"), Label)
                ' For any document type other than "Service", the description is reset to the item
                ' name, so an edited description is kept only on service documents.
                If cboDocType.SelectedValue <> "Service" Then
                    txtDescription.Text = itemName
                End If
                Dim txtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblUnitPrice As Label = TryCast(row.Cells(0).FindControl("lblUnitPrice"), Label)

                Dim txtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemQty As Label = TryCast(row.Cells(0).FindControl("lblItemQty"), Label)

                Dim lblBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)

                Dim gvTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim lblTaxCode As Label = TryCast(row.Cells(0).FindControl("lblTaxCode"), Label)

                Dim gvUom As DropDownList = TryCast(row.Cells(0).FindControl("cboGvUom"), DropDownList)
                Dim lblUom As Label = TryCast(row.Cells(0).FindControl("lblUOM"), Label)
                ' These three use a plain assignment instead of TryCast, so a control of another
                ' type raises a cast error here instead of giving Nothing.
                Dim txtUom As TextBox = row.Cells(0).FindControl("txtUOM")
                Dim lblItemsPerUnit As Label = row.Cells(0).FindControl("lblItemsPerUnit")
                Dim txtItemsPerUnit As TextBox = row.Cells(0).FindControl("txtItemsPerUnit")

                Dim gvWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim lblWarehouse As Label = TryCast(row.Cells(0).FindControl("lblWrhse"), Label)

                Dim gvVatInc As DropDownList = TryCast(row.Cells(0).FindControl("cboVATInc"), DropDownList)
                Dim lblVatInc As Label = TryCast(row.Cells(0).FindControl("lblVATInc"), Label)

                Dim txtGvDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim lblDiscount As Label = TryCast(row.Cells(0).FindControl("lblDiscount"), Label)

                Dim txtGvDiscountAmount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscountAmount"), TextBox)
                Dim lblDiscountAmount As Label = TryCast(row.Cells(0).FindControl("lblDiscountAmount"), Label)
                ' When hidIsEdited is "1", a positive percent always wins and the amount is
                ' recalculated. Example: price 200 and 10 percent give an amount of 20. Otherwise
                ' the amount is filled from the percent only when it is still 0. In both modes a
                ' zero percent with a positive amount derives the percent, for example 30 / 200 *
                ' 100 = 15.
                If hidIsEdited.Value = "1" Then
                    If txtGvDiscount.Text = "" Then
                        txtGvDiscount.Text = "0"
                    End If
                    ' These comparisons and products convert the text to numbers implicitly, so
                    ' discount, amount and price are expected to hold numeric text here.
                    If txtGvDiscount.Text > 0 Then
                        txtGvDiscountAmount.Text = txtUnitPrice.Text * (txtGvDiscount.Text / 100)
                    ElseIf txtGvDiscountAmount.Text > 0 Then
                        txtGvDiscount.Text = (txtGvDiscountAmount.Text / txtUnitPrice.Text) * 100
                    End If
                Else
                    If txtGvDiscount.Text > 0 Then
                        If txtGvDiscountAmount.Text = 0 Then
                            txtGvDiscountAmount.Text = txtUnitPrice.Text * (txtGvDiscount.Text / 100)
                        End If
                    ElseIf txtGvDiscountAmount.Text > 0 Then
                        txtGvDiscount.Text = (txtGvDiscountAmount.Text / txtUnitPrice.Text) * 100
                    End If
                End If

                ' The item group is used by the warehouse permission query, the inventory UoM is
                ' stored on the line, and polID is the key of the UPDATE.
                Dim lblItemGroup As Label = TryCast(row.Cells(15).FindControl("lblItemGroup"), Label)
                Dim lblInventoryUoM As Label = TryCast(row.Cells(15).FindControl("lblInventoryUoM"), Label)

                Dim sPolID As Label = TryCast(row.Cells(15).FindControl("lblPolID"), Label)
                Dim polid As String = sPolID.Text

                Dim oTxtOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim oTxtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim oTxtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim oTxtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim oTxtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)

                Dim lblOcrCode As Label = TryCast(row.Cells(0).FindControl("lblOcrCode"), Label)
                Dim lblOcrCode2 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim lblOcrCode3 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim lblOcrCode4 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim lblOcrCode5 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode5"), Label)


                Dim txtWarranty As TextBox = TryCast(row.Cells(0).FindControl("txtWarranty"), TextBox)

                'add custom fields

                Dim sUserDefineField As String = ""

                ' Each custom-field definition row gives dataType, validationType, aliasID and
                ' descr. Each one appends a fragment such as "U_Color = 'Red'," that ends in a
                ' separator, so it can go straight after SET and before the fixed column list.
                Dim dtCfl As New DataTable
                dtCfl = CustomFields(g_TableNameLine)

                For Each dtRow In dtCfl.Rows
                    ' Alphanumeric fields read a text box named "txtU_" plus the alias when there
                    ' is no validation, or a dropdown named "cboU_" plus the alias for a list of
                    ' values.
                    If dtRow("dataType") = "A" Then ' alphanumeric
                        Select Case dtRow("validationType")
                            Case "N"
                                'No validation
                                Dim oTextBox As TextBox = TryCast(row.Cells(0).FindControl("txtU_" & dtRow("aliasID")), TextBox)
                                If Trim(sUserDefineField) = "" Then
                                    sUserDefineField = "U_" & dtRow("aliasID") & " = '" & Trim(SqlText(oTextBox.Text)) & "',"
                                Else
                                    sUserDefineField = sUserDefineField & "U_" & dtRow("aliasID") & " = '" & Trim(SqlText(oTextBox.Text)) & "',"
                                End If
                            Case "V"
                                'List of Values
                                Dim ocboDropdownList As DropDownList = TryCast(row.Cells(0).FindControl("cboU_" & dtRow("aliasID")), DropDownList)
                                If Trim(sUserDefineField) = "" Then
                                    sUserDefineField = "U_" & dtRow("aliasID") & " = '" & Trim(Replace(ocboDropdownList.SelectedValue, "'", "''")) & "',"
                                Else
                                    sUserDefineField = sUserDefineField & "U_" & dtRow("aliasID") & " = '" & Trim(Replace(ocboDropdownList.SelectedValue, "'", "''")) & "'"
                                End If
                        End Select

                    ElseIf dtRow("dataType") = "N" Then 'numeric
                        ' Numeric fields must pass IsNumeric. A failing value shows a popup but
                        ' does not exit, so the row is still processed and that field is left out
                        ' of the SET list, which keeps the column's stored value.
                        Select Case dtRow("validationType")
                            Case "N"
                                'No validation
                                Dim oTextBox As TextBox = TryCast(row.Cells(0).FindControl("txtU_" & dtRow("aliasID")), TextBox)
                                If IsNumeric(oTextBox.Text) Then
                                    If Trim(sUserDefineField) = "" Then
                                        sUserDefineField = "U_" & dtRow("aliasID") & " = '" & CDbl(oTextBox.Text) & "',"
                                    Else
                                        sUserDefineField = sUserDefineField & "U_" & dtRow("aliasID") & " = '" & CDbl(oTextBox.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dtRow("descr"), "'", ""), "Invalid entry")
                                End If
                            Case "V"
                                'List of Values
                                Dim ocboDropdownList As DropDownList = TryCast(row.Cells(0).FindControl("cboU_" & dtRow("aliasID")), DropDownList)
                                If IsNumeric(ocboDropdownList.SelectedValue) Then
                                    If Trim(sUserDefineField) = "" Then
                                        sUserDefineField = "U_" & dtRow("aliasID") & " = '" & CDbl(ocboDropdownList.SelectedValue) & "', "
                                    Else
                                        sUserDefineField = sUserDefineField & "U_" & dtRow("aliasID") & " = '" & CDbl(ocboDropdownList.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dtRow("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select

                    End If
                Next

                ' A non-numeric quantity becomes 1 on service documents and stops the handler
                ' otherwise. A numeric quantity leads to the UoM and tax-code checks instead.
                If Not IsNumeric(txtItemQty.Text) Then
                    If cboDocType.SelectedValue = "Service" Then
                        txtItemQty.Text = 1
                    Else
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcode, "'", ""), "Invalid quantity")
                        Exit Sub
                    End If
                Else

                    ' When lblUom holds "-1", the UoM is typed into txtUom, so that text must not
                    ' be blank; otherwise the UoM comes from the gvUom dropdown, which must have a
                    ' selected text.
                    If lblUom.Text = "-1" And txtUom.Text = "" And cboDocType.SelectedValue <> "Service" Then
                        ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcode, "'", ""), "Invalid Unit of Measure")
                        Exit Sub
                    End If
                    If gvTaxCode.SelectedItem.Text = "" Then
                        ShowPopupMessage("You have entered/selected an invalid Tax Code for item code " & Replace(itemcode, "'", ""), "Invalid Tax Code")
                        Exit Sub
                    End If

                    If lblUom.Text <> "-1" And cboDocType.SelectedValue <> "Service" Then
                        If gvUom.SelectedItem.Text = "" Then
                            ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcode, "'", ""), "Invalid Unit of Measure")
                            Exit Sub
                        End If
                    End If

                End If

                'update details for bom item (FG)

                If lblBomID.Text > 0 And UCase(lblBomClass.Text) = "FG" Then

                    ' This branch handles BOM rows of class FG. It checks every numeric input
                    ' again, writes the line, and then rescales its RM component lines. All other
                    ' rows go to the Else branch further down.
                    If Not IsNumeric(txtItemQty.Text) Then
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcode, "'", ""), "Invalid quantity")
                        Exit Sub
                    End If

                    If Not IsNumeric(txtUnitPrice.Text) Then
                        ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemcode, "'", ""), "Invalid unit price")
                        Exit Sub
                    End If

                    If Not IsNumeric(txtGvDiscount.Text) Then
                        ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemcode, "'", ""), "Invalid Discount %")
                        Exit Sub
                    End If

                    If Not IsNumeric(txtGvDiscountAmount.Text) Then
                        ShowPopupMessage("You have entered an invalid Discount Amount % for item code " & Replace(itemcode, "'", ""), "Invalid Discount Amount")
                        Exit Sub
                    End If

                    If lblUom.Text = "-1" And txtUom.Text = "" And cboDocType.SelectedValue <> "Service" Then
                        ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcode, "'", ""), "Invalid Unit of Measure")
                        Exit Sub
                    End If
                    If gvTaxCode.SelectedItem.Text = "" Then
                        ShowPopupMessage("You have entered/selected an invalid Tax Code for item code " & Replace(itemcode, "'", ""), "Invalid Tax Code")
                        Exit Sub
                    End If

                    If lblUom.Text <> "-1" And cboDocType.SelectedValue <> "Service" Then
                        If gvUom.SelectedItem.Text = "" Then
                            ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcode, "'", ""), "Invalid Unit of Measure")
                            Exit Sub
                        End If
                    End If

                    ' VB's Or evaluates every operand. Because a positive quantity alone makes the
                    ' test true, every row with a quantity above 0 is rewritten even if nothing
                    ' changed.
                    If txtItemQty.Text <> lblItemQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text _
                        Or txtGvDiscount.Text <> lblDiscount.Text _
                        Or gvTaxCode.SelectedValue <> lblTaxCode.Text _
                    Or gvUom.SelectedValue <> lblUom.Text Or oTxtOcrCode.Text <> lblOcrCode.Text _
                    Or oTxtOcrCode2.Text <> lblOcrCode2.Text Or oTxtOcrCode3.Text <> lblOcrCode3.Text Or oTxtOcrCode4.Text <> lblOcrCode4.Text _
                    Or oTxtOcrCode5.Text <> lblOcrCode5.Text _
                    Or gvWarehouse.SelectedValue <> lblWarehouse.Text Or txtItemQty.Text > 0 Then

                        If Not IsNumeric(txtItemQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If

                        If Not IsNumeric(txtUnitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemcode, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If

                        If Not IsNumeric(txtGvDiscount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemcode, "'", ""), "Invalid Discount %")
                            Exit Sub
                        End If

                        If lblUom.Text = "-1" And txtUom.Text = "" And cboDocType.SelectedValue <> "Service" Then
                            ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcode, "'", ""), "Invalid Unit of Measure")
                            Exit Sub
                        End If
                        If gvTaxCode.SelectedItem.Text = "" Then
                            ShowPopupMessage("You have entered/selected an invalid Tax Code for item code " & Replace(itemcode, "'", ""), "Invalid Tax Code")
                            Exit Sub
                        End If

                        If lblUom.Text <> "-1" And cboDocType.SelectedValue <> "Service" Then
                            If gvUom.SelectedItem.Text = "" Then
                                ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcode, "'", ""), "Invalid Unit of Measure")
                                Exit Sub
                            End If
                        End If


                        ' For any currency other than "PHP", a blank, non-numeric or zero exchange
                        ' rate is written back to the box as "1". The later CDbl of
                        ' txtExchangeRate for lineTotalForeign and the UPDATE then read that
                        ' value.
                        Dim out1 As Double = 0.0
                        If cboCurrency.SelectedValue = "PHP" Then
                            out1 = txtUnitPrice.Text
                        Else
                            If IsNumeric(txtExchangeRate.Text) = False Then
                                txtExchangeRate.Text = "1"
                            End If
                            If CDbl(txtExchangeRate.Text) = 0 Then
                                txtExchangeRate.Text = "1"
                            End If
                            out1 = txtUnitPrice.Text * CDbl(txtExchangeRate.Text)
                        End If

                        ' These are fresh for each row. lineCurr is always stored as currencyCode,
                        ' while lineCurrency takes the currency combo's value.
                        Dim ItemsPerUnit As Double = 1

                        Dim UoMCode As String = ""
                        Dim InvntryUoM As String = ""
                        Dim discount As Double = 0.0
                        Dim discountAmnt As Double = 0.0
                        Dim taxCode As String = ""
                        Dim taxType As String = ""
                        Dim lineTotal As Double = 0.0
                        Dim taxAmount As Double = 0.0
                        Dim lineCurr As String = "PHP"
                        Dim ltLocal As Double = 0.0
                        Dim ltForeign As Double = 0.0

                        ' Reads the rate of the tax group chosen on this row; ifnull turns a
                        ' missing rate into '0'.
                        sLineUpdate = "select  ifnull(t.name,'') as taxName, " & _
"         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & Replace(Trim(gvTaxCode.SelectedValue), "'", "''") & "' "

                        dtSupp = oBase.GetSQLQuery(sLineUpdate, Session("dbName"))

                        ' taxCode is set only when the group exists. With no match it stays "",
                        ' which gives type "E" and no tax. Until the tax calculation, taxAmount
                        ' holds the rate, not an amount.
                        For Each dtRowS In dtSupp.Rows
                            taxCode = gvTaxCode.SelectedValue
                            taxAmount = dtRowS("rate")
                        Next

                        If Trim(taxCode) = "" Then
                            taxType = "E"
                        Else
                            taxType = "L"
                        End If
                        ' The row's own tax group replaces the vendor values, and the tax
                        ' calculation below reads these variables.
                        supplierTax = taxCode
                        supplierTaxType = taxType
                        supplierTaxRate = taxAmount

                        If cboDocType.SelectedValue = "Service" Then
                            UoMCode = ""
                            InvntryUoM = ""

                            ItemsPerUnit = 1
                        Else
                            ' A dropdown value is cut at the first '<' and its first part kept;
                            ' for example "BOX<12" gives "BOX".
                            If lblUom.Text = "-1" Then
                                UoMCode = Trim(txtUom.Text)
                            Else
                                Dim sData2 As String() = gvUom.SelectedValue.Split(New Char() {"<"c})
                                UoMCode = sData2(0)
                            End If

                            InvntryUoM = lblInventoryUoM.Text

                            ' The text is converted to Double implicitly, so it must be numeric.
                            ItemsPerUnit = txtItemsPerUnit.Text

                            'validate if user is allowed to enter branch items to the warehouse/branch

                            If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
                                Dim dtWhs As New DataTable
                                ' Runs only when both Q_FilterWHSE and U_FilterWHSE in the session
                                ' are "Y". The current user needs an active control row for the
                                ' chosen warehouse whose item group is either the row's group or
                                ' '165'.
                                sLineUpdate = "SELECT l.id FROM warehousecontroll l " & _
                                " Left Join warehousecontrolh h on l.code=h.code " & _
                                " Where h.isActive = 1  " & _
                                " and h.username = '" & Replace(Session("usernm"), "'", "''") & "'  " & _
                                " and l.whsecode = '" & Replace(gvWarehouse.SelectedValue, "'", "''") & "'  " & _
                                " and (l.itemGroupCode = '" & Replace(lblItemGroup.Text, "'", "''") & "' " & _
                                " or l.itemGroupCode = '165') "

                                dtWhs = oBase.GetSQLQuery(sLineUpdate, Session("dbName"))

                                ' No matching row stops the handler with an access popup. Rows
                                ' earlier in the loop have already been written.
                                If dtWhs.Rows.Count = 0 Then
                                    ShowPopupMessage("You are not authorized to add this itemcode " & Replace(Trim(itemcode), "'", "") & " in warehouse " & gvWarehouse.SelectedValue & ".", "No Access")
                                    Exit Sub
                                End If

                            End If

                        End If

                        ' The discount amount field is per unit, so it is multiplied by the
                        ' quantity. For example, 20 off per unit with a quantity of 3 gives 60.
                        discountAmnt = txtGvDiscountAmount.Text * txtItemQty.Text

                        ' With VAT included, the tax is taken out of the discounted gross: 112 at
                        ' 12 percent gives 112 - 112 / 1.12 = 12. With VAT excluded, it is added
                        ' on: 100 at 12 percent gives 12. In every other case the tax is 0.
                        If supplierTaxRate > 0 And supplierTaxType = "L" Then
                            If UCase(gvVatInc.SelectedValue) = "Y" Then
                                taxAmount = ((txtUnitPrice.Text * txtItemQty.Text) - discountAmnt) - ((((txtUnitPrice.Text * txtItemQty.Text) - discountAmnt) / (1 + (supplierTaxRate / 100))))
                            Else
                                taxAmount = ((txtUnitPrice.Text * txtItemQty.Text) - discountAmnt) * (supplierTaxRate / 100)
                            End If
                        Else
                            taxAmount = 0
                        End If

                        ' A VAT-inclusive total is the discounted gross, since the tax is already
                        ' inside it. An exclusive total adds the tax, for example 100 + 12 = 112.
                        If UCase(gvVatInc.SelectedValue) = "Y" Then
                            lineTotal = (txtUnitPrice.Text * txtItemQty.Text) - discountAmnt
                        Else
                            lineTotal = ((txtUnitPrice.Text * txtItemQty.Text) - discountAmnt) + taxAmount
                        End If

                        ' lineTotal is stored as lineTotalLocal and this product as
                        ' lineTotalForeign; both use the rate left in txtExchangeRate.
                        ltForeign = lineTotal * CDbl(txtExchangeRate.Text)

                        ' sUserDefineField sits directly after SET, and its trailing separator
                        ' joins it to the fixed columns. Numbers are written as quoted text from
                        ' their string conversion, and the row is matched by polID alone.
                        sLineUpdate = "Update purchaseorderl set " & sUserDefineField & " " & _
                           "  itemnm = '" & SqlText(Trim(txtDescription.Text)) & "', " & _
                           "   unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                           "   currencyCode  = '" & lineCurr & "', " & _
                           "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                           "   qty = '" & CDbl(txtItemQty.Text) & "', " & _
                           "   wrhse = '" & Replace(gvWarehouse.SelectedValue, "'", "''") & "', " & _
                           "    UoMCode = '" & SqlText(UoMCode) & "', " & _
                           "   discount = '" & CDbl(txtGvDiscount.Text) & "', " & _
                           "   discountamount = '" & CDbl(txtGvDiscountAmount.Text) & "', " & _
                           "   inventoryUOM = '" & Replace(InvntryUoM, "'", "''") & "', " & _
                           "   ItemsPerUnit = '" & ItemsPerUnit & "', " & _
                           "   taxCode = '" & Replace(taxCode, "'", "''") & "', " & _
                           "   taxAmount = '" & taxAmount & "', " & _
                           "   lineTotalLocal = '" & lineTotal & "', " & _
                           "   lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                           "   lineTotalForeign = '" & ltForeign & "', " & _
                           "   vatinc = '" & Replace(gvVatInc.SelectedValue, "'", "''") & "', " & _
                           "   ocrCode = '" & SqlText(Trim(oTxtOcrCode.Text)) & "', " & _
                           "  ocrCode2 = '" & SqlText(Trim(oTxtOcrCode2.Text)) & "', " & _
                           "  ocrCode3 = '" & SqlText(Trim(oTxtOcrCode3.Text)) & "', " & _
                           "  ocrCode4 = '" & SqlText(Trim(oTxtOcrCode4.Text)) & "', " & _
                           "  ocrCode5 = '" & SqlText(Trim(oTxtOcrCode5.Text)) & "', " & _
                           "  WarrntTmpl = '" & SqlText(Trim(txtWarranty.Text)) & "'" & _
                           "where polID = '" & Replace(polid, "'", "''") & "' "

                        ' The FG line is written first; the next statement then scales its
                        ' components from the quantity just entered.
                        oBase.RunSQL(sLineUpdate, Session("dbName"))

                        ' RM lines of the same BOM that match a bomrawmaterials item get the FG
                        ' quantity times the BOM quantity; for example, 5 FGs with 2 per FG give
                        ' 10. The update is limited to lines with a blank transno for the
                        ' session's branch and user, and changes only qty.
                        sLineUpdate = "Update purchaseOrderl ln " & _
                                      "JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode  " & _
                                      "set   ln.qty = (" & CDbl(txtItemQty.Text) & " * b.qty) " & _
                                      "where ln.transno=''        and ln.brcode='" & Session("brcode") & "' " & _
                                      "       and ln.usercd='" & Session("usercd") & "' " & _
                                      "       and ln.bomID='" & Replace(lblBomID.Text, "'", "''") & "' " & _
                                      "       and ln.bomClass='RM' "

                        oBase.RunSQL(sLineUpdate, Session("dbName"))
                    End If
                Else
                    ' Non-BOM rows, and BOM rows that are not FG, use the same
                    ' change-or-positive-quantity test but are never rescaled.
                    If txtItemQty.Text <> lblItemQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text _
                        Or txtGvDiscount.Text <> lblDiscount.Text _
                        Or gvTaxCode.SelectedValue <> lblTaxCode.Text _
                    Or gvUom.SelectedValue <> lblUom.Text Or gvWarehouse.SelectedValue <> lblWarehouse.Text _
                    Or oTxtOcrCode.Text <> lblOcrCode.Text _
                    Or oTxtOcrCode2.Text <> lblOcrCode2.Text Or oTxtOcrCode3.Text <> lblOcrCode3.Text Or oTxtOcrCode4.Text <> lblOcrCode4.Text _
                    Or oTxtOcrCode5.Text <> lblOcrCode5.Text _
                    Or txtItemQty.Text > 0 Then

                        If Not IsNumeric(txtItemQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If

                        ' A non-numeric items-per-unit value becomes 1 on service documents and
                        ' stops the handler otherwise. When it is set to 1, the price, discount
                        ' and UoM checks in the Else are skipped for this row.
                        If Not IsNumeric(txtItemsPerUnit.Text) Then
                            If cboDocType.SelectedValue = "Service" Then
                                txtItemsPerUnit.Text = 1
                            Else
                                ShowPopupMessage("You have entered an invalid Items per Unit for item code " & Replace(itemcode, "'", ""), "Invalid Items per Unit")
                                Exit Sub
                            End If
                        Else
                            If Not IsNumeric(txtUnitPrice.Text) Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemcode, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If

                            If Not IsNumeric(txtGvDiscount.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemcode, "'", ""), "Invalid Discount %")
                                Exit Sub
                            End If

                            If Not IsNumeric(txtGvDiscountAmount.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount Amount % for item code " & Replace(itemcode, "'", ""), "Invalid Discount Amount")
                                Exit Sub
                            End If

                            If lblUom.Text = "-1" And txtUom.Text = "" And cboDocType.SelectedValue <> "Service" Then
                                ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcode, "'", ""), "Invalid Unit of Measure")
                                Exit Sub
                            End If

                            ' The tax-code check is in the ElseIf, so here it runs only when the
                            ' dropdown UoM check does not apply. Every row with a numeric quantity
                            ' has already passed the tax-code check near the top of the loop.
                            If lblUom.Text <> "-1" And cboDocType.SelectedValue <> "Service" Then
                                If gvUom.SelectedItem.Text = "" Then
                                    ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcode, "'", ""), "Invalid Unit of Measure")
                                    Exit Sub
                                End If
                            ElseIf gvTaxCode.SelectedItem.Text = "" Then
                                ShowPopupMessage("You have entered/selected an invalid Tax Code for item code " & Replace(itemcode, "'", ""), "Invalid Tax Code")
                                Exit Sub
                            End If
                        End If


                        ' This repeats the BOM branch: the exchange rate is reset to "1" when the
                        ' currency is not "PHP" and the rate is blank, non-numeric or zero.
                        Dim out1 As Double = 0.0
                        If cboCurrency.SelectedValue = "PHP" Then
                            out1 = txtUnitPrice.Text
                        Else
                            If IsNumeric(txtExchangeRate.Text) = False Then
                                txtExchangeRate.Text = "1"
                            End If
                            If CDbl(txtExchangeRate.Text) = 0 Then
                                txtExchangeRate.Text = "1"
                            End If
                            out1 = txtUnitPrice.Text * CDbl(txtExchangeRate.Text)
                        End If
                        Dim ItemsPerUnit As Double = 1

                        Dim UoMCode As String = ""
                        Dim InvntryUoM As String = ""
                        Dim discount As Double = 0.0
                        Dim discountAmnt As Double = 0.0
                        Dim taxCode As String = ""
                        Dim taxType As String = ""
                        Dim lineTotal As Double = 0.0
                        Dim taxAmount As Double = 0.0
                        Dim lineCurr As String = "PHP"
                        Dim ltLocal As Double = 0.0
                        Dim ltForeign As Double = 0.0

                        ' This is the same per-row tax-group lookup as in the BOM branch, and an
                        ' unknown code again gives type "E" with no tax.
                        sLineUpdate = "select  ifnull(t.name,'') as taxName, " & _
"         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & Replace(Trim(gvTaxCode.SelectedValue), "'", "''") & "' "

                        dtSupp = oBase.GetSQLQuery(sLineUpdate, Session("dbName"))

                        For Each dtRowS In dtSupp.Rows
                            taxCode = gvTaxCode.SelectedValue
                            taxAmount = dtRowS("rate")
                        Next

                        If Trim(taxCode) = "" Then
                            taxType = "E"
                        Else
                            taxType = "L"
                        End If
                        supplierTax = taxCode
                        supplierTaxType = taxType
                        supplierTaxRate = taxAmount

                        ' Service documents store no UoM and one item per unit. Other documents
                        ' take the UoM from the text box or dropdown as above, and may need
                        ' warehouse permission.
                        If cboDocType.SelectedValue = "Service" Then
                            UoMCode = ""
                            InvntryUoM = ""
                            ItemsPerUnit = 1
                        Else
                            If lblUom.Text = "-1" Then
                                UoMCode = Trim(txtUom.Text)
                            Else
                                Dim sData2 As String() = gvUom.SelectedValue.Split(New Char() {"<"c})
                                UoMCode = sData2(0)
                            End If

                            InvntryUoM = lblInventoryUoM.Text

                            ItemsPerUnit = txtItemsPerUnit.Text

                            'validate if user is allowed to enter branch items to the warehouse/branch

                            If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
                                Dim dtWhs As New DataTable
                                ' This warehouse permission query matches the one in the FG
                                ' branch; no row means the user may not add this item to the
                                ' chosen warehouse.
                                sLineUpdate = "SELECT l.id FROM warehousecontroll l " & _
                                " Left Join warehousecontrolh h on l.code=h.code " & _
                                " Where h.isActive = 1  " & _
                                " and h.username = '" & Replace(Session("usernm"), "'", "''") & "'  " & _
                                " and l.whsecode = '" & Replace(gvWarehouse.SelectedValue, "'", "''") & "'  " & _
                                " and (l.itemGroupCode = '" & Replace(lblItemGroup.Text, "'", "''") & "'" & _
                                " or l.itemGroupCode = '165')"

                                dtWhs = oBase.GetSQLQuery(sLineUpdate, Session("dbName"))

                                If dtWhs.Rows.Count = 0 Then
                                    ShowPopupMessage("You are not authorized to add this itemcode " & Replace(Trim(itemcode), "'", "") & " in warehouse " & gvWarehouse.SelectedValue & ".", "No Access")
                                    Exit Sub
                                End If

                            End If
                        End If

                        ' The tax and total calculations are the same as in the FG branch, with
                        ' the per-unit discount again multiplied by the quantity.
                        discountAmnt = txtGvDiscountAmount.Text * txtItemQty.Text

                        If supplierTaxRate > 0 And supplierTaxType = "L" Then
                            If UCase(gvVatInc.SelectedValue) = "Y" Then
                                taxAmount = ((txtUnitPrice.Text * txtItemQty.Text) - discountAmnt) - ((((txtUnitPrice.Text * txtItemQty.Text) - discountAmnt) / (1 + (supplierTaxRate / 100))))
                            Else
                                taxAmount = ((txtUnitPrice.Text * txtItemQty.Text) - discountAmnt) * (supplierTaxRate / 100)
                            End If
                        Else
                            taxAmount = 0
                        End If

                        If UCase(gvVatInc.SelectedValue) = "Y" Then
                            lineTotal = (txtUnitPrice.Text * txtItemQty.Text) - discountAmnt
                        Else
                            lineTotal = ((txtUnitPrice.Text * txtItemQty.Text) - discountAmnt) + taxAmount
                        End If

                        ltForeign = lineTotal * CDbl(txtExchangeRate.Text)

                        ' This is the same UPDATE as in the FG branch, keyed by polID, with no
                        ' component rescale afterwards.
                        sLineUpdate = "Update purchaseOrderl set " & sUserDefineField & " " & _
                           "  itemnm = '" & SqlText(Trim(txtDescription.Text)) & "', " & _
                           "   unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                           "   currencyCode  = '" & lineCurr & "', " & _
                           "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                           "   qty = '" & CDbl(txtItemQty.Text) & "', " & _
                           "   wrhse = '" & Replace(gvWarehouse.SelectedValue, "'", "''") & "', " & _
                           "    UoMCode = '" & SqlText(UoMCode) & "', " & _
                           "   discount = '" & CDbl(txtGvDiscount.Text) & "', " & _
                           "   discountamount = '" & CDbl(txtGvDiscountAmount.Text) & "', " & _
                           "   inventoryUOM = '" & Replace(InvntryUoM, "'", "''") & "', " & _
                           "   ItemsPerUnit = '" & ItemsPerUnit & "', " & _
                           "   taxCode = '" & Replace(taxCode, "'", "''") & "', " & _
                           "   taxAmount = '" & taxAmount & "', " & _
                           "   lineTotalLocal = '" & lineTotal & "', " & _
                           "   lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                           "   lineTotalForeign = '" & ltForeign & "', " & _
                           "   vatinc = '" & Replace(gvVatInc.SelectedValue, "'", "''") & "', " & _
                           "   ocrCode = '" & SqlText(Trim(oTxtOcrCode.Text)) & "', " & _
                           "  ocrCode2 = '" & SqlText(Trim(oTxtOcrCode2.Text)) & "', " & _
                           "  ocrCode3 = '" & SqlText(Trim(oTxtOcrCode3.Text)) & "', " & _
                           "  ocrCode4 = '" & SqlText(Trim(oTxtOcrCode4.Text)) & "', " & _
                           "  ocrCode5 = '" & SqlText(Trim(oTxtOcrCode5.Text)) & "', " & _
                           "  WarrntTmpl = '" & SqlText(Trim(txtWarranty.Text)) & "'" & _
                           "where polID = '" & Replace(polid, "'", "''") & "' "

                        oBase.RunSQL(sLineUpdate, Session("dbName"))
                    End If
                End If
            End If
        Next

        ' Runs only when every row passed its checks. The grid is reloaded from the database so
        ' that the stored totals appear.
        PopulateItems(Nothing)

        ' The grid returns to read-only mode: Edit is enabled again and Apply is disabled until
        ' the next edit.
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False

        txtExchangeRate.Enabled = False
        ' Resetting hidIsEdited to "0" means the next discount pass fills the amount only when it
        ' is still 0.
        hidIsEdited.Value = "0"
        ' Emits a client script call to HideLoader at the end of a successful save.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideLoader();", True)
    End Sub
End Class
