' Saves edited procurement-plan lines from the gvList grid back to the AProcurementl table when
' the apply button is clicked. Each data row takes one of two paths. A finished-good line (numeric
' BOM ID above zero, class FG) has the raw materials in its nested grid priced and written one by
' one, and their totals are then rolled up into the parent line. Any other line is rewritten only
' when an editable value differs from its label copy. Both paths look up the tax rate in TaxGroup
' and units of measure in item, compute discount, tax and totals, and issue UPDATE statements
' through a BasePage helper. A validation failure shows a popup and leaves at once, so only a full
' pass reaches the grid refresh at the end.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class AnnualProcurementPlanForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Rows are handled in grid order and each row's UPDATEs are issued before the next row is
    ''' read, so an Exit Sub on a later row leaves the statements already run for earlier rows in
    ''' place.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim strSQL As String = ""
        ' The BasePage instance is used only for its GetSQLQuery and RunSQL helpers; every query
        ' and update below targets the database named in Session("dbName").
        Dim ogen As New BasePage
        For Each row As GridViewRow In gvList.Rows
            If row.RowType = DataControlRowType.DataRow Then
                ' Column 1 carries the item code as plain cell text. Messages use it with quotes
                ' stripped, and ordinary lines use it as the key for the item lookup.
                Dim sItem As String = row.Cells(1).Text
                ' Template controls come in pairs: an editable TextBox or DropDownList, and a
                ' Label holding the value as bound. The ordinary-line path compares each pair to
                ' decide whether the row was edited.
                Dim pPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim oPrice As Label = TryCast(row.Cells(0).FindControl("lblUnitPrice"), Label)

                Dim pQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim oQty As Label = TryCast(row.Cells(0).FindControl("lblItemQty"), Label)
                Dim pBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
                Dim pBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)

                Dim sTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim sTaxCodeLbl As Label = TryCast(row.Cells(0).FindControl("lblTaxCode"), Label)
                Dim sWrhse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim sWrhseLbl As Label = TryCast(row.Cells(0).FindControl("lblWrhse"), Label)

                Dim pDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim oDiscount As Label = TryCast(row.Cells(0).FindControl("lblDiscount"), Label)

                ' The line key is searched under column 15 rather than column 0; its text selects
                ' the AProcurementl row that this grid row's final UPDATE changes.
                Dim lineID As Label = TryCast(row.Cells(15).FindControl("lbllineID"), Label)

                Dim currentLine As String = lineID.Text

                ' pBomID.Text is converted to a number for the comparison, so this test needs a
                ' numeric BOM ID. The FG class check ignores case through UCase.
                If pBomID.Text > 0 And UCase(pBomClass.Text) = "FG" Then
                    ' Finished-good lines skip the change comparison and are validated and
                    ' rewritten on every click.
                    If Not IsNumeric(pQty.Text) Then
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(sItem, "'", ""), "Invalid quantity")
                        Exit Sub
                    End If
                    If Not IsNumeric(pPrice.Text) Then
                        ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(sItem, "'", ""), "Invalid unit price")
                        Exit Sub
                    End If
                    If Not IsNumeric(pDiscount.Text) Then
                        ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(sItem, "'", ""), "Invalid Discount %")
                        Exit Sub
                    End If

                    ' These accumulators collect tax and totals from every raw material of this
                    ' finished good. The parent line's UPDATE stores the sums after the inner
                    ' loops.
                    Dim lineTaxAmount As Double = 0
                    Dim lineTotalLocal As Double = 0
                    Dim lineTotalForeign As Double = 0

                    Dim gvRawmaterials As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)

                    ' All raw-material prices are checked in a separate first pass. A bad price
                    ' therefore stops the handler before any raw material of this finished good
                    ' has been updated.
                    For Each row2 As GridViewRow In gvRawmaterials.Rows
                        If row2.RowType = DataControlRowType.DataRow AndAlso Not IsNumeric(CType(row2.Cells(5).FindControl("txtRMUnitPrice"), TextBox).Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(row2.Cells(0).Text, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                    Next

                    '' update fg
                    For Each row2 As GridViewRow In gvRawmaterials.Rows
                        If row2.RowType = DataControlRowType.DataRow Then
                            Dim sRMitm As String = row2.Cells(0).Text
                            Dim UnitPrice As TextBox = CType(row2.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                            Dim lineID2 As Label = CType(row2.Cells(5).FindControl("lblRMlineID"), Label)
                            Dim lblrmOrigRawmat As Label = CType(row2.Cells(5).FindControl("lblRowRMQty"), Label)

                            ' These defaults stand whenever a lookup returns no row: tax rate 0,
                            ' blank units of measure and a conversion of 1.
                            Dim conversion As Double = 1
                            Dim uom As String = ""
                            Dim InvUoM As String = ""
                            Dim taxRate As Double = 0
                            Dim taxCode As String = ""
                            Dim taxType As String = ""
                            Dim taxAmnt As Double = 0
                            Dim lineDiscount As Double = 0
                            Dim currecyCod As String = "PHP"
                            Dim lineTotalLocalTemp As Double = 0
                            Dim lineTotalForeignTemp As Double = 0
                            Dim exchRateTemp As Double = 0


                            If cboCurrency.SelectedValue = "PHP" Then
                                exchRateTemp = UnitPrice.Text
                            Else
                                ' A non-numeric or zero exchange rate is written back to the
                                ' textbox as "1". The later multiplications and the saved
                                ' exchangeRate column then use 1.
                                If Not IsNumeric(txtExchangeRate.Text) Then
                                    txtExchangeRate.Text = "1"
                                End If
                                If txtExchangeRate.Text = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                exchRateTemp = UnitPrice.Text * txtExchangeRate.Text
                            End If

                            Dim oItem As New DataTable
                            strSQL = "select ifnull(t.name,'') as taxName, " & _
                                                " ifnull(t.rate,'0') as rate " & _
                                                "From TaxGroup T " & _
                                                " where t.code = '" & Replace(Trim(sTaxCode.SelectedValue), "'", "''") & "' "
                            oItem = ogen.GetSQLQuery(strSQL, Session("dbName"))
                            ' Only the rate column is read. If several rows match, the last one
                            ' wins; if none match, the rate stays 0.
                            For Each dr In oItem.Rows
                                taxRate = dr("rate")
                            Next
                            ' On this path the tax type follows the rate alone: any positive rate
                            ' gives L (taxed), while zero gives E and no tax is added.
                            If taxRate > 0 Then
                                taxType = "L"
                            Else
                                taxType = "E"
                            End If

                            Dim oitem1 As New DataTable
                            strSQL = " Select i.purchasingUoM, " & _
                                "         i.inventoryUoM, " & _
                                "         ifnull(i.numinbuy,1)  as conversion " & _
                                " From item i " & _
                                " where i.itmcode='" & Replace(Trim(sRMitm), "'", "''") & "' "
                            oitem1 = ogen.GetSQLQuery(strSQL, Session("dbName"))

                            ' The conversion is taken from numinbuy only when both unit codes are
                            ' present and differ. For example, BOX versus PC with numinbuy 12
                            ' gives 12. Equal codes, or a blank on either side, give 1.
                            For Each dr In oitem1.Rows
                                uom = Trim(UCase(dr.Item("purchasingUoM")))
                                InvUoM = Trim(UCase(dr.Item("inventoryUoM")))
                                If Trim(UCase(dr.Item("purchasingUoM"))) <> "" And Trim(UCase(dr.Item("inventoryUoM"))) <> "" Then
                                    If Trim(UCase(dr.Item("purchasingUoM"))) <> Trim(UCase(dr.Item("inventoryUoM"))) Then
                                        conversion = dr.Item("conversion")
                                    Else
                                        conversion = 1
                                    End If
                                Else
                                    conversion = 1
                                End If
                            Next

                            ' The raw-material quantity is its per-unit quantity from lblRowRMQty
                            ' times the finished-good quantity; for example, 2 per unit × 5 units
                            ' = 10. The discount uses the parent's Discount %, so price 100 × 10 ×
                            ' 10% = 100.
                            lineDiscount = UnitPrice.Text * (lblrmOrigRawmat.Text * pQty.Text) * (pDiscount.Text / 100)
                            ' Tax is charged on the amount after discount. Continuing the example
                            ' with a 12% rate: (100 × 10 − 100) × 12% = 108.
                            If taxRate > 0 And taxType = "L" Then
                                taxAmnt = (UnitPrice.Text * (lblrmOrigRawmat.Text * pQty.Text) - lineDiscount) * (taxRate / 100)
                            Else
                                taxAmnt = 0
                            End If
                            ' Line total is gross minus discount plus tax: 1000 − 100 + 108 =
                            ' 1008. The foreign total multiplies that by the page exchange rate,
                            ' so at rate 1 it stays 1008.
                            lineTotalLocalTemp = UnitPrice.Text * (lblrmOrigRawmat.Text * pQty.Text) - lineDiscount + taxAmnt
                            lineTotalForeignTemp = lineTotalLocalTemp * txtExchangeRate.Text

                            ' currencyCode is always written as "PHP", while lineCurrency receives
                            ' the selected currency. qty stores the multiplied quantity from
                            ' above. The numbers are joined into the SQL text through VB's string
                            ' conversion, which uses the current culture's number format.
                            strSQL = "Update AProcurementl set  " & _
                                                 " unitprice = '" & CDbl(UnitPrice.Text) & "', " & _
                                                 "   currencyCode  = '" & currecyCod & "', " & _
                                                 "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                                 "   qty = '" & lblrmOrigRawmat.Text * pQty.Text & "', " & _
                                                 "   UoMCode = '" & Replace(uom, "'", "''") & "', " & _
                                                 "   discount = '" & CDbl(pDiscount.Text) & "', " & _
                                                 "   inventoryUOM = '" & Replace(InvUoM, "'", "''") & "', " & _
                                                 "   ItemsPerUnit = '" & conversion & "', " & _
                                                 "   taxCode = '" & Replace(taxCode, "'", "''") & "', " & _
                                                 "   taxAmount = '" & taxAmnt & "', " & _
                                                 "   lineTotalLocal = '" & lineTotalLocalTemp & "', " & _
                                                 "   lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                                 "   lineTotalForeign = '" & lineTotalForeignTemp & "' " & _
                                                 "where lineID = '" & Replace(lineID2.Text, "'", "''") & "' "
                            ' Each raw material is written at once, keyed by its own lblRMlineID,
                            ' before the parent line is updated.
                            ogen.RunSQL(strSQL, Session("dbName"))

                            ' The running sums feed the parent's taxAmount, lineTotalLocal and
                            ' lineTotalForeign.
                            lineTaxAmount = lineTaxAmount + taxAmnt
                            lineTotalLocal = lineTotalLocal + lineTotalLocalTemp
                            lineTotalForeign = lineTotalForeign + lineTotalForeignTemp
                        End If

                    Next

                    ' The parent line is also saved with the fixed currency code "PHP", matching
                    ' its raw materials.
                    Dim currecy1 As String = "PHP"

                    ' The finished-good line stores unit price 0. Its money columns hold only the
                    ' summed raw-material tax and totals, next to its own quantity, warehouse,
                    ' discount, tax code and exchange rate.
                    strSQL = "Update AProcurementl set  " & _
                             " unitprice = '0', " & _
                             "   currencyCode  = '" & currecy1 & "', " & _
                             "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                             "   qty = '" & CDbl(pQty.Text) & "', " & _
                             "   wrhse = '" & Replace(sWrhse.SelectedValue, "'", "''") & "', " & _
                             "    discount = '" & CDbl(pDiscount.Text) & "', " & _
                             "   taxCode = '" & Replace(sTaxCode.SelectedValue, "'", "''") & "', " & _
                             "   taxAmount = '" & lineTaxAmount & "', " & _
                             "   lineTotalLocal = '" & lineTotalLocal & "', " & _
                             "   lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                             "   lineTotalForeign = '" & lineTotalForeign & "' " & _
                             "where lineID = '" & Replace(currentLine, "'", "''") & "' "
                    ogen.RunSQL(strSQL, Session("dbName"))


                Else
                    ' Any one difference in quantity, price, discount, tax code or warehouse
                    ' triggers the rewrite. The comparisons are on text, so "5" against "5.00"
                    ' counts as a change, and an untouched row issues no SQL.
                    If pQty.Text <> oQty.Text Or pPrice.Text <> oPrice.Text Or pDiscount.Text <> oDiscount.Text Or sTaxCode.SelectedValue <> sTaxCodeLbl.Text Or sWrhse.SelectedValue <> sWrhseLbl.Text Then

                        ' The same three numeric checks as the finished-good path apply, but only
                        ' to rows that changed.
                        If Not IsNumeric(pQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(sItem, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        If Not IsNumeric(pPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(sItem, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                        If Not IsNumeric(pDiscount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(sItem, "'", ""), "Invalid Discount %")
                            Exit Sub
                        End If

                        Dim UnitPrice As Double = 0

                        If cboCurrency.SelectedValue = "PHP" Then
                            UnitPrice = pPrice.Text
                        Else
                            ' The exchange rate gets the same normalisation as above: a
                            ' non-numeric or zero entry becomes "1" on the page.
                            If Not IsNumeric(txtExchangeRate.Text) Then
                                txtExchangeRate.Text = "1"
                            End If
                            If txtExchangeRate.Text = 0 Then
                                txtExchangeRate.Text = "1"
                            End If
                            UnitPrice = pPrice.Text * txtExchangeRate.Text
                        End If

                        Dim conversion As Double = 1
                        Dim uom As String = ""
                        Dim InvUoM As String = ""
                        Dim taxRate As Double = 0
                        Dim taxCode As String = ""
                        Dim taxType As String = ""
                        Dim taxAmnt As Double = 0
                        Dim lineDiscount As Double = 0
                        Dim currecyCod As String = "PHP"
                        Dim lineTotalLocal As Double = 0
                        Dim lineTotalForeign As Double = 0

                        Dim oItem As New DataTable
                        strSQL = "select  ifnull(t.name,'') as taxName, " & _
                                            " ifnull(t.rate,'0') as rate " & _
                                            "From TaxGroup t " & _
                                            "where t.code = '" & Replace(Trim(sTaxCode.SelectedValue), "'", "''") & "' "
                        oItem = ogen.GetSQLQuery(strSQL, Session("dbName"))
                        ' On this path the tax code is kept only when TaxGroup returns a row for
                        ' it. A code with no match leaves taxCode empty, which selects type E and
                        ' saves an empty tax code.
                        For Each dr In oItem.Rows
                            taxRate = dr("rate")
                            taxCode = sTaxCode.SelectedValue
                        Next
                        If Trim(taxCode) = "" Then
                            taxType = "E"
                        Else
                            taxType = "L"
                        End If

                        ' Service documents skip the item lookup and are saved with blank units of
                        ' measure and a conversion of 1.
                        If cboDocType.SelectedValue = "Service" Then
                            uom = ""
                            InvUoM = ""
                            conversion = 1
                        Else
                            Dim oitem1 As New DataTable
                            strSQL = " Select i.purchasingUoM, " & _
                                "         i.inventoryUoM, " & _
                                "         ifnull(i.numinbuy,1)  as conversion " & _
                                " From item i " & _
                                " where i.itmcode='" & Replace(Trim(sItem), "'", "''") & "' "
                            oitem1 = ogen.GetSQLQuery(strSQL, Session("dbName"))

                            ' Unit codes and conversion follow the same rule as for raw materials:
                            ' numinbuy is used only when both codes are present and differ.
                            For Each dr In oitem1.Rows
                                uom = Trim(UCase(dr.Item("purchasingUoM")))
                                InvUoM = Trim(UCase(dr.Item("inventoryUoM")))
                                If Trim(UCase(dr.Item("purchasingUoM"))) <> "" And Trim(UCase(dr.Item("inventoryUoM"))) <> "" Then
                                    If Trim(UCase(dr.Item("purchasingUoM"))) <> Trim(UCase(dr.Item("inventoryUoM"))) Then
                                        conversion = dr.Item("conversion")
                                    Else
                                        conversion = 1
                                    End If
                                Else
                                    conversion = 1
                                End If
                            Next
                        End If


                        ' Worked example: price 100, quantity 5 and 10% discount give a discount
                        ' of 50. With a 12% rate, tax is (500 − 50) × 12% = 54 and the local total
                        ' is 500 − 50 + 54 = 504. At exchange rate 56, the foreign total is 504 ×
                        ' 56 = 28224.
                        lineDiscount = pPrice.Text * pQty.Text * (pDiscount.Text / 100)
                        If taxRate > 0 And taxType = "L" Then
                            taxAmnt = (pPrice.Text * pQty.Text - lineDiscount) * (taxRate / 100)
                        Else
                            taxAmnt = 0
                        End If

                        lineTotalLocal = pPrice.Text * pQty.Text - lineDiscount + taxAmnt
                        lineTotalForeign = lineTotalLocal * txtExchangeRate.Text

                        ' This statement stores the entered unit price together with the looked-up
                        ' units and conversion, keyed by the grid row's own line ID.
                        strSQL = "Update AProcurementl set  " & _
                                                     " unitprice = '" & CDbl(pPrice.Text) & "', " & _
                                                     "   currencyCode  = '" & currecyCod & "', " & _
                                                     "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                                     "   qty = '" & CDbl(pQty.Text) & "', " & _
                                                     "   UoMCode = '" & Replace(uom, "'", "''") & "', " & _
                                                     "   discount = '" & CDbl(pDiscount.Text) & "', " & _
                                                     "   inventoryUOM = '" & Replace(InvUoM, "'", "''") & "', " & _
                                                     "   ItemsPerUnit = '" & conversion & "', " & _
                                                     "   taxCode = '" & Replace(taxCode, "'", "''") & "', " & _
                                                     "   taxAmount = '" & taxAmnt & "', " & _
                                                     "   lineTotalLocal = '" & lineTotalLocal & "', " & _
                                                     "   lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                                     "   lineTotalForeign = '" & lineTotalForeign & "' " & _
                                                     "where lineID = '" & Replace(currentLine, "'", "''") & "' "
                        ogen.RunSQL(strSQL, Session("dbName"))

                    End If
                End If
            End If
        Next

        ' This point is reached only when every row passes validation. The grid is rebound from
        ' the database, editing is switched off, and the buttons swap so that Edit is enabled and
        ' Apply is not.
        PopulateItems()
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
    End Sub
End Class
