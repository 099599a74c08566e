' Applies the grid edits on the delivery form to the stored delivery lines. It walks each data row
' of the lines grid and compares the edited quantity, warehouse and five ocr code boxes with the
' labels that hold the values as loaded. For each changed row it re-reads the stored line,
' recomputes discount, tax and line totals, and writes everything back with one UPDATE on
' deliveryl. User-defined line fields from CustomFields are spliced into every update as extra SET
' clauses. Rows with a positive BOM id and class "FG" also rescale their raw-material lines, while
' other rows may first pass a warehouse access check. When every row passes, the grid is reloaded
' and switched back to read-only.
Imports QCore.QHandlerCommon
Imports QBusinessManager
Imports Newtonsoft.Json
Imports BeldeTix.BasePage
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class DeliveryForm
Inherits System.Web.UI.Page

    ''' <summary>
    ''' Rows are written one at a time as the loop goes. A failed check that calls Exit Sub leaves
    ''' the earlier rows already updated and skips the reload and button reset at the end, so the
    ''' grid stays in edit mode.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApplyChanges.Click

        ' This is set before any validation, so it stays "True" even when the method exits early.
        Session("EnableEdit") = "True"

        Dim sql As String = ""
        ' This BasePage instance is used only to run GetSQLQuery and RunSQL against
        ' Session("dbName").
        Dim poLog As New BasePage
        For Each xrow As GridViewRow In gvList.Rows
            If xrow.RowType = DataControlRowType.DataRow Then
                ' The item code comes from the text of cell 1 and is used only in popup messages,
                ' with apostrophes removed.
                Dim lblItemCode As String = CType(xrow.Cells(1).Text, String)
                ' Each editable control has a label twin in cell 0 that holds the stored value.
                ' The change tests below compare the pair's text to decide whether the row needs
                ' an update.
                Dim txtItemqty As TextBox = TryCast(xrow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemqty As Label = TryCast(xrow.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblBomClass As Label = TryCast(xrow.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(xrow.Cells(0).FindControl("lblBomID"), Label)
                Dim lblDellID As Label = TryCast(xrow.Cells(0).FindControl("lblDellID"), Label)
                ' The line key is escaped once here and reused in the WHERE clause of both the
                ' select and the update.
                Dim llDellID As String = EscapeSqlValue(lblDellID.Text)

                Dim txtOcrCode As TextBox = TryCast(xrow.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(xrow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(xrow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(xrow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(xrow.Cells(0).FindControl("txtOcrCode5"), TextBox)

                Dim lblOcrCode As Label = TryCast(xrow.Cells(0).FindControl("lblOcrCode"), Label)
                Dim lblOcrCode2 As Label = TryCast(xrow.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim lblOcrCode3 As Label = TryCast(xrow.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim lblOcrCode4 As Label = TryCast(xrow.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim lblOcrCode5 As Label = TryCast(xrow.Cells(0).FindControl("lblOcrCode5"), Label)

                'get the user defined fields
                Dim ls_addSQLFromCF As String = ""
                Dim lo_udGroupToUpdate As New DataTable
                ' CustomFields is called again for every data row, so the SET fragment is rebuilt
                ' from scratch for each row.
                lo_udGroupToUpdate = CustomFields(g_TableNameLine)


                'build the update of the user defined fields
                For Each xUFrec In lo_udGroupToUpdate.Rows
                    ' Text fields ("A") are trimmed, escaped and quoted. Numeric fields ("N") go
                    ' through CDbl and are then quoted as well. The control is looked up as
                    ' "txtU_" plus aliasID for free entry ("N") or "cboU_" plus aliasID for valid
                    ' values ("V").
                    If xUFrec("dataType") = "A" Then
                        Select Case xUFrec("validationType")
                            Case "N" 'default text
                                Dim lo_procUFtxt As TextBox = CType(xrow.Cells(0).FindControl("txtU_" & xUFrec("aliasID")), TextBox)
                                'remove characters that could cause some issues
                                If Trim(ls_addSQLFromCF) = "" Then
                                    ' Each clause ends with a comma because the fragment is
                                    ' spliced into the middle of the SET list, ahead of other
                                    ' columns. For example, aliasID "Color" with text " Red "
                                    ' gives U_Color = 'Red',
                                    ls_addSQLFromCF = "U_" & xUFrec("aliasID") & " = '" & EscapeSqlValue(Trim(lo_procUFtxt.Text)) & "',"
                                Else
                                    ls_addSQLFromCF = ls_addSQLFromCF & "U_" & xUFrec("aliasID") & " = '" & EscapeSqlValue(Trim(lo_procUFtxt.Text)) & "',"
                                End If
                            Case "V" 'validValues
                                Dim lo_procUFcbo As DropDownList = CType(xrow.Cells(0).FindControl("cboU_" & xUFrec("aliasID")), DropDownList)
                                If Trim(ls_addSQLFromCF) = "" Then
                                    ls_addSQLFromCF = "U_" & xUFrec("aliasID") & " = '" & EscapeSqlValue(Trim(lo_procUFcbo.SelectedValue)) & "',"
                                Else
                                    ls_addSQLFromCF = ls_addSQLFromCF & "U_" & xUFrec("aliasID") & " = '" & EscapeSqlValue(Trim(lo_procUFcbo.SelectedValue)) & "',"
                                End If
                        End Select
                    ElseIf xUFrec("dataType") = "N" Then
                        Select Case xUFrec("validationType")
                            Case "N" 'default text
                                Dim lo_procUFnum As TextBox = CType(xrow.Cells(0).FindControl("txtU_" & xUFrec("aliasID")), TextBox)
                                ' A non-numeric entry shows a popup, but the loop carries on. That
                                ' field is simply left out of the SET list, so its stored value
                                ' stays as it was.
                                If IsNumeric(lo_procUFnum.Text) Then
                                    If Trim(ls_addSQLFromCF) = "" Then
                                        ls_addSQLFromCF = "U_" & xUFrec("aliasID") & " = '" & CDbl(lo_procUFnum.Text) & "',"
                                    Else
                                        ls_addSQLFromCF = ls_addSQLFromCF & "U_" & xUFrec("aliasID") & " = '" & CDbl(lo_procUFnum.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(xUFrec("descr"), "'", "") & "", "Invalid entry")
                                End If
                            Case "V" 'validValues
                                Dim lo_procUFRNcbo As DropDownList = CType(xrow.Cells(0).FindControl("cboU_" & xUFrec("aliasID")), DropDownList)
                                If IsNumeric(lo_procUFRNcbo.SelectedValue) Then
                                    If Trim(ls_addSQLFromCF) = "" Then
                                        ls_addSQLFromCF = "U_" & xUFrec("aliasID") & " = '" & CDbl(lo_procUFRNcbo.SelectedValue) & "', "
                                    Else
                                        ls_addSQLFromCF = ls_addSQLFromCF & "U_" & xUFrec("aliasID") & " = '" & CDbl(lo_procUFRNcbo.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(xUFrec("descr"), "'", "") & "", "Invalid entry")
                                End If
                        End Select
                    End If
                Next


                ' The dropdown holds the chosen warehouse and the label holds the stored one. The
                ' update always writes the dropdown value.
                Dim cboGvWarehouse As DropDownList = TryCast(xrow.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim lblWrhse As Label = TryCast(xrow.Cells(0).FindControl("lblWrhse"), Label)


                ' lblBomID must hold a number or CDbl throws. Because And does not short-circuit,
                ' both tests are always evaluated. For example, id "12" with class "fg" matches
                ' after UCase, while id "0" falls to the Else path.
                If CDbl(lblBomID.Text) > 0 And UCase(lblBomClass.Text) = "FG" Then
                    'check if quantity is numeric
                    If Not IsNumeric(txtItemqty.Text) Then
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(lblItemCode, "'", ""), "Invalid quantity")
                        Exit Sub
                    End If
                    ' The comparison is on text. A quantity of "5.00" against a stored "5"
                    ' therefore counts as a change. Rows with no difference are not updated at
                    ' all, so edits made only to their custom fields are not saved.
                    If txtItemqty.Text <> lblItemqty.Text Or cboGvWarehouse.SelectedValue <> lblWrhse.Text Or txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Then

                        'check if quantity is numeric
                        If Not IsNumeric(txtItemqty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(lblItemCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If

                        ' This header-level rate only converts the local total to the foreign
                        ' total. The line's own exchangeRate is read from the table and written
                        ' back unchanged.
                        If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = 1
                        Dim dtLine As New DataTable
                        Dim grossPrice As Double = 0
                        Dim exchangeRate As Double = 1
                        Dim itemPerUnit As Double = 1
                        Dim uomCode As String = ""
                        Dim invUom As String = ""
                        Dim taxCode As String = ""
                        Dim taxName As String = ""

                        Dim taxRate As Double = 0
                        Dim lineTotalTax As Double = 0
                        Dim currencyCode As String = "PHP"
                        Dim netLineTotal As Double = 0
                        Dim netLineTotalFC As Double = 0
                        Dim vatInc As String = "N"
                        Dim linediscountrate As Double = 0
                        Dim discountamt As Double = 0
                        Dim linediscountamount As Double = 0
                        Dim linediscountAmountTotal As Double = 0

                        ' If the select returns several rows, the last one wins. If it returns
                        ' none, the defaults above stay in place: price 0, rate 1, currency "PHP"
                        ' and empty codes.
                        sql = "Select * from deliveryl where dellID = '" & llDellID & "'"
                        dtLine = poLog.GetSQLQuery(sql, Session("dbName"))
                        For Each Drow In dtLine.Rows
                            grossPrice = Drow("unitPrice")
                            exchangeRate = Drow("exchangeRate")
                            itemPerUnit = Drow("ItemsPerUnit")
                            uomCode = Drow("UoMCode")
                            invUom = Drow("inventoryUOM")
                            linediscountrate = Drow("discount")
                            ' On this path only discountamount and vatinc get a default for DB
                            ' nulls. The other columns are assigned directly. The non-FG path uses
                            ' ifnull in SQL instead.
                            If IsDBNull(Drow("discountamount")) Then
                                discountamt = 0
                            Else
                                discountamt = Drow("discountamount")
                            End If
                            taxCode = Drow("taxCode")
                            currencyCode = Drow("currencyCode")
                            If IsDBNull(Drow("vatinc")) Then
                                vatInc = "N"
                            Else
                                vatInc = Drow("vatinc")
                            End If
                        Next


                        Dim DtTax As New DataTable
                        ' When no TaxGroup row matches, taxRate stays 0 and no tax is computed. A
                        ' null rate reads as '0'.
                        sql = "select  ifnull(t.name,'') as taxName, " & _
                        "         ifnull(t.rate,'0') as rate " & _
                        "From TaxGroup t where t.code = '" & EscapeSqlValue(Trim(taxCode)) & "' "
                        DtTax = poLog.GetSQLQuery(sql, Session("dbName"))
                        For Each Row In DtTax.Rows
                            taxRate = Row("rate")
                        Next
                        ' taxName is a flag, not the TaxGroup name: "E" when the line has no tax
                        ' code and "L" otherwise. Only "L" lines get tax.
                        If Trim(taxCode) = "" Then taxName = "E" Else taxName = "L"

                        ' Service documents carry no unit of measure, so both UoM fields are
                        ' cleared and the conversion factor is forced to 1.
                        If cboDocType.SelectedValue = "Service" Then
                            uomCode = ""
                            invUom = ""
                            itemPerUnit = 1
                        End If

                        ' A percentage discount takes precedence over a per-unit amount, and only
                        ' one of the two is ever nonzero. For example, price 100, qty 3 and 10%
                        ' gives 30. With a rate of 0 and an amount of 5, it gives 3 × 5 = 15.
                        If linediscountrate <> 0 Then
                            linediscountAmountTotal = grossPrice * CDbl(txtItemqty.Text) * (linediscountrate / 100)
                        ElseIf discountamt > 0 Then
                            linediscountamount = CDbl(txtItemqty.Text) * discountamt
                        End If
                        linediscountAmountTotal = linediscountAmountTotal + linediscountamount


                        'compute for tax
                        If taxRate > 0 And taxName = "L" Then

                            ' When VAT is included in the price, the tax is taken out of the
                            ' discounted gross as G − G/(1+r). For example, 112 at 12% gives 112 −
                            ' 100 = 12. When VAT is excluded, the tax is added on top as G × r, so
                            ' 100 at 12% gives 12.
                            If UCase(vatInc) = "Y" Then
                                lineTotalTax = grossPrice * CDbl(txtItemqty.Text) - linediscountAmountTotal - ((grossPrice * CDbl(txtItemqty.Text)) - linediscountAmountTotal) / ((1 + (taxRate / 100)))
                            Else
                                lineTotalTax = (grossPrice * CDbl(txtItemqty.Text) - linediscountAmountTotal) * (taxRate / 100)
                            End If
                        Else
                            lineTotalTax = 0
                        End If

                        'compute for line total based on vatinc
                        If UCase(vatInc) = "Y" Then
                            netLineTotal = (grossPrice * CDbl(txtItemqty.Text)) - linediscountAmountTotal
                        Else
                            netLineTotal = ((grossPrice * CDbl(txtItemqty.Text)) - linediscountAmountTotal) + lineTotalTax
                        End If
                        netLineTotalFC = netLineTotal * CDbl(txtExchangeRate.Text)

                        ' Price, currency, rate, discount and tax code are written back with the
                        ' values just read. In effect only qty, warehouse, custom fields, ocr
                        ' codes and the computed tax and totals change. The custom-field fragment
                        ' is empty when there are no such fields, and numbers are sent as quoted
                        ' strings.
                        sql = "Update deliveryl set " & _
                          "  unitprice = '" & grossPrice & "', " & _
                          "   currencyCode  = '" & EscapeSqlValue(currencyCode) & "', " & _
                          "   exchangeRate = '" & exchangeRate & "', " & _
                          "   qty = '" & CDbl(txtItemqty.Text) & "', " & _
                          "   UoMCode = '" & EscapeSqlValue(uomCode) & "', " & _
                          "   discount = '" & linediscountrate & "', " & _
                          "   discountAmount = '" & discountamt & "', " & _
                          "   inventoryUOM = '" & EscapeSqlValue(invUom) & "', " & _
                          "   ItemsPerUnit = '" & itemPerUnit & "', " & _
                          ls_addSQLFromCF & _
                          "   wrhse = '" & EscapeSqlValue(cboGvWarehouse.SelectedValue) & "', " & _
                          "    taxCode = '" & EscapeSqlValue(taxCode) & "', " & _
                          "   vatinc = '" & EscapeSqlValue(vatInc) & "', " & _
                          "   taxAmount = '" & lineTotalTax & "', " & _
                          "   lineTotalLocal = '" & netLineTotal & "', " & _
                          "   lineTotalForeign = '" & netLineTotalFC & "', " & _
                          "   ocrCode = '" & EscapeSqlValue(Trim(txtOcrCode.Text)) & "', " & _
                          "  ocrCode2 = '" & EscapeSqlValue(Trim(txtOcrCode2.Text)) & "', " & _
                          "  ocrCode3 = '" & EscapeSqlValue(Trim(txtOcrCode3.Text)) & "', " & _
                          "  ocrCode4 = '" & EscapeSqlValue(Trim(txtOcrCode4.Text)) & "', " & _
                          "  ocrCode5 = '" & EscapeSqlValue(Trim(txtOcrCode5.Text)) & "' " & _
                          "where dellID='" & llDellID & "' "
                        poLog.RunSQL(sql, Session("dbName"))


                        ' This rescales the raw-material lines of the same BOM. Each RM line's qty
                        ' becomes the new FG qty times the recipe qty from bomrawmaterials,
                        ' matched on bomID and item code. Only lines with an empty transno for the
                        ' session's branch and user are touched. For example, FG qty 4 with a
                        ' recipe qty of 2.5 gives 10. Tax and totals of those RM lines are not
                        ' recomputed here.
                        sql = "Update deliveryl ln " & _
                              "JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode " & _
                              " set   ln.qty = (" & CDbl(txtItemqty.Text) & " * b.qty) " & _
                              "where ln.transno='' " & _
                              "       and ln.brcode='" & EscapeSqlValue(Session("brcode")) & "' " & _
                              "       and ln.usercd='" & EscapeSqlValue(Session("usercd")) & "' " & _
                              "       and ln.bomID='" & EscapeSqlValue(lblBomID.Text) & "' " & _
                              "       and ln.bomClass='RM' "


                        poLog.RunSQL(sql, Session("dbName"))
                    End If
                Else

                    ' Rows that are not FG BOM headers use the same change test. Here the quantity
                    ' is validated only after a change is detected.
                    If txtItemqty.Text <> lblItemqty.Text Or cboGvWarehouse.SelectedValue <> lblWrhse.Text Or txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Then

                        Dim dt_DMLine As New DataTable
                        Dim grossPrice As Double = 0
                        Dim exchangeRate As Double = 1
                        Dim itemPerUnit As Double = 1
                        Dim uomCode As String = ""
                        Dim invUom As String = ""
                        Dim taxCode As String = ""
                        Dim taxName As String = ""
                        Dim taxRate As Double = 0
                        Dim lineTotalTax As Double = 0
                        Dim currencyCode As String = "PHP"
                        Dim warehouse As String = ""
                        Dim itemGroupCode As String = ""
                        Dim itemCode As String = ""
                        Dim netLineTotal As Double = 0
                        Dim vatInc As String = "N"
                        Dim linediscountrate As Double = 0
                        Dim linediscountamount As Double = 0
                        Dim linediscountAmountTotal As Double = 0
                        Dim netLineTotalFC As Double = 0
                        Dim discountAmount As Double = 0

                        'check if quantity is numeric 
                        If Not IsNumeric(txtItemqty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(lblItemCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If


                        ' As on the FG path, this header rate only converts the local total to the
                        ' foreign total.
                        If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = 1

                        ' ifnull turns DB nulls into defaults inside the query, so the direct
                        ' assignments below cannot receive DBNull. The left join supplies the item
                        ' group for the access check, or 0 when the item is not found.
                        sql = "Select ifnull(d.unitPrice,0) as unitPrice, " & _
                                "       ifnull(d.exchangeRate,1) as exchangeRate, " & _
                                "       ifnull(d.ItemsPerUnit,1) as ItemsPerUnit, " & _
                                "       ifnull(d.UoMCode,'') as UoMCode, " & _
                                "       ifnull(d.inventoryUOM,'') as inventoryUOM, " & _
                                "       ifnull(d.discount,0) as discount, " & _
                                "       ifnull(d.discountAmount,0) as discountAmount, " & _
                                "       ifnull(d.taxCode,'') as taxCode, " & _
                                "       ifnull(d.currencyCode,'PHP') as currencyCode, " & _
                                "       ifnull(d.wrhse,'') as wrhse, " & _
                                "       ifnull(d.vatInc,'N') as vatInc, " & _
                                "       ifnull(d.itemcd,'') as itemcd, " & _
                                "       ifnull(i.itmsgrpcod,0) as itmsgrpcod " & _
                                "from deliveryl d " & _
                                "Left Join Item i on i.itmcode=d.itemcd where d.dellID = '" & llDellID & "' "
                        dt_DMLine = poLog.GetSQLQuery(sql, Session("dbName"))


                        For Each dtRow In dt_DMLine.Rows
                            grossPrice = dtRow("unitPrice")
                            exchangeRate = dtRow("exchangeRate")
                            itemPerUnit = dtRow("ItemsPerUnit")
                            uomCode = dtRow("UoMCode")
                            invUom = dtRow("inventoryUOM")
                            linediscountrate = dtRow("discount")
                            discountAmount = dtRow("discountAmount")
                            taxCode = dtRow("taxCode")
                            currencyCode = dtRow("currencyCode")
                            warehouse = dtRow("wrhse")
                            itemGroupCode = dtRow("itmsgrpcod")
                            itemCode = dtRow("itemcd")
                            vatInc = dtRow("vatInc")
                        Next

                        ' Warehouse access is checked only when both the Q_ and U_ filter flags
                        ' are "Y". The check uses the warehouse selected in the grid, not the one
                        ' stored on the line. A matching control line for the item's group, or
                        ' for group code '165', under an active header for this user grants
                        ' access.
                        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
                            Dim _dt As New DataTable
                            sql = "SELECT l.id FROM warehousecontroll l  " & _
                                  "Left Join warehousecontrolh h on l.code=h.code  " & _
                                  "Where h.isActive = 1  " & _
                                  " and h.username = '" & EscapeSqlValue(Session("usernm")) & "'  " & _
                                  " and l.whsecode = '" & EscapeSqlValue(cboGvWarehouse.SelectedValue) & "' " & _
                                  "  and (l.itemGroupCode = '" & EscapeSqlValue(itemGroupCode) & "' " & _
                                  " or l.itemGroupCode = '165') "
                            _dt = poLog.GetSQLQuery(sql, Session("dbName"))
                            ' With no matching control line the apply stops here. Lines already
                            ' updated in earlier rows stay written.
                            If _dt.Rows.Count = 0 Then
                                ShowPopupMessage("You are not authorized to add this item code " & itemCode & ".", "No Access")
                                Exit Sub
                            End If
                        End If

                        ' The tax lookup and the taxName flag follow the same rules as on the FG
                        ' path.
                        Dim DtTax As New DataTable
                        sql = "select  ifnull(t.name,'') as taxName, " & _
                        "         ifnull(t.rate,'0') as rate " & _
                        "From TaxGroup t where t.code = '" & EscapeSqlValue(Trim(taxCode)) & "' "
                        DtTax = poLog.GetSQLQuery(sql, Session("dbName"))
                        For Each Row In DtTax.Rows
                            taxRate = Row("rate")
                        Next
                        If Trim(taxCode) = "" Then taxName = "E" Else taxName = "L"

                        If cboDocType.SelectedValue = "Service" Then
                            uomCode = ""
                            invUom = ""
                            itemPerUnit = 1
                        End If

                        ' Discount, tax and total formulas match the FG path exactly. Only the
                        ' source of discountAmount differs.
                        If linediscountrate <> 0 Then
                            linediscountAmountTotal = grossPrice * CDbl(txtItemqty.Text) * (linediscountrate / 100)
                        ElseIf discountAmount > 0 Then
                            linediscountamount = CDbl(txtItemqty.Text) * discountAmount
                        End If
                        linediscountAmountTotal = linediscountAmountTotal + linediscountamount

                        If taxRate > 0 And taxName = "L" Then
                            If UCase(vatInc) = "Y" Then
                                lineTotalTax = grossPrice * CDbl(txtItemqty.Text) - linediscountAmountTotal - ((grossPrice * CDbl(txtItemqty.Text)) - linediscountAmountTotal) / ((1 + (taxRate / 100)))
                            Else
                                lineTotalTax = (grossPrice * CDbl(txtItemqty.Text) - linediscountAmountTotal) * (taxRate / 100)
                            End If
                        Else
                            lineTotalTax = 0
                        End If

                        If UCase(vatInc) = "Y" Then
                            netLineTotal = (grossPrice * CDbl(txtItemqty.Text)) - linediscountAmountTotal
                        Else
                            netLineTotal = ((grossPrice * CDbl(txtItemqty.Text)) - linediscountAmountTotal) + lineTotalTax
                        End If
                        netLineTotalFC = netLineTotal * CDbl(txtExchangeRate.Text)

                        ' The column set matches the FG update, except that the custom-field
                        ' fragment sits after discountAmount. Every clause in the fragment ends
                        ' with a comma, so it joins cleanly to inventoryUOM.
                        sql = "Update deliveryl set " & _
                         "  unitprice = '" & grossPrice & "', " & _
                         "   currencyCode  = '" & EscapeSqlValue(currencyCode) & "', " & _
                         "   exchangeRate = '" & exchangeRate & "', " & _
                         "   wrhse = '" & EscapeSqlValue(cboGvWarehouse.SelectedValue) & "', " & _
                         "    qty = '" & CDbl(txtItemqty.Text) & "', " & _
                         "   UoMCode = '" & EscapeSqlValue(uomCode) & "', " & _
                         "   discount = '" & linediscountrate & "', " & _
                         "   discountAmount = '" & discountAmount & "', " & _
                         ls_addSQLFromCF & _
                         "   inventoryUOM = '" & EscapeSqlValue(invUom) & "', " & _
                         "   vatInc = '" & EscapeSqlValue(vatInc) & "', " & _
                         "   ItemsPerUnit = '" & itemPerUnit & "', " & _
                         "   taxCode = '" & EscapeSqlValue(taxCode) & "', " & _
                         "   taxAmount = '" & lineTotalTax & "', " & _
                         "   lineTotalLocal = '" & netLineTotal & "', " & _
                         "   lineTotalForeign = '" & netLineTotalFC & "', " & _
                         "   ocrCode = '" & EscapeSqlValue(Trim(txtOcrCode.Text)) & "', " & _
                         "  ocrCode2 = '" & EscapeSqlValue(Trim(txtOcrCode2.Text)) & "', " & _
                         "  ocrCode3 = '" & EscapeSqlValue(Trim(txtOcrCode3.Text)) & "', " & _
                         "  ocrCode4 = '" & EscapeSqlValue(Trim(txtOcrCode4.Text)) & "', " & _
                         "  ocrCode5 = '" & EscapeSqlValue(Trim(txtOcrCode5.Text)) & "' " & _
                         "where dellID='" & llDellID & "' "
                        poLog.RunSQL(sql, Session("dbName"))
                    End If
                End If
            End If

        Next

        ' This point is reached only when no row triggers an Exit Sub. Reloading refreshes the
        ' label twins from the database, so the next change test compares against the new stored
        ' values.
        PopulateItems()
        EnableDisableGvList(False)

        ' The buttons flip back, so another round of edits has to start from Edit List before
        ' Apply Changes can run again.
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string before MySqlHelper.EscapeString escapes the characters that
    ''' are special inside a MySQL string literal. Callers still add the surrounding quotes
    ''' themselves.
    ''' </summary>
    Private Shared Function EscapeSqlValue(ByVal value As String) As String
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(value, ""))
    End Function

End Class
