' Saves the edited procurement lines in gvList back to the Procurementl table when the apply
' button is clicked, then reloads the grid and locks it. A data row is either a finished-good
' bill-of-materials parent or an ordinary line. For a parent, each row of its nested raw-material
' grid is recalculated and written, and the parent then gets their summed tax and totals. An
' ordinary line is written only when one of its editable values differs from the label holding its
' loaded value. The shared exchange-rate textbox, currency dropdown and document type feed every
' row's arithmetic, while the TaxGroup and item tables supply tax rates and unit conversions.
Imports QCore
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class ProcurementPlanForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Rows are handled in grid order, and each update runs as soon as its values are computed. A
    ''' validation failure on a later row therefore leaves earlier rows' updates in the database and
    ''' skips the grid refresh and button toggling at the end.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnApplyChanges.Click

        Dim strSQL As String = ""
        ' objBase supplies GetSQLQuery and RunSQL, both called with the database name kept in
        ' Session("dbName").
        Dim objBase As New BasePage
        Dim gvr As GridViewRow
        ' A non-numeric exchange rate is reset to 1 before any row is read, so every later CDbl on
        ' txtExchangeRate has a number to convert.
        If Not (IsNumeric(txtExchangeRate.Text)) Then
            txtExchangeRate.Text = "1"
        End If
        ' Header and footer rows are skipped; only DataRow entries carry the edit controls.
        For Each gvr In gvList.Rows
            If gvr.RowType = DataControlRowType.DataRow Then
                ' The item code comes from the second cell's text and appears in error messages;
                ' ordinary lines also use it for the item lookup.
                Dim bomItemCode As String = gvr.Cells(1).Text
                Dim txtPrice As TextBox = TryCast(gvr.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblPrice As Label = TryCast(gvr.Cells(0).FindControl("lblUnitPrice"), Label)
                Dim txtQty As TextBox = TryCast(gvr.Cells(5).FindControl("txtItemQty"), TextBox)
                Dim lblQty As Label = TryCast(gvr.Cells(5).FindControl("lblItemQty"), Label)
                Dim lblBomCodeClass As Label = TryCast(gvr.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomCode As Label = TryCast(gvr.Cells(0).FindControl("lblBomID"), Label)
                Dim cboTax As DropDownList = TryCast(gvr.Cells(10).FindControl("cboGvTaxCode"), DropDownList)
                Dim lblTaxCode As Label = TryCast(gvr.Cells(10).FindControl("lblTaxCode"), Label)
                Dim cboWrhse As DropDownList = TryCast(gvr.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim lblWrhse As Label = TryCast(gvr.Cells(0).FindControl("lblWrhse"), Label)
                Dim txtDisc As TextBox = TryCast(gvr.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim lblDisc As Label = TryCast(gvr.Cells(0).FindControl("lblDiscount"), Label)
                ' lbllineID holds the key of this grid row's Procurementl record, used as the
                ' target of the parent update or the ordinary-line update.
                Dim lbllineId As Label = TryCast(gvr.Cells(15).FindControl("lbllineID"), Label)
                Dim strParentLineID = lbllineId.Text
                ' A row counts as a bill-of-materials parent only when its BOM ID is above zero
                ' and its class is FG in any letter case. Every other row, including FG rows with
                ' ID 0, goes to the change-detection branch. lblBomID must hold a number because
                ' CDbl throws on text it cannot convert, and And evaluates both sides.
                If CDbl(lblBomCode.Text) > 0 And UCase(lblBomCodeClass.Text) = "FG" Then

                    ' Parent values are checked before any raw-material line is touched; single
                    ' quotes are removed from the item code before it goes into the popup text.
                    If Not (IsNumeric(txtQty.Text)) Then
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(bomItemCode, "'", ""), "Invalid quantity")
                        Exit Sub
                    End If
                    If Not (IsNumeric(txtPrice.Text)) Then
                        ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(bomItemCode, "'", ""), "Invalid unit price")
                        Exit Sub
                    End If
                    If Not (IsNumeric(txtDisc.Text)) Then
                        ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(bomItemCode, "'", ""), "Invalid Discount %")
                        Exit Sub
                    End If

                    ' Running sums over the raw-material rows, written to the parent line after
                    ' the loop.
                    Dim dblTotalTaxAmount As Double = 0.0
                    Dim dblTotalLineTotalLocal As Double = 0.0
                    Dim dblTotalLineTotalForeign As Double = 0.0
                    'Update the raw material per line

                    Dim gvRm As GridView = TryCast(gvr.Cells(0).FindControl("gvRawmaterials"), GridView)
                    Dim rowRM As GridViewRow
                    ' The first pass checks every raw-material unit price, so no raw-material row
                    ' of this parent is updated unless all of them are numeric.
                    For Each rowRM In gvRm.Rows
                        If rowRM.RowType = DataControlRowType.DataRow AndAlso Not IsNumeric(CType(rowRM.Cells(5).FindControl("txtRMUnitPrice"), TextBox).Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(rowRM.Cells(0).Text, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                    Next

                    ' The second pass computes and writes each raw-material line using the
                    ' parent's quantity, discount, tax group and warehouse.
                    For Each rowRM In gvRm.Rows
                        If rowRM.RowType = DataControlRowType.DataRow Then
                            Dim itmcode As String = rowRM.Cells(0).Text
                            Dim txtRMUnitPrice As TextBox = CType(rowRM.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                            Dim lblRMlineID As Label = CType(rowRM.Cells(5).FindControl("lblRMlineID"), Label)
                            Dim lblRMQty As Label = CType(rowRM.Cells(5).FindControl("lblRowRMQty"), Label)
                            ' Defaults kept when the item lookup returns no row: one item per unit
                            ' and empty units of measure.
                            Dim itemsPerUnit As Double = 1.0
                            Dim uomCode As String = ""
                            Dim inventoryUoM As String = ""
                            Dim taxAmount As Double = 0.0
                            Dim taxGroup As String = ""
                            Dim taxCode As String = ""
                            Dim taxRate As Double = 0.0
                            Dim taxPerUnit As Double = 0.0
                            ' currencyCode is always saved as PHP; the selected currency goes to
                            ' lineCurrency instead.
                            Dim currency As String = "PHP"
                            Dim lineTotalLocal As Double = 0.0
                            Dim lineTotalforeign As Double = 0.0

                            'Compute for the foriegn amount
                            Dim forAmount As Double = 0.0
                            If cboCurrency.SelectedValue = "PHP" Then
                                forAmount = CDbl(txtRMUnitPrice.Text)
                            Else
                                ' A zero rate is replaced with 1 in the textbox itself. Later
                                ' rows and the saved exchangeRate then use 1.
                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                forAmount = CDbl(txtRMUnitPrice.Text) * CDbl(txtExchangeRate.Text)
                            End If

                            'get the tax first
                            Dim dtt As New DataTable
                            ' Looks up the selected tax group's rate; ifnull turns a missing rate
                            ' into 0.
                            strSQL = "select ifnull(t.name,'') as taxName, " & _
                                        "        ifnull(t.rate,'0') as rate From TaxGroup T " & _
                                        " where t.code = '" & MySqlHelper.EscapeString(Trim(cboTax.SelectedValue)) & "' "
                            dtt = objBase.GetSQLQuery(strSQL, Session("dbName"))

                            ' With no matching tax group taxRate stays 0; if several rows match,
                            ' the last one's rate is kept.
                            For Each drtt As Object In dtt.Rows
                                taxRate = drtt("rate")
                            Next


                            ' In this branch the letter depends only on the rate, so a group with
                            ' rate 0 gives E and no tax is added below.
                            If taxRate > 0 Then
                                taxCode = "L"
                            Else
                                taxCode = "E"
                            End If

                            Dim dt2 As New DataTable
                            ' Reads the raw material's purchasing and inventory units and how many
                            ' inventory units one purchasing unit holds, with a null numinbuy read
                            ' as 1.
                            strSQL = " Select i.purchasingUoM, " & _
                          "         i.inventoryUoM, " & _
                          "         ifnull(i.numinbuy,1)  as conversion " & _
                          " From item i " & _
                          " where i.itmcode='" & MySqlHelper.EscapeString(Trim(itmcode)) & "' "
                            dt2 = objBase.GetSQLQuery(strSQL, Session("dbName"))
                            For Each dr2 As Object In dt2.Rows
                                uomCode = Trim(UCase(dr2("purchasingUoM")))
                                inventoryUoM = Trim(UCase(dr2("inventoryUoM")))
                                ' The conversion applies only when both units are present and
                                ' differ. For example, purchasing BOX and inventory PCS with
                                ' numinbuy 12 give itemsPerUnit 12, while equal or blank units
                                ' give 1.
                                If Trim(UCase(dr2("purchasingUoM"))) <> "" And Trim(UCase(dr2("inventoryUoM"))) <> "" Then
                                    If Trim(UCase(dr2("purchasingUoM"))) <> Trim(UCase(dr2("inventoryUoM"))) Then
                                        itemsPerUnit = dr2("conversion")
                                    Else
                                        itemsPerUnit = 1
                                    End If
                                Else
                                    itemsPerUnit = 1
                                End If
                            Next

                            ' Despite its name, taxAmount holds the discount amount: unit price
                            ' times the raw-material quantity scaled by the parent quantity, times
                            ' the discount percent. For price 50, per-unit quantity 2, parent
                            ' quantity 3 and a 10% discount, the gross is 300 and this gives 30.
                            taxAmount = CDbl(txtRMUnitPrice.Text) * (CDbl(lblRMQty.Text) * CDbl(txtQty.Text)) * (CDbl(txtDisc.Text) / 100)
                            If taxRate > 0 And taxCode = "L" Then 'meaning based on item
                                ' Tax is charged on the discounted amount; continuing the example
                                ' with a 12% rate, (300 - 30) * 0.12 = 32.4.
                                taxPerUnit = (CDbl(txtRMUnitPrice.Text) * (CDbl(lblRMQty.Text) * CDbl(txtQty.Text)) - taxAmount) * (taxRate / 100)
                            Else
                                taxPerUnit = 0
                            End If

                            ' The local total is gross minus discount plus tax, 270 + 32.4 = 302.4
                            ' in the example. The foreign total multiplies that by the exchange
                            ' rate, for example 302.4 * 56 = 16934.4.
                            lineTotalLocal = (CDbl(txtRMUnitPrice.Text) * (CDbl(lblRMQty.Text) * CDbl(txtQty.Text)) - taxAmount) + taxPerUnit
                            lineTotalforeign = lineTotalLocal * CDbl(txtExchangeRate.Text)
                            ' Writes the raw-material line by its own lineID, with qty already
                            ' multiplied by the parent quantity. taxGroup is never assigned in
                            ' this branch, so the taxCode column is written empty, while the
                            ' parent line below gets the selected code.
                            strSQL = "Update Procurementl set " & _
                                          "  unitprice = '" & CDbl(txtRMUnitPrice.Text) & "', " & _
                                          "   currencyCode  = '" & currency & "', " & _
                                          "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                          "   qty = '" & CDbl(lblRMQty.Text) * CDbl(txtQty.Text) & "', " & _
                                          "   wrhse = '" & MySqlHelper.EscapeString(cboWrhse.SelectedValue) & "',  " & _
                                          "   UoMCode = '" & MySqlHelper.EscapeString(uomCode) & "', " & _
                                          "   discount = '" & CDbl(txtDisc.Text) & "', " & _
                                          "   inventoryUOM = '" & MySqlHelper.EscapeString(inventoryUoM) & "', " & _
                                          "   ItemsPerUnit = '" & itemsPerUnit & "', " & _
                                          "   taxCode = '" & MySqlHelper.EscapeString(taxGroup) & "', " & _
                                          "   taxAmount = '" & taxPerUnit & "', " & _
                                          "   lineTotalLocal = '" & lineTotalLocal & "', " & _
                                          "   lineCurrency = '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                          "   lineTotalForeign = '" & lineTotalforeign & "' where lineID = '" & MySqlHelper.EscapeString(lblRMlineID.Text) & "' "
                            objBase.RunSQL(strSQL, Session("dbName"))
                            ' The sums use the same values just written, so the parent receives
                            ' exactly the tax and totals stored on its raw-material lines.
                            dblTotalTaxAmount = dblTotalTaxAmount + taxPerUnit
                            dblTotalLineTotalLocal = dblTotalLineTotalLocal + lineTotalLocal
                            dblTotalLineTotalForeign = dblTotalLineTotalForeign + lineTotalforeign
                        End If
                    Next

                    'if tax under the parent is based on item level the fee must be 0
                    Dim taxperparent As String = "PHP"
                    ' The parent line carries no price of its own: unitprice is 0, and its tax and
                    ' totals are the sums of its raw-material lines. Its qty is the parent
                    ' quantity as entered.
                    strSQL = "Update Procurementl set " & _
                                  "  unitprice = '0', " & _
                                  "   currencyCode  = '" & taxperparent & "', " & _
                                  "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  "   qty = '" & CDbl(txtQty.Text) & "', " & _
                                  "   wrhse = '" & MySqlHelper.EscapeString(cboWrhse.SelectedValue) & "',  " & _
                                  "   discount = '" & CDbl(txtDisc.Text) & "', " & _
                                  "   taxCode = '" & MySqlHelper.EscapeString(cboTax.SelectedValue) & "', " & _
                                  "   taxAmount = '" & dblTotalTaxAmount & "', " & _
                                  "   lineTotalLocal = '" & dblTotalLineTotalLocal & "', " & _
                                  "   lineCurrency = '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                  "   lineTotalForeign = '" & dblTotalLineTotalForeign & "' where lineID = '" & MySqlHelper.EscapeString(strParentLineID) & "' "
                    objBase.RunSQL(strSQL, Session("dbName"))
                Else
                    ' An ordinary line is written only when at least one editable value differs
                    ' from the label holding the loaded value. The comparison is on text, so
                    ' entering "5.0" where "5" was loaded counts as a change.
                    If txtQty.Text <> lblQty.Text Or _
                    txtPrice.Text <> lblPrice.Text Or _
                    txtDisc.Text <> lblDisc.Text Or _
                    cboTax.SelectedValue <> lblTaxCode.Text Or _
                    cboWrhse.SelectedValue <> lblWrhse.Text Then
                        'Update the line
                        If Not (IsNumeric(txtQty.Text)) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(bomItemCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        If Not (IsNumeric(txtPrice.Text)) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(bomItemCode, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                        If Not (IsNumeric(txtDisc.Text)) Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(bomItemCode, "'", ""), "Invalid Discount %")
                            Exit Sub
                        End If

                        Dim unitprice As Double = 0.0
                        If cboCurrency.SelectedValue = "PHP" Then
                            unitprice = CDbl(txtPrice.Text)
                        Else
                            If CDbl(txtExchangeRate.Text) = 0 Then
                                txtExchangeRate.Text = "1"
                            End If
                            unitprice = CDbl(txtPrice.Text) * CDbl(txtExchangeRate.Text)
                        End If
                        Dim itemsPerUnit As Double = 1
                        Dim uomCode As String = ""
                        Dim inventoryUoM As String = ""
                        Dim taxAmount As Double = 0.0
                        Dim taxGroup As String = ""
                        Dim taxCode As String = ""
                        Dim taxRate As Double = 0.0
                        Dim taxPerUnit As Double = 0.0
                        Dim currency As String = "PHP"
                        Dim lineTotalLocal As Double = 0.0
                        Dim lineTotalforeign As Double = 0.0

                        Dim dttax As New DataTable
                        strSQL = "select  ifnull(t.name,'') as taxName, " & _
                                    "         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & MySqlHelper.EscapeString(Trim(cboTax.SelectedValue)) & "' "
                        dttax = objBase.GetSQLQuery(strSQL, Session("dbName"))

                        ' taxGroup is filled only when the selected group exists in TaxGroup, and
                        ' the letter chosen below depends on that.
                        For Each drtax As Object In dttax.Rows
                            taxGroup = cboTax.SelectedValue
                            taxRate = drtax("rate")
                        Next

                        ' Unlike the raw-material branch, the letter here depends on whether the
                        ' group was found, not on its rate. A found group with rate 0 still gives
                        ' L, but taxPerUnit stays 0 because the rate check below also applies.
                        If Trim(taxGroup) = "" Then
                            taxCode = "E"
                        Else
                            taxCode = "L"
                        End If

                        ' Any document type other than Service goes through the item lookup by the
                        ' row's item code.
                        If cboDocType.SelectedValue = "Service" Then
                            'Service no need for UoM and conversion and inventory UoM
                            uomCode = ""
                            inventoryUoM = ""
                            itemsPerUnit = 1.0
                        Else
                            Dim dt2 As New DataTable
                            strSQL = " Select i.purchasingUoM, " & _
                                  "         i.inventoryUoM, " & _
                                  "         Ifnull(i.numinbuy,1)  as conversion " & _
                                  " From item i " & _
                                  " where i.itmcode='" & MySqlHelper.EscapeString(Trim(bomItemCode)) & "' "
                            dt2 = objBase.GetSQLQuery(strSQL, Session("dbName"))

                            ' Uses the same unit-conversion rule as the raw-material lines: the
                            ' conversion counts only when both units are present and differ.
                            For Each dr2 As Object In dt2.Rows
                                uomCode = Trim(UCase(dr2("purchasingUoM")))
                                inventoryUoM = Trim(UCase(dr2("inventoryUoM")))
                                If Trim(UCase(dr2("purchasingUoM"))) <> "" And Trim(UCase(dr2("inventoryUoM"))) <> "" Then
                                    If Trim(UCase(dr2("purchasingUoM"))) <> Trim(UCase(dr2("inventoryUoM"))) Then
                                        itemsPerUnit = dr2("conversion")
                                    Else
                                        itemsPerUnit = 1
                                    End If
                                Else
                                    itemsPerUnit = 1
                                End If
                            Next
                        End If


                        ' The discount amount again, here on price times quantity alone. For price
                        ' 100, qty 4 and a 5% discount this gives 20; with a 12% rate the tax is
                        ' (400 - 20) * 0.12 = 45.6 and lineTotalLocal is 425.6.
                        taxAmount = CDbl(txtPrice.Text) * CDbl(txtQty.Text) * (CDbl(txtDisc.Text) / 100)
                        If taxRate > 0 And taxCode = "L" Then 'meaning based on item
                            taxPerUnit = (CDbl(txtPrice.Text) * CDbl(txtQty.Text) - taxAmount) * (taxRate / 100)
                        Else
                            taxPerUnit = 0
                        End If

                        lineTotalLocal = (CDbl(txtPrice.Text) * CDbl(txtQty.Text)) - taxAmount + taxPerUnit
                        ' As for raw materials, the foreign total is the local total times the
                        ' exchange rate.
                        lineTotalforeign = lineTotalLocal * CDbl(txtExchangeRate.Text)

                        ' The row's own lineID is the key; taxCode holds the selected group only
                        ' when that group was found, and is empty otherwise.
                        strSQL = "Update Procurementl set " & _
                                          "  unitprice = '" & CDbl(txtPrice.Text) & "', " & _
                                          "   currencyCode  = '" & currency & "', " & _
                                          "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                          "   qty = '" & CDbl(txtQty.Text) & "', " & _
                                          "   wrhse = '" & MySqlHelper.EscapeString(cboWrhse.SelectedValue) & "',  " & _
                                          "   UoMCode = '" & MySqlHelper.EscapeString(uomCode) & "', " & _
                                          "   discount = '" & CDbl(txtDisc.Text) & "', " & _
                                          "   inventoryUOM = '" & MySqlHelper.EscapeString(inventoryUoM) & "', " & _
                                          "   ItemsPerUnit = '" & itemsPerUnit & "', " & _
                                          "   taxCode = '" & MySqlHelper.EscapeString(taxGroup) & "', " & _
                                          "   taxAmount = '" & taxPerUnit & "', " & _
                                          "   lineTotalLocal = '" & lineTotalLocal & "', " & _
                                          "   lineCurrency = '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                          "   lineTotalForeign = '" & lineTotalforeign & "' where lineID = '" & MySqlHelper.EscapeString(strParentLineID) & "' "
                        objBase.RunSQL(strSQL, Session("dbName"))
                    End If
                End If
            End If
        Next
        ' Reloads the grid from the database so it shows the stored values. The grid then goes
        ' back to read-only, with edit enabled and apply disabled until the next edit.
        PopulateItems()

        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
    End Sub

End Class
