' Saves the user's edits to the purchase request lines shown in the gvList grid. Each grid data
' row is checked for valid numbers. The line's tax rate and units of measure are looked up, and
' the discount, tax and totals are worked out again. The results are written back to
' purchaseRequestl, keyed by the row's line ID. Rows whose BOM class is FG also rescale the draft
' RM lines of the same BOM by the new quantity. Once every row is handled, the grid is reloaded
' and the page goes back to read-only mode.
Imports System.Web.UI.WebControls.Expressions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports BeldeTix.PurchaseRequestForm
Imports System.Net.Mail
Partial Public Class PurchaseRequestForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Rows are written one at a time, as each is checked. If a validation popup ends the handler
    ''' partway, rows already written stay written, and the controls after the loop are left alone,
    ''' so the grid remains in edit mode for the user to correct the value.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim str As String = ""
        Dim objBaSe As New BasePage
        ' Header and footer rows are skipped by the RowType test, so only bound data rows are
        ' read.
        For Each row As GridViewRow In gvList.Rows
            If row.RowType = DataControlRowType.DataRow Then
                ' Bound-field cell text is HTML-encoded, so decoding it gives the raw item code
                ' used in the item lookup and in messages.
                Dim lnItemCode As String = HttpUtility.HtmlDecode(row.Cells(1).Text)
                ' Cell 0 is not a naming container, so FindControl searches the whole row, and
                ' each template control is found whatever column it sits in. TryCast gives Nothing
                ' when a control is absent, so the row template must supply every control used
                ' below.
                Dim lnUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lnUnitPriceLbl As Label = TryCast(row.Cells(0).FindControl("lblUnitPrice"), Label)
                Dim lnQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lnQtylbl As Label = TryCast(row.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
                Dim cboTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim lblTaxCode As Label = TryCast(row.Cells(0).FindControl("lblTaxCode"), Label)
                Dim cboWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim lblWrhse As Label = TryCast(row.Cells(0).FindControl("lblWrhse"), Label)
                Dim txtDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim lblDiscount As Label = TryCast(row.Cells(0).FindControl("lblDiscount"), Label)
                ' The label holds the lineID key that each UPDATE uses in its WHERE clause.
                Dim lbllineId1 As Label = TryCast(row.Cells(15).FindControl("lbllineID"), Label)
                Dim lblineNum As String = lbllineId1.Text

                Dim txtOcrCode1 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)
                Dim lblOcrCode1 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode"), Label)
                Dim lblOcrCode2 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim lblOcrCode3 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim lblOcrCode4 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim lblOcrCode5 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode5"), Label)

                ' The custom-field text is built as "U_alias = 'value'," pieces. Each piece ends
                ' in a comma so the whole string can be spliced into the middle of the SET list,
                ' just before ItemsPerUnit. An empty string adds nothing.
                Dim strUDFVal As String = ""
                Dim dt As New DataTable
                ' Each row of this table describes one user field of the line table: dataType,
                ' validationType, aliasID and descr. The template controls are named txtU_ or
                ' cboU_ followed by the aliasID.
                dt = CustomFields(g_TableNameLine)
                For Each dr In dt.Rows
                    ' Alphanumeric fields are escaped with SqlText and quoted. Numeric fields are
                    ' converted with CDbl first. Validation type N reads a text box, and V reads
                    ' the selected value of a drop-down.
                    If dr("dataType") = "A" Then
                        Select Case dr("validationType")
                            Case "N"
                                Dim lnUDF As TextBox = TryCast(row.Cells(0).FindControl("txtU_" & dr("aliasID")), TextBox)
                                If Trim(strUDFVal) = "" Then
                                    ' For example, aliasID Color with text " Red " gives "U_Color
                                    ' = 'Red',".
                                    strUDFVal = "U_" & dr("aliasID") & " = '" & SqlText(Trim(lnUDF.Text)) & "',"
                                Else
                                    strUDFVal = strUDFVal & "U_" & dr("aliasID") & " = '" & SqlText(Trim(lnUDF.Text)) & "',"
                                End If
                            Case "V"
                                Dim cbo As DropDownList = TryCast(row.Cells(0).FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If Trim(strUDFVal) = "" Then
                                    strUDFVal = "U_" & dr("aliasID") & " = '" & SqlText(Trim(cbo.SelectedValue)) & "',"
                                Else
                                    strUDFVal = strUDFVal & "U_" & dr("aliasID") & " = '" & SqlText(Trim(cbo.SelectedValue)) & "',"
                                End If
                        End Select
                    ElseIf dr("dataType") = "N" Then
                        Select Case dr("validationType")
                            Case "N"
                                Dim lnUDF As TextBox = TryCast(row.Cells(0).FindControl("txtU_" & dr("aliasID")), TextBox)
                                ' A non-numeric entry shows a popup, and that field gets no piece
                                ' in the fragment. The loop goes on to the next field and the row
                                ' continues to its update.
                                If IsNumeric(lnUDF.Text) Then
                                    If Trim(strUDFVal) = "" Then
                                        strUDFVal = "U_" & dr("aliasID") & " = '" & CDbl(lnUDF.Text) & "',"
                                    Else
                                        strUDFVal = strUDFVal & "U_" & dr("aliasID") & " = '" & CDbl(lnUDF.Text) & "',"
                                    End If
                                Else

                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                End If
                            Case "V"
                                Dim lnUDF As DropDownList = TryCast(row.Cells(0).FindControl("cboU_" & dr("aliasID")), DropDownList)
                                If IsNumeric(lnUDF.SelectedValue) Then
                                    If Trim(strUDFVal) = "" Then
                                        strUDFVal = "U_" & dr("aliasID") & " = '" & CDbl(lnUDF.SelectedValue) & "', "
                                    Else
                                        strUDFVal = strUDFVal & "U_" & dr("aliasID") & " = '" & CDbl(lnUDF.SelectedValue) & "', "

                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If

                Next

                ' The quantity is checked before anything else, because both branches below use
                ' CDbl on it. The normal branch does so even in its change test.
                If Not IsNumeric(lnQty.Text) Then
                    ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(lnItemCode, "'", ""), "Invalid quantity")
                    Exit Sub
                End If
                ' And is not short-circuiting, so CDbl runs on the BOM ID label for every row, and
                ' that label must always hold a number. The FG branch is taken only for a positive
                ' BOM ID whose class is FG in any letter case.
                If CDbl(lblBomID.Text) > 0 And UCase(lblBomClass.Text) = "FG" Then
                    'update cost price
                    If Not IsNumeric(lnQty.Text) Then
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(lnItemCode, "'", ""), "Invalid quantity")
                        Exit Sub
                    End If
                    If Not IsNumeric(lnUnitPrice.Text) Then
                        ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(lnItemCode, "'", ""), "Invalid unit price")
                        Exit Sub
                    End If
                    If Not IsNumeric(txtDiscount.Text) Then
                        ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(lnItemCode, "'", ""), "Invalid Discount %")
                        Exit Sub
                    End If

                    ' The current inputs are compared as text with the labels that hold the values
                    ' as loaded. So "5" against "5.00" counts as a change. The line is written
                    ' only when at least one of these fields differs.
                    If lnQty.Text <> lnQtylbl.Text Or lnUnitPrice.Text <> lnUnitPriceLbl.Text Or txtDiscount.Text <> lblDiscount.Text Or cboTaxCode.SelectedValue <> lblTaxCode.Text Or txtOcrCode1.Text <> lblOcrCode1.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Or cboWarehouse.SelectedValue <> lblWrhse.Text Then
                        If Not IsNumeric(lnQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(lnItemCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        If Not IsNumeric(lnUnitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(lnItemCode, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                        If Not IsNumeric(txtDiscount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(lnItemCode, "'", ""), "Invalid Discount %")
                            Exit Sub
                        End If
                        Dim exchangeRate As Double = 0
                        ' When the currency is not PHP, a non-numeric or zero rate box is reset to
                        ' "1" before use. The later CDbl calls on the rate then get a usable
                        ' number.
                        If cboCurrency.SelectedValue = "PHP" Then
                            exchangeRate = CDbl(lnUnitPrice.Text)
                        Else
                            If Not IsNumeric(txtexchangeRate.Text) Then
                                txtexchangeRate.Text = "1"
                            End If
                            If CDbl(txtexchangeRate.Text) = 0 Then
                                txtexchangeRate.Text = "1"
                            End If
                            exchangeRate = CDbl(lnUnitPrice.Text) * CDbl(txtexchangeRate.Text)
                        End If

                        Dim lnItemsPerUnit As Double = 1
                        Dim lnUoMCode As String = ""
                        Dim lnInvUoMCode As String = ""
                        Dim lnTaxRate As Double = 0
                        Dim lnTaxCode As String = ""
                        Dim lnTaxType As String = ""
                        Dim lnDiscAmnt As Double = 0
                        Dim lnLineTaxAmount As Double = 0
                        Dim lnLineTotal As Double = 0
                        Dim lnLineCurrency As String = "PHP"
                        Dim lnLineTotalForeign As Double = 0
                        Dim lnLineTaxForeign As Double = 0
                        Dim objDt As New DataTable
                        ' A missing rate is returned as 0. Only the code's name and rate are read
                        ' here.
                        str = "select  ifnull(t.name,'') as taxName," &
                              "          ifnull(t.rate,'0') as rate" &
                              " From TaxGroup t" &
                              " where t.code = '" & SqlText(Trim(cboTaxCode.SelectedValue)) & "' "
                        objDt = objBaSe.GetSQLQuery(str, Session("dbName"))
                        ' The tax code is kept only when a TaxGroup row matches. An unknown or
                        ' blank code leaves the code empty and the rate at 0.
                        For Each dr In objDt.Rows
                            lnTaxCode = cboTaxCode.SelectedValue
                            lnTaxRate = CDbl(dr("rate"))
                        Next
                        ' An empty tax code means type E, and no tax is charged. Any matched code
                        ' means type L, and its rate is applied below only when it is above 0.
                        If Trim(lnTaxCode) = "" Then
                            lnTaxType = "E"
                        Else
                            lnTaxType = "L"
                        End If
                        ' Service documents have no stocked item, so both units are left blank and
                        ' one purchasing unit counts as one inventory unit.
                        If cboDocType.SelectedValue = "Service" Then
                            lnUoMCode = ""
                            lnInvUoMCode = ""
                            lnItemsPerUnit = 1
                        Else

                            Dim objDiDt As New DataTable
                            ' A missing numinbuy is returned as 1. If the item code matches no
                            ' row, the units stay blank and ItemsPerUnit stays 1.
                            str = " Select i.purchasingUoM," &
                                  "          i.inventoryUoM," &
                                  "          Ifnull(i.numinbuy,1)  as conversion " &
                                  " From item i " &
                                  " where i.itmcode='" & SqlText(Trim(lnItemCode)) & "' "
                            objDiDt = objBaSe.GetSQLQuery(str, Session("dbName"))
                            For Each dr In objDiDt.Rows

                                lnUoMCode = Trim(UCase(dr("purchasingUoM")))
                                lnInvUoMCode = Trim(UCase(dr("inventoryUoM")))
                                ' The conversion factor is used only when both units are set and
                                ' they differ. For example, purchasing BOX, inventory PC and
                                ' numinbuy 12 give ItemsPerUnit 12. BOX and BOX give 1.
                                If Trim(UCase(dr("purchasingUoM"))) <> "" And Trim(UCase(dr("inventoryUoM"))) <> "" Then
                                    Dim PurchasingUoM As String = Trim(UCase(dr("purchasingUoM")))
                                    If PurchasingUoM <> Trim(UCase(dr("inventoryUoM"))) Then
                                        lnItemsPerUnit = dr("conversion")
                                    Else
                                        lnItemsPerUnit = 1
                                    End If
                                Else
                                    lnItemsPerUnit = 1
                                End If
                            Next
                        End If

                        ' The discount is a percentage of gross. For example, price 100, quantity
                        ' 5 and discount 10 give 100 × 5 × 0.10 = 50.
                        lnDiscAmnt = CDbl(lnUnitPrice.Text) * CDbl(lnQty.Text) * (CDbl(txtDiscount.Text) / 100)

                        If lnTaxRate > 0 And lnTaxType = "L" Then
                            ' Tax is charged on the gross after discount. At a 12 rate the example
                            ' gives (500 − 50) × 0.12 = 54.
                            lnLineTaxAmount = ((CDbl(lnUnitPrice.Text) * CDbl(lnQty.Text)) - lnDiscAmnt) * (lnTaxRate / 100)
                        Else
                            lnLineTaxAmount = 0
                        End If
                        ' The line total is gross minus discount plus tax. In the example that is
                        ' 500 − 50 + 54 = 504.
                        lnLineTotal = (CDbl(lnUnitPrice.Text) * CDbl(lnQty.Text)) - lnDiscAmnt + lnLineTaxAmount
                        ' The foreign total is the local total times the rate box. With a rate of
                        ' 1 the example stays at 504.
                        lnLineTotalForeign = lnLineTotal * CDbl(txtExchangeRate.Text)

                        ' Numbers are written from CDbl values, and text goes through SqlText. The
                        ' currencyCode column always gets the literal PHP, while lineCurrency
                        ' takes the currency picked on the page. The custom-field fragment is
                        ' inserted between inventoryUOM and ItemsPerUnit.
                        str = "Update purchaseRequestl set" &
                              "   unitprice = '" & CDbl(lnUnitPrice.Text) & "', " &
                              "   currencyCode  = '" & lnLineCurrency & "', " &
                              "   exchangeRate = '" & CDbl(txtEXchangeRate.Text) & "', " &
                              "   qty = '" & CDbl(lnQty.Text) & "', " &
                              "   UoMCode = '" & SqlText(lnUoMCode) & "', " &
                              "   discount = '" & CDbl(txtDiscount.Text) & "', " &
                              "   inventoryUOM = '" & SqlText(lnInvUoMCode) & "', " &
                              strUDFVal &
                              "   ItemsPerUnit = '" & lnItemsPerUnit & "', " &
                              "   taxCode = '" & SqlText(lnTaxCode) & "', " &
                              "   taxAmount = '" & lnLineTaxAmount & "', " &
                              "   lineTotalLocal = '" & lnLineTotal & "', " &
                              "   lineCurrency = '" & SqlText(cboCurrency.SelectedValue) & "', " &
                              "   lineTotalForeign = '" & lnLineTotalForeign & "'" &
                              " where lineID = '" & SqlText(lblineNum) & "' "
                        objBaSe.RunSQL(str, Session("dbName"))

                        ' update the quantity in corresponding to the bomRaws
                        str = "Update purchaseRequestl ln JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode " &
                              " set" &
                              "   ln.qty = (" & CDbl(lnQty.Text) & " * b.qty)" &
                              " where ln.transno='' " &
                              "       and ln.brcode='" & SqlText(CStr(Session("brcode"))) & "' " &
                              "       and ln.usercd='" & SqlText(CStr(Session("usercd"))) & "' " &
                              "       and ln.bomID='" & SqlText(lblBomID.Text) & "' " &
                              "       and ln.bomClass='RM' "
                        ' Draft RM lines get their quantity rescaled from this FG line. Drafts
                        ' have an empty transno and belong to the session's branch and user. For
                        ' example, a new FG quantity of 3 and a BOM raw-material qty of 2 set that
                        ' RM line to 6. RM lines whose item is not in the BOM's raw materials are
                        ' not changed.
                        objBaSe.RunSQL(str, Session("dbName"))
                    End If
                Else
                    'normal update
                    If lnQty.Text <> lnQtylbl.Text Or lnUnitPrice.Text <> lnUnitPriceLbl.Text Or txtDiscount.Text <> lblDiscount.Text Or cboTaxCode.SelectedValue <> lblTaxCode.Text Or cboWarehouse.SelectedValue <> lblWrhse.Text Or txtOcrCode1.Text <> lblOcrCode1.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Or CDbl(lnQty.Text) > 0 Then
                        If Not IsNumeric(lnQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(lnItemCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        If Not IsNumeric(lnUnitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(lnItemCode, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                        If Not IsNumeric(txtDiscount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(lnItemCode, "'", ""), "Invalid Discount %")
                            Exit Sub
                        End If
                        Dim exchangeRate As Double = 0
                        ' This block resets the exchange rate the same way as the FG branch. The
                        ' rate box is corrected before the totals read it.
                        If cboCurrency.SelectedValue = "PHP" Then
                            exchangeRate = lnUnitPrice.Text
                        Else
                            If Not IsNumeric(txtexchangeRate.Text) Then
                                txtexchangeRate.Text = "1"
                            End If
                            If CDbl(txtexchangeRate.Text) = 0 Then
                                txtexchangeRate.Text = "1"
                            End If
                            exchangeRate = lnUnitPrice.Text * CDbl(txtexchangeRate.Text)
                        End If

                        Dim lnItemsPerUnit As Double = 1
                        Dim lnUoMCode As String = ""
                        Dim lnInvUoMCode As String = ""
                        Dim lnTaxRate As Double = 0
                        Dim lnTaxCode As String = ""
                        Dim lnTaxType As String = ""
                        Dim lnDiscAmnt As Double = 0
                        Dim lnLineTaxAmount As Double = 0
                        Dim lnLineTotal As Double = 0
                        Dim lnLineCurrency As String = "PHP"
                        Dim lnLineTotalForeign As Double = 0
                        Dim lnLineTaxForeign As Double = 0
                        Dim objDt As New DataTable
                        ' Tax lookup works as in the FG branch. An unmatched code gives an empty
                        ' code, type E and no tax.
                        str = "select  ifnull(t.name,'') as taxName," &
                              "          ifnull(t.rate,'0') as rate" &
                              " From TaxGroup t" &
                              " where t.code = '" & SqlText(Trim(cboTaxCode.SelectedValue)) & "' "
                        objDt = objBaSe.GetSQLQuery(str, Session("dbName"))
                        For Each dr In objDt.Rows
                            lnTaxCode = cboTaxCode.SelectedValue
                            lnTaxRate = CDbl(dr("rate"))
                        Next
                        If Trim(lnTaxCode) = "" Then
                            lnTaxType = "E"
                        Else
                            lnTaxType = "L"
                        End If
                        ' Units of measure and ItemsPerUnit come out as in the FG branch: blank
                        ' units and 1 for Service, or the item's units and conversion otherwise.
                        If cboDocType.SelectedValue = "Service" Then
                            lnUoMCode = ""
                            lnInvUoMCode = ""
                            lnItemsPerUnit = 1
                        Else
                            Dim objDiDt As New DataTable
                            str = " Select i.purchasingUoM," &
                                  "          i.inventoryUoM," &
                                  "          ifnull(i.numinbuy,1)  as conversion " &
                                  " From item i " &
                                  " where i.itmcode='" & SqlText(Trim(lnItemCode)) & "' "
                            objDiDt = objBaSe.GetSQLQuery(str, Session("dbName"))
                            For Each dr In objDiDt.Rows


                                lnUoMCode = Trim(UCase(dr("purchasingUoM")))
                                lnInvUoMCode = Trim(UCase(dr("inventoryUoM")))
                                If Trim(UCase(dr("purchasingUoM"))) <> "" And Trim(UCase(dr("inventoryUoM"))) <> "" Then
                                    Dim PurchasingUoM As String = Trim(UCase(dr("purchasingUoM")))
                                    If PurchasingUoM <> Trim(UCase(dr("inventoryUoM"))) Then
                                        lnItemsPerUnit = dr("conversion")
                                    Else
                                        lnItemsPerUnit = 1
                                    End If
                                Else
                                    lnItemsPerUnit = 1
                                End If
                            Next
                        End If

                        ' Discount, tax and the two totals use the same formulas as the FG branch.
                        ' For example, 100 × 5 with a 10 discount and 12 tax gives 504 in total.
                        lnDiscAmnt = CDbl(lnUnitPrice.Text) * CDbl(lnQty.Text) * (CDbl(txtDiscount.Text) / 100)

                        If lnTaxRate > 0 And lnTaxType = "L" Then
                            lnLineTaxAmount = ((CDbl(lnUnitPrice.Text) * CDbl(lnQty.Text)) - lnDiscAmnt) * (lnTaxRate / 100)
                        Else
                            lnLineTaxAmount = 0
                        End If
                        lnLineTotal = (CDbl(lnUnitPrice.Text) * CDbl(lnQty.Text)) - lnDiscAmnt + lnLineTaxAmount
                        lnLineTotalForeign = lnLineTotal * CDbl(txtExchangeRate.Text)

                        ' This statement matches the FG branch's update, and it also writes the
                        ' five trimmed, escaped ocrCode values from the row's text boxes. It
                        ' touches only the row with this lineID.
                        str = "Update purchaseRequestl set" &
                              "   unitprice = '" & CDbl(lnUnitPrice.Text) & "', " &
                              "   currencyCode  = '" & lnLineCurrency & "', " &
                              "   exchangeRate = '" & CDbl(txtEXchangeRate.Text) & "', " &
                              "   qty = '" & CDbl(lnQty.Text) & "', " &
                              "   UoMCode = '" & SqlText(lnUoMCode) & "', " &
                              "   discount = '" & CDbl(txtDiscount.Text) & "', " &
                              "   inventoryUOM = '" & SqlText(lnInvUoMCode) & "', " &
                              strUDFVal &
                              "   ItemsPerUnit = '" & lnItemsPerUnit & "', " &
                              "   taxCode = '" & SqlText(lnTaxCode) & "', " &
                              "   taxAmount = '" & lnLineTaxAmount & "', " &
                              "   lineTotalLocal = '" & lnLineTotal & "', " &
                              "   lineCurrency = '" & SqlText(cboCurrency.SelectedValue) & "', " &
                              "   lineTotalForeign = '" & lnLineTotalForeign & "', " &
                              "   ocrCode = '" & SqlText(Trim(txtOcrCode1.Text)) & "',  " &
                              " ocrCode2 = '" & SqlText(Trim(txtOcrCode2.Text)) & "',  " &
                              " ocrCode3 = '" & SqlText(Trim(txtOcrCode3.Text)) & "',  " &
                              " ocrCode4 = '" & SqlText(Trim(txtOcrCode4.Text)) & "',  " &
                              " ocrCode5 = '" & SqlText(Trim(txtOcrCode5.Text)) & "', " &
                              "   ocrCode = '" & SqlText(Trim(txtOcrCode1.Text)) & "',  " &
                              " ocrCode2 = '" & SqlText(Trim(txtOcrCode2.Text)) & "',  " &
                              " ocrCode3 = '" & SqlText(Trim(txtOcrCode3.Text)) & "',  " &
                              " ocrCode4 = '" & SqlText(Trim(txtOcrCode4.Text)) & "',  " &
                              " ocrCode5 = '" & SqlText(Trim(txtOcrCode5.Text)) & "'" &
                              " where lineID = '" & SqlText(lblineNum) & "' "
                        objBaSe.RunSQL(str, Session("dbName"))
                    End If
                End If
            End If
        Next
        ' This step runs only when every row passed validation. The grid is reloaded, editing is
        ' turned off, and Edit is enabled again while Apply and the exchange rate box are
        ' disabled, until the next edit begins.
        PopulateItems(Nothing)
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
        txtExchangeRate.Enabled = False
    End Sub

    ''' <summary>
    ''' Escapes a value for a single-quoted SQL literal. Backslashes are doubled first and then
    ''' single quotes, so O'Brien\A becomes O''Brien\\A. The second replace adds no backslashes, so
    ''' nothing is escaped twice.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

End Class
