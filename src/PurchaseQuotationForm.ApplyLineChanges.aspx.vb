Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore.Web.Validators
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web
Imports Newtonsoft
Imports System.Web.Script.Services
Imports System.Web.Services
Imports System.Drawing.Color
Imports System.Web.UI.WebControls.WebControl
Imports System.Math
Imports VBDBHelper
Imports Newtonsoft.Json

Partial Public Class PurchaseQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Walks every data row of gvList and validates its inputs. For rows whose edit controls differ
    ''' from their label snapshot, it recomputes discount, tax and totals, then writes them to
    ''' PurchaseQuotationl by lineID. It then reloads the items and locks the grid. Each row's
    ''' UPDATE runs as soon as that row is computed, so when a later row fails validation and the
    ''' handler exits, rows already handled stay written.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApplyChanges.Click

#Region "Variables "
        ' One buffer reused for every SELECT and UPDATE built below; each statement overwrites it
        ' before it is passed to bp.
        Dim sqlupdate As String = ""
        ' bp supplies GetSQLQuery for lookups and RunSQL for updates, both run against the
        ' database named in Session("dbName").
        Dim bp As New BasePage
        ' Declared outside the loop and reused as the For Each variable for every grid row.
        Dim gvRow As GridViewRow

#End Region

        'New Code for updating gvDetails

#Region "Update GV Details"

        ' Header, footer and pager rows are skipped by the RowType check, so only DataRow rows are
        ' read or written.
        For Each gvRow In gvList.Rows
            If gvRow.RowType = DataControlRowType.DataRow Then
                ' Cell 1 holds the item code as bound text, which the grid HTML-encodes, so it is
                ' decoded first (for example "A&amp;B" becomes "A&B"). The decoded code is used in
                ' the item lookup and in error messages.
                Dim mitmcode As String = HttpUtility.HtmlDecode(gvRow.Cells(1).Text)

                ' Each editable value comes as a pair: the input control holds the user's value
                ' and the matching label holds the value as it was loaded. Comparing the two later
                ' decides whether the row is rewritten at all.
                Dim txtUnitPrice As TextBox = TryCast(gvRow.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblUnitPrice As Label = TryCast(gvRow.Cells(0).FindControl("lblUnitPrice"), Label)

                Dim txtItemQty As TextBox = TryCast(gvRow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemQty As Label = TryCast(gvRow.Cells(0).FindControl("lblItemQty"), Label)

                ' lblBomID and lblBomClass choose the branch below: a positive BOM ID with class
                ' "FG" takes the path that also rescales component lines.
                Dim lblBomClass = TryCast(gvRow.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID = TryCast(gvRow.Cells(0).FindControl("lblBomID"), Label)

                ' The selected tax code is looked up in TaxGroup to get its rate. It is stored
                ' only when that lookup finds a row.
                Dim cboGvTaxCode = TryCast(gvRow.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim lblTaxCode = TryCast(gvRow.Cells(0).FindControl("lblTaxCode"), Label)

                Dim cboGvWarehouse = TryCast(gvRow.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim lblWrhse = TryCast(gvRow.Cells(0).FindControl("lblWrhse"), Label)

                ' The discount is a percentage applied to price times quantity, not a fixed
                ' amount.
                Dim txtDiscount = TryCast(gvRow.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim lblDiscount = TryCast(gvRow.Cells(0).FindControl("lblDiscount"), Label)

                ' Only this control is looked up in cell 15 rather than cell 0. Its text becomes
                ' mlineID, the only key in the row UPDATE's WHERE clause.
                Dim lbllineID = TryCast(gvRow.Cells(15).FindControl("lbllineID"), Label)
                Dim mlineID As String = lbllineID.Text

                'OCR CODES
                Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
                ' The five code text boxes are written back trimmed, with single quotes doubled,
                ' into ocrCode through ocrCode5.
                Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

                ' Label snapshots of the five codes, compared against the text boxes in the change
                ' check.
                Dim lblOcrCode As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode"), Label)
                Dim lblOcrCode2 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim lblOcrCode3 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim lblOcrCode4 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim lblOcrCode5 As Label = TryCast(gvRow.Cells(0).FindControl("lblOcrCode5"), Label)

                ' Collects "U_alias = 'value'," fragments. Every fragment ends in a comma because
                ' the string is spliced into the middle of the SET list, between ItemsPerUnit and
                ' taxCode. It stays empty when no custom fields apply.
                Dim strUDF = ""
                Dim dtCustomFields As New DataTable
                ' Custom field definitions are fetched again for every grid row. Each definition
                ' row supplies dataType, validationType, aliasID and descr.
                dtCustomFields = CustomFields(g_TableNameLine)

                ' dataType "A" stores text as given, with quotes doubled. dataType "N" must pass
                ' IsNumeric or the whole handler stops. validationType "N" reads the text box
                ' txtU_<alias> and "V" reads the dropdown cboU_<alias>. Any other combination adds
                ' nothing.
                For Each drRes As Object In dtCustomFields.Rows
                    If drRes("dataType") = "A" Then
                        Select Case drRes("validationType")
                            Case "N"
                                Dim TextBox_ As TextBox = TryCast(gvRow.Cells(0).FindControl("txtU_" & drRes("aliasID")), TextBox)
                                ' Both branches produce the same string, because appending to an
                                ' empty strUDF equals assigning.
                                If Trim(strUDF) = "" Then
                                    ' For example, alias "Ref" with text " O'Neil " yields "U_Ref
                                    ' = 'O''Neil',".
                                    strUDF = "U_" & drRes("aliasID") & " = '" & Trim(Replace(TextBox_.Text, "'", "''")) & "',"
                                Else
                                    strUDF = strUDF & "U_" & drRes("aliasID") & " = '" & Trim(Replace(TextBox_.Text, "'", "''")) & "',"
                                End If

                            ' A dropdown field stores its SelectedValue, not its display text.
                            Case "V"
                                Dim DropDownList_ As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboU_" & drRes("aliasID")), DropDownList)
                                If Trim(strUDF) = "" Then
                                    strUDF = "U_" & drRes("aliasID") & " = '" & Trim(Replace(DropDownList_.SelectedValue, "'", "''")) & "',"
                                Else
                                    strUDF = strUDF & "U_" & drRes("aliasID") & " = '" & Trim(Replace(DropDownList_.SelectedValue, "'", "''")) & "',"
                                End If

                        End Select
                    ElseIf drRes("dataType") = "N" Then
                        Select Case drRes("validationType")
                            Case "N"
                                ' Numeric custom fields are validated before the row's own
                                ' quantity and price, so a bad custom value is reported first.
                                Dim TextBox_ As TextBox = TryCast(gvRow.Cells(0).FindControl("txtU_" & drRes("aliasID")), TextBox)
                                If IsNumeric(TextBox_.Text) Then
                                    If Trim(strUDF) = "" Then
                                        ' CDbl then string concatenation normalizes the entry:
                                        ' "12.50" becomes "U_x = '12.5',". The value stays inside
                                        ' quotes like the other columns.
                                        strUDF = "U_" & drRes("aliasID") & " = '" & CDbl(TextBox_.Text) & "',"
                                    Else
                                        strUDF = strUDF & "U_" & drRes("aliasID") & " = '" & CDbl(TextBox_.Text) & "',"
                                    End If
                                Else
                                    ' Exit Sub abandons the whole handler. Later rows are not
                                    ' processed, and the final repopulate and grid lock do not
                                    ' run, so the grid stays in edit mode.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(drRes("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If

                            Case "V"
                                Dim DropDownList_ As DropDownList = TryCast(gvRow.Cells(0).FindControl("cboU_" & drRes("aliasID")), DropDownList)
                                If IsNumeric(DropDownList_.SelectedValue) Then
                                    If Trim(strUDF) = "" Then
                                        ' This branch ends its fragment with ", " (comma and
                                        ' space), which still separates it correctly from the next
                                        ' SET column.
                                        strUDF = "U_" & drRes("aliasID") & " = '" & CDbl(DropDownList_.SelectedValue) & "', "
                                    Else
                                        strUDF = strUDF & "U_" & drRes("aliasID") & " = '" & CDbl(DropDownList_.SelectedValue) & "', "
                                    End If
                                Else
                                    ' Same early exit as the text-box case: no further rows are
                                    ' touched and the buttons keep their edit-mode state.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(drRes("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If

                        End Select
                    End If
                Next

                ' Rows with a positive BOM ID and class "FG" (compared in upper case) have
                ' quantity, price and discount checked even when nothing changed. VB's And
                ' evaluates both sides, so lblBomID.Text must convert with CDbl for every row.
                If CDbl(lblBomID.Text) > 0 And UCase(lblBomClass.Text) = "FG" Then
                    If Not IsNumeric(txtItemQty.Text) Then
                        ' Single quotes are stripped from the item code shown in the message; the
                        ' code itself is not altered.
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mitmcode, "'", ""), "Invalid quantity")
                        Exit Sub
                    ElseIf Not IsNumeric(txtUnitPrice.Text) Then
                        ' The checks run in a fixed order (quantity, then unit price, then
                        ' discount), and only the first failure is reported.
                        ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(mitmcode, "'", ""), "Invalid unit price")
                        Exit Sub
                    ElseIf Not IsNumeric(txtDiscount.Text) Then
                        ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(mitmcode, "'", ""), "Invalid Discount %")
                        Exit Sub
                    Else
                        'UPDATE ASSOCIATED COMPONENT
                        'COMPARE IF THERE IS A CHANGE
                        If txtItemQty.Text <> lblItemQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text Or txtDiscount.Text <> lblDiscount.Text Or cboGvTaxCode.SelectedValue <> lblTaxCode.Text Or _
                            txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Or _
                            cboGvWarehouse.SelectedValue <> lblWrhse.Text Then
                            'CONTINUE
                            'CHECK IF NUMERIC
                            If Not IsNumeric(txtItemQty.Text) Then
                                ' These repeat the checks just made on this path, in the same
                                ' order and with the same messages.
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mitmcode, "'", ""), "Invalid quantity")
                                Exit Sub
                            ElseIf Not IsNumeric(txtUnitPrice.Text) Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(mitmcode, "'", ""), "Invalid unit price")
                                Exit Sub
                            ElseIf Not IsNumeric(txtDiscount.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(mitmcode, "'", ""), "Invalid Discount %")
                                Exit Sub
                            Else
                                'COMPUTATIONS
                                Dim LineCost As Double = 0
                                ' The exchange rate is normalized only when the currency is not
                                ' "PHP". A non-numeric or zero rate is replaced by "1" and written
                                ' back into txtExchangeRate, so the user sees the reset value.
                                If cboCurrency.SelectedValue = "PHP" Then
                                    LineCost = CDbl(txtUnitPrice.Text)
                                Else
                                    If Not IsNumeric(txtExchangeRate.Text) Then
                                        txtExchangeRate.Text = "1"
                                    End If
                                    If CDbl(txtExchangeRate.Text) = 0 Then
                                        txtExchangeRate.Text = "1"
                                    End If
                                    ' For example, a unit price of 10 at a rate of 55 gives 550.
                                    LineCost = CDbl(txtUnitPrice.Text) * CDbl(txtExchangeRate.Text)
                                End If
                                ' Defaults used when the lookups below find nothing: one item per
                                ' unit, blank units of measure, no tax code.
                                Dim itemsPerUnit As Double = 1
                                Dim uomCode As String = ""
                                Dim invUoMCode As String = ""
                                Dim lineDiscountAmount As Double = 0
                                Dim taxCode As String = ""
                                Dim taxType As String = ""
                                Dim taxAmount As Double = 0
                                Dim taxInclusive As Double = 0
                                ' currencyCode is always written as "PHP", while lineCurrency
                                ' receives the selected currency.
                                Dim lineTotalCurrency As String = "PHP"
                                Dim lineTotalLocal As Double = 0
                                Dim lineTotalForeign As Double = 0


                                'Tax Code
                                Dim dtTax As New DataTable
                                ' The rate falls back to '0' when the matched TaxGroup row has a
                                ' null rate.
                                sqlupdate = "select  ifnull(t.name,'') as taxName, " & _
                                    "         ifnull(t.rate,'0') as rate" & _
                                    " From TaxGroup t" & _
                                    " where t.code = '" & Replace(Trim(cboGvTaxCode.SelectedValue), "'", "''") & "' "

                                ' If no TaxGroup row matches, for example when no code is
                                ' selected, the loop body never runs: taxCode stays "", taxAmount
                                ' stays 0 and the line is treated as untaxed.
                                dtTax = bp.GetSQLQuery(sqlupdate, Session("dbName"))
                                For Each drRes As Object In dtTax.Rows
                                    taxCode = cboGvTaxCode.SelectedValue
                                    ' With several matching rows, the last row's rate wins.
                                    taxAmount = drRes("rate")
                                Next
                                ' taxType "E" marks a line without a stored tax code and "L" one
                                ' with a code. Only "L" with a positive rate adds tax below.
                                If Trim(taxCode) = "" Then
                                    taxType = "E"
                                Else
                                    taxType = "L"
                                End If


                                'Unit of Measurement
                                If cboDocType.SelectedValue = "Service" Then

                                    ' Service documents skip the item lookup, so units of measure
                                    ' are blank and the conversion is 1.
                                    uomCode = ""
                                    invUoMCode = ""
                                    itemsPerUnit = 1
                                Else
                                    Dim dtItem As New DataTable
                                    ' A null numinbuy defaults to 1 through ifnull.
                                    sqlupdate = " Select i.purchasingUoM," & _
                                "          i.inventoryUoM," & _
                                "          ifnull(i.numinbuy,1)  as conversion" & _
                                "  From item i " & _
                                " where i.itmcode='" & Replace(Trim(mitmcode), "'", "''") & "' "

                                    ' An item code with no match leaves blank units of measure and
                                    ' itemsPerUnit at 1.
                                    dtItem = bp.GetSQLQuery(sqlupdate, Session("dbName"))
                                    For Each drRes As Object In dtItem.Rows
                                        ' Units are stored trimmed and upper-cased, so "box " and
                                        ' "BOX" compare equal below.
                                        uomCode = Trim(UCase(drRes("purchasingUoM")))
                                        invUoMCode = Trim(UCase(drRes("inventoryUoM")))
                                        If (Trim(UCase(drRes("purchasingUoM"))) <> "") And (Trim(UCase(drRes("inventoryUoM"))) <> "") Then
                                            Dim oPUoM As String = Trim(UCase(drRes("purchasingUoM")))
                                            Dim oInvUoM As String = Trim(UCase(drRes("inventoryUoM")))
                                            If oPUoM <> oInvUoM Then
                                                ' The conversion applies only when both units are
                                                ' non-blank and differ. For example, purchasing
                                                ' "BOX", inventory "PC" and numinbuy 12 give 12;
                                                ' "pc" against "PC" gives 1.
                                                itemsPerUnit = drRes("conversion")
                                            Else
                                                itemsPerUnit = 1
                                            End If
                                        Else
                                            itemsPerUnit = 1
                                        End If
                                    Next
                                End If

                                'Updating of gv_Details

                                'Discount Now Is Line Base
                                lineDiscountAmount = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) * (CDbl(txtDiscount.Text) / 100)

                                'TaxCode Formatu
                                If taxAmount > 0 And taxType = "L" Then
                                    ' Tax is charged on the discounted amount and added on top.
                                    ' For example, price 100, quantity 3 and discount 10 give a
                                    ' discount of 30 and a net of 270; a rate of 12 then gives a
                                    ' tax of 32.4.
                                    taxInclusive = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - (lineDiscountAmount)) * (taxAmount / 100)
                                Else
                                    taxInclusive = 0
                                End If


                                ' Continuing the example, the total is 270 + 32.4 = 302.4.
                                lineTotalLocal = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - (lineDiscountAmount)) + taxInclusive
                                ' The foreign total multiplies the local total by the rate as
                                ' typed. For example, 302.4 at 56 gives 16934.4.
                                lineTotalForeign = lineTotalLocal * CDbl(txtExchangeRate.Text)

                                'UPDATE GVDETAILS
                                sqlupdate = "Update PurchaseQuotationl set " & _
                                                  "  unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                                                  "   currencyCode  = '" & lineTotalCurrency & "', " & _
                                                  "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                                  "   qty = '" & CDbl(txtItemQty.Text) & "', " & _
                                                  "   wrhse = '" & cboGvWarehouse.SelectedValue & "', " & _
                                                  "    UoMCode = '" & uomCode & "', " & _
                                                  "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                                  "   inventoryUOM = '" & invUoMCode & "', " & _
                                                  "   ItemsPerUnit = '" & itemsPerUnit & "', " & strUDF & _
                                                  "   taxCode = '" & taxCode & "', " & _
                                                  "   taxAmount = '" & taxInclusive & "', " & _
                                                  "   lineTotalLocal = '" & lineTotalLocal & "', " & _
                                                  "   lineCurrency = '" & cboCurrency.SelectedValue & "', " & _
                                                  "   lineTotalForeign = '" & lineTotalForeign & "', " & _
                                                  "   ocrCode = '" & Trim(Replace(txtOcrCode.Text, "'", "''")) & "', " & _
                                                  "  ocrCode2 = '" & Trim(Replace(txtOcrCode2.Text, "'", "''")) & "', " & _
                                                  "  ocrCode3 = '" & Trim(Replace(txtOcrCode3.Text, "'", "''")) & "', " & _
                                                  "  ocrCode4 = '" & Trim(Replace(txtOcrCode4.Text, "'", "''")) & "', " & _
                                                  "  ocrCode5 = '" & Trim(Replace(txtOcrCode5.Text, "'", "''")) & "' " & _
                                                  "where lineID = '" & mlineID & "' "

                                ' Writes the recomputed line, including any custom-field
                                ' fragments, to the row with this lineID. Numeric values are sent
                                ' as quoted strings.
                                bp.RunSQL(sqlupdate, Session("dbName"))


                                'If there is a change 
                                sqlupdate = "Update PurchaseQuotationl ln " & _
                                            "JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode  " & _
                                            "set   ln.qty = (" & CDbl(txtItemQty.Text) & " * b.qty) where ln.transno='' " & _
                                            "       and ln.brcode='" & Session("brcode") & "' " & _
                                            "       and ln.usercd='" & Session("usercd") & "' " & _
                                            "       and ln.bomID='" & lblBomID.Text & "' " & _
                                            "       and ln.bomClass='RM' "

                                ' Rescales component lines of the same BOM: each "RM" line's qty
                                ' becomes the new FG quantity times b.qty from bomrawmaterials (FG
                                ' qty 5 and b.qty 2 give 10). Only lines with an empty transno for
                                ' the session's branch and user are affected. Their price and
                                ' totals are not recomputed here.
                                bp.RunSQL(sqlupdate, Session("dbName"))
                            End If

                        End If


                        'Discount Now is line based
                    End If

                Else
                    ' Every other row, including "RM" lines and rows with BOM ID 0, uses the same
                    ' change test and recomputation. The numeric checks run only after a change is
                    ' detected, and no component lines are rescaled.
                    If txtItemQty.Text <> lblItemQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text Or txtDiscount.Text <> lblDiscount.Text Or cboGvTaxCode.SelectedValue <> lblTaxCode.Text Or _
                            txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Or _
                            cboGvWarehouse.SelectedValue <> lblWrhse.Text Then
                        'CONTINUE
                        'CHECK IF NUMERIC
                        If Not IsNumeric(txtItemQty.Text) Then
                            ' An invalid quantity on a changed row stops the whole handler;
                            ' earlier rows keep their updates.
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mitmcode, "'", ""), "Invalid quantity")
                            Exit Sub
                        ElseIf Not IsNumeric(txtUnitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(mitmcode, "'", ""), "Invalid unit price")
                            Exit Sub
                        ElseIf Not IsNumeric(txtDiscount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(mitmcode, "'", ""), "Invalid Discount %")
                            Exit Sub
                        Else
                            'COMPUTATIONS
                            Dim LineCost As Double = 0
                            ' Same currency handling as the FG path: only a non-"PHP" currency
                            ' normalizes the exchange rate to "1".
                            If cboCurrency.SelectedValue = "PHP" Then
                                LineCost = CDbl(txtUnitPrice.Text)
                            Else
                                If Not IsNumeric(txtExchangeRate.Text) Then
                                    txtExchangeRate.Text = "1"
                                End If
                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                LineCost = CDbl(txtUnitPrice.Text) * CDbl(txtExchangeRate.Text)
                            End If
                            Dim itemsPerUnit As Double = 1
                            Dim uomCode As String = ""
                            Dim invUoMCode As String = ""
                            Dim lineDiscountAmount As Double = 0
                            Dim taxCode As String = ""
                            Dim taxType As String = ""
                            Dim taxAmount As Double = 0
                            Dim taxInclusive As Double = 0
                            Dim lineTotalCurrency As String = "PHP"
                            Dim lineTotalLocal As Double = 0
                            Dim lineTotalForeign As Double = 0


                            'Tax Code
                            Dim dtTax As New DataTable
                            sqlupdate = "select  ifnull(t.name,'') as taxName, " & _
                                "         ifnull(t.rate,'0') as rate" & _
                                " From TaxGroup t" & _
                                " where t.code = '" & Replace(Trim(cboGvTaxCode.SelectedValue), "'", "''") & "' "

                            ' The same TaxGroup lookup as above: no match leaves the line untaxed
                            ' with a blank code.
                            dtTax = bp.GetSQLQuery(sqlupdate, Session("dbName"))
                            For Each drRes As Object In dtTax.Rows
                                taxCode = cboGvTaxCode.SelectedValue
                                taxAmount = drRes("rate")
                            Next
                            If Trim(taxCode) = "" Then
                                taxType = "E"
                            Else
                                taxType = "L"
                            End If


                            'Unit of Measurement
                            If cboDocType.SelectedValue = "Service" Then

                                uomCode = ""
                                invUoMCode = ""
                                itemsPerUnit = 1
                            Else
                                Dim dtItem As New DataTable
                                sqlupdate = " Select i.purchasingUoM," & _
                            "          i.inventoryUoM," & _
                            "          ifnull(i.numinbuy,1)  as conversion" & _
                            "  From item i " & _
                            " where i.itmcode='" & Replace(Trim(mitmcode), "'", "''") & "' "

                                ' Same unit-of-measure resolution as the FG path: the conversion
                                ' applies only when the purchasing and inventory units differ.
                                dtItem = bp.GetSQLQuery(sqlupdate, Session("dbName"))
                                For Each drRes As Object In dtItem.Rows
                                    uomCode = Trim(UCase(drRes("purchasingUoM")))
                                    invUoMCode = Trim(UCase(drRes("inventoryUoM")))
                                    If (Trim(UCase(drRes("purchasingUoM"))) <> "") And (Trim(UCase(drRes("inventoryUoM"))) <> "") Then
                                        Dim oPUoM As String = Trim(UCase(drRes("purchasingUoM")))
                                        Dim oInvUoM As String = Trim(UCase(drRes("inventoryUoM")))
                                        If oPUoM <> oInvUoM Then
                                            itemsPerUnit = drRes("conversion")
                                        Else
                                            itemsPerUnit = 1
                                        End If
                                    Else
                                        itemsPerUnit = 1
                                    End If
                                Next
                            End If

                            'Updating of gv_Details

                            'Discount Now Is Line Base
                            lineDiscountAmount = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) * (CDbl(txtDiscount.Text) / 100)

                            'TaxCode Formatu
                            If taxAmount > 0 And taxType = "L" Then
                                ' Tax applies to price times quantity minus the percentage
                                ' discount, and only with a stored code and a positive rate.
                                taxInclusive = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - (lineDiscountAmount)) * (taxAmount / 100)
                            Else
                                taxInclusive = 0
                            End If


                            ' The line total is net plus tax, the same formula as the FG path.
                            lineTotalLocal = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - (lineDiscountAmount)) + taxInclusive
                            lineTotalForeign = lineTotalLocal * CDbl(txtExchangeRate.Text)

                            'UPDATE GVDETAILS
                            sqlupdate = "Update PurchaseQuotationl set " & _
                                                  "  unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                                                  "   currencyCode  = '" & lineTotalCurrency & "', " & _
                                                  "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                                  "   qty = '" & CDbl(txtItemQty.Text) & "', " & _
                                                  "   wrhse = '" & cboGvWarehouse.SelectedValue & "', " & _
                                                  "    UoMCode = '" & uomCode & "', " & _
                                                  "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                                  "   inventoryUOM = '" & invUoMCode & "', " & _
                                                  "   ItemsPerUnit = '" & itemsPerUnit & "', " & strUDF & _
                                                  "   taxCode = '" & taxCode & "', " & _
                                                  "   taxAmount = '" & taxInclusive & "', " & _
                                                  "   lineTotalLocal = '" & lineTotalLocal & "', " & _
                                                  "   lineCurrency = '" & cboCurrency.SelectedValue & "', " & _
                                                  "   lineTotalForeign = '" & lineTotalForeign & "', " & _
                                                  "   ocrCode = '" & Trim(Replace(txtOcrCode.Text, "'", "''")) & "', " & _
                                                  "  ocrCode2 = '" & Trim(Replace(txtOcrCode2.Text, "'", "''")) & "', " & _
                                                  "  ocrCode3 = '" & Trim(Replace(txtOcrCode3.Text, "'", "''")) & "', " & _
                                                  "  ocrCode4 = '" & Trim(Replace(txtOcrCode4.Text, "'", "''")) & "', " & _
                                                  "  ocrCode5 = '" & Trim(Replace(txtOcrCode5.Text, "'", "''")) & "' " & _
                                                  "where lineID = '" & mlineID & "' "

                            ' The single row update for non-FG lines. Component quantities are
                            ' left unchanged.
                            bp.RunSQL(sqlupdate, Session("dbName"))


                            'Discount Now is line based
                        End If

                    End If

                End If


            End If
        Next


#End Region


        'Re Populate [Items]
        PopulateItems()

        'Disable gvList
        EnableDisableGvList(False)

        ' This runs only when every row passed. PopulateItems reloads the grid from the database
        ' and EnableDisableGvList(False) locks it, so Edit must be pressed again before more
        ' changes can be applied.
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False

        ' The exchange rate is locked together with the grid, so any "1" written back above stays
        ' in the text box.
        txtExchangeRate.Enabled = False

    End Sub


    End Class
