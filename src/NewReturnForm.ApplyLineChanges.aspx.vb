Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Object
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Saves the edits a user made in the gvList grid of return lines back to the returnl table,
    ''' one grid row at a time. For each data row it reads the edited controls and the hidden labels
    ''' that hold the original values. It builds SQL fragments for the configured custom line fields
    ''' and runs the dimension check. It then reloads the stored line, recomputes discount, tax and
    ''' line totals, and issues an UPDATE keyed by dellID. Bill-of-materials finished-good rows also
    ''' rescale their raw-material rows. After all rows, the grid is repopulated and switched back
    ''' to read-only, unless a validation failure ended the handler early.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnApplyChanges.Click
        ' Set before any row is processed, so the flag stays "True" even when a validation failure
        ' exits the handler partway through.
        Session("EnableEdit") = "True"
        Dim strSQL As String = ""
        ' A single BasePage instance supplies GetSQLQuery and RunSQL for every statement in the
        ' loop; each call passes Session("dbName") to choose the database.
        Dim qr As New BasePage
        For Each row As GridViewRow In gvList.Rows
            ' Header, footer and pager rows carry none of the templated controls, so only data
            ' rows are handled.
            If row.RowType = DataControlRowType.DataRow Then
                ' The item code is read from the rendered text of cell 1 and appears only in error
                ' messages.
                Dim partNum As String = row.Cells(1).Text
                Dim itemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim itemQtyOriginal As Label = TryCast(row.Cells(0).FindControl("lblItemQty"), Label)
                Dim bomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
                Dim bomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
                Dim dellID As Label = TryCast(row.Cells(0).FindControl("lblDellID"), Label)
                ' dellID identifies the stored returnl line. Both the reload SELECT and the final
                ' UPDATE are keyed on it.
                Dim dellID1 As String = dellID.Text
                Dim OcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim OcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim OcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim OcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim OcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)
                Dim OcrCodeO As Label = TryCast(row.Cells(0).FindControl("lblOcrCode"), Label)
                Dim OcrCode2O As Label = TryCast(row.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim OcrCode3O As Label = TryCast(row.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim OcrCode4O As Label = TryCast(row.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim OcrCode5O As Label = TryCast(row.Cells(0).FindControl("lblOcrCode5"), Label)
                Dim reason As DropDownList = TryCast(row.Cells(0).FindControl("cboGvReason"), DropDownList)
                Dim reasonO As Label = TryCast(row.Cells(0).FindControl("lblGvReason"), Label)
                ' These two lookups assign FindControl results directly, without TryCast.
                ' itemsPerUnit_text is later parsed with CDbl.
                Dim itemsPerUnit As Label = row.Cells(0).FindControl("lblItemsPerUnit")
                Dim itemsPerUnit_text As TextBox = row.Cells(0).FindControl("txtItemsPerUnit")
                Dim warehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim warehouseO As Label = TryCast(row.Cells(0).FindControl("lblWrhse"), Label)
                Dim gvUoM As DropDownList = TryCast(row.Cells(0).FindControl("cboGvUom"), DropDownList)
                Dim gvUOMO As Label = TryCast(row.Cells(0).FindControl("lblUOM"), Label)
                ' lblUOM holding "-1" later selects the free-text UoM box instead of the dropdown.
                Dim gvUOMTEXT As TextBox = CType(row.Cells(0).FindControl("txtUOM"), TextBox)

                ' uDef collects "U_alias = 'value'," pieces, each ending in a comma. That lets the
                ' string be spliced between fixed columns of the UPDATE statement.
                Dim uDef As String = ""
                Dim turf As New DataTable
                ' The custom field definitions for the line table drive which txtU_/cboU_ controls
                ' are read. dataType "A" fields are quoted text, and "N" fields are converted with
                ' CDbl. validationType "N" reads a TextBox, and "V" reads a DropDownList.
                turf = CustomFields(g_TableNameLine)
                For Each f In turf.Rows
                    If f("dataType") = "A" Then
                        Select Case f("validationType")
                            Case "N"
                                Dim udf1 As TextBox = TryCast(row.Cells(0).FindControl("txtU_" & f("aliasID")), TextBox)
                                ' Both branches append the same text, because uDef starts out
                                ' empty. Doubled single quotes keep a user's apostrophe inside the
                                ' SQL literal.
                                If Trim(uDef) = "" Then
                                    uDef = "U_" & f("aliasID") & " = '" & Trim(Replace(udf1.Text, "'", "''")) & "',"
                                Else
                                    uDef = uDef & "U_" & f("aliasID") & " = '" & Trim(Replace(udf1.Text, "'", "''")) & "',"
                                End If
                            Case "V"
                                Dim udf1 As DropDownList = TryCast(row.Cells(0).FindControl("cboU_" & f("aliasID")), DropDownList)
                                If Trim(uDef) = "" Then
                                    uDef = "U_" & f("aliasID") & " = '" & Trim(Replace(udf1.SelectedValue, "'", "''")) & "',"
                                Else
                                    uDef = uDef & "U_" & f("aliasID") & " = '" & Trim(Replace(udf1.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf f("dataType") = "N" Then
                        Select Case f("validationType")
                            Case "N"
                                Dim udf1 As TextBox = TryCast(row.Cells(0).FindControl("txtU_" & f("aliasID")), TextBox)
                                If IsNumeric(udf1.Text) Then
                                    If Trim(uDef) = "" Then
                                        ' The CDbl result is concatenated back as a string, so its
                                        ' format follows the current culture's number formatting.
                                        uDef = "U_" & f("aliasID") & " = '" & CDbl(udf1.Text) & "',"
                                    Else
                                        uDef = uDef & "U_" & f("aliasID") & " = '" & CDbl(udf1.Text) & "',"
                                    End If
                                Else
                                    ' A non-numeric value only shows a popup. The field is left
                                    ' out of uDef and processing continues, so the UPDATE still
                                    ' runs without that column.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(f("descr"), "'", ""), "Invalid entry")
                                End If
                            Case "V"
                                Dim udf1 As DropDownList = TryCast(row.Cells(0).FindControl("cboU_" & f("aliasID")), DropDownList)
                                If IsNumeric(udf1.SelectedValue) Then
                                    If Trim(uDef) = "" Then
                                        ' This piece ends in a comma plus a space, unlike the text
                                        ' branch. The next fixed column still follows correctly.
                                        uDef = "U_" & f("aliasID") & " = '" & CDbl(udf1.SelectedValue) & "', "
                                    Else
                                        uDef = uDef & "U_" & f("aliasID") & " = '" & CDbl(udf1.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(f("descr"), "'", ""), "Invalid entry")
                                End If

                        End Select
                    End If
                Next

                Dim validateMessage As String = ""
                ' The first row that fails the dimension check shows the message and exits the
                ' whole handler. Rows already processed stay updated, and the grid is not reloaded
                ' or locked.
                If ValidateDimension(row, gvList, validateMessage) = False Then
                    ShowPopupMessage(validateMessage, "No Entry")
                    Exit Sub
                End If

                ' A positive bomID with class "FG" marks a finished-good header line. Every other
                ' row falls through to the plain-line branch below.
                If CDbl(bomID.Text) > 0 And UCase(bomClass.Text) = "FG" Then
                    ' For finished goods, quantity and items-per-unit must both parse before
                    ' anything is written. Otherwise CDbl would throw further down.
                    If IsNumeric(itemQty.Text) = False Then
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(partNum, "'", ""), "Invalid quantity")
                        Exit Sub
                    End If
                    If IsNumeric(itemQty.Text) = False Then
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(partNum, "'", ""), "Invalid quantity")
                        Exit Sub
                    End If
                    If IsNumeric(itemsPerUnit_text.Text) = False Then
                        ShowPopupMessage("You have entered an invalid items per unit for item code " & Replace(partNum, "'", ""), "Invalid quantity")
                        Exit Sub
                    End If
                    ' Any non-negative quantity satisfies the final term. So for a numeric FG
                    ' quantity the update runs even when nothing was changed.
                    If itemQty.Text <> itemQtyOriginal.Text Or reason.SelectedValue <> reasonO.Text Or OcrCode.Text <> OcrCodeO.Text Or OcrCode2.Text <> OcrCode2O.Text Or OcrCode3.Text <> OcrCode3O.Text Or OcrCode4.Text <> OcrCode4O.Text Or OcrCode5.Text <> OcrCode5O.Text Or CDbl(itemQty.Text) >= 0 Then
                        Dim OldItems As New DataTable
                        Dim unitprice As Double = 0
                        Dim exchangeRate As Double = 1
                        Dim forPurchaseQty As Double = 1
                        Dim UoMCode As String = ""
                        Dim inventoryUoM As String = ""
                        Dim discount As Double = 0
                        Dim taxCode As String = ""
                        Dim taxType As String = ""
                        Dim taxRate As Double = 0
                        Dim taxAmount As Double = 0
                        Dim currency As String = "PHP"
                        Dim lineTotalLocal As Double = 0
                        Dim lineTotalForeign As Double = 0
                        Dim gvTotal As Double = 0
                        ' The stored line supplies price, rate, currency, discount percent and tax
                        ' code. If no row matches, the defaults above stay in effect: price 0,
                        ' rate 1, currency "PHP".
                        strSQL = "Select * from returnl where dellID = '" & dellID1 & "'"
                        OldItems = qr.GetSQLQuery(strSQL, Session("dbName"))
                        ' Should several rows match, the last one read wins. In this branch
                        ' forPurchaseQty comes from the grid's items-per-unit box, not from the
                        ' stored row.
                        For Each o In OldItems.Rows
                            unitprice = o("unitPrice")
                            exchangeRate = o("exchangeRate")
                            forPurchaseQty = CDbl(itemsPerUnit_text.Text)
                            UoMCode = o("UoMCode")
                            inventoryUoM = o("inventoryUOM")
                            discount = o("discount")
                            taxCode = o("taxCode")
                            currency = o("currencyCode")
                        Next

                        Dim taxDetails As New DataTable
                        ' IFNULL guarantees a rate column. An unknown tax code returns no row, so
                        ' taxRate stays 0 and no tax is charged.
                        strSQL = "select  ifnull(t.name,'') as taxName, " _
                             & "         ifnull(t.rate,'0') as rate " _
                             & "From TaxGroup t where t.code = '" & Replace(Trim(taxCode), "'", "''") & "' "
                        taxDetails = qr.GetSQLQuery(strSQL, Session("dbName"))
                        For Each o2 In taxDetails.Rows
                            taxRate = o2("rate")
                        Next

                        ' A blank tax code is typed "E". Tax is only computed for type "L", which
                        ' needs a non-blank code and a positive rate.
                        If Trim(taxCode) = "" Then
                            taxType = "E"
                        Else
                            taxType = "L"
                        End If

                        ' Service documents carry no unit of measure, and their items-per-unit is
                        ' forced to 1.
                        If cboDocType.SelectedValue = "Service" Then
                            UoMCode = ""
                            inventoryUoM = ""
                            forPurchaseQty = 1
                        Else
                            ' When the original UoM label is "-1", the typed UoM is used.
                            ' Otherwise the dropdown value is cut at the first "<", so "BOX<12"
                            ' yields "BOX".
                            If gvUOMO.Text = "-1" Then
                                inventoryUoM = Trim(gvUOMTEXT.Text)
                            Else
                                Dim uom As String() = gvUoM.SelectedValue.Split("<")
                                inventoryUoM = uom(0)
                            End If
                            ' In the FG branch both UoM columns take the same value. The plain
                            ' branch below changes only UoMCode.
                            UoMCode = inventoryUoM
                            forPurchaseQty = CDbl(itemsPerUnit_text.Text)
                        End If
                        ' The stored discount is a percentage and is converted to an amount. With
                        ' unitprice 100, qty 3 and discount 10, the amount is 100 × 3 × 0.10 = 30.
                        discount = unitprice * CDbl(itemQty.Text) * (discount / 100)
                        ' Continuing the example with rate 12, tax = (300 − 30) × 0.12 = 32.4.
                        If taxRate > 0 And taxType = "L" Then
                            taxAmount = ((unitprice * CDbl(itemQty.Text)) - discount) * (taxRate / 100)
                        Else
                            taxAmount = 0
                        End If

                        ' The line total is net of discount plus tax. In the example that is 270 +
                        ' 32.4 = 302.4.
                        lineTotalLocal = ((unitprice * CDbl(itemQty.Text)) - discount) + taxAmount
                        ' The foreign total is the local total multiplied by the exchange rate.
                        ' With a rate of 2, 302.4 becomes 604.8.
                        lineTotalForeign = lineTotalLocal * exchangeRate

                        ' The discount column is written from the page-level txtDiscount box, not
                        ' from the computed discount amount. uDef is inserted just before
                        ' lineTotalLocal and relies on its trailing comma.
                        strSQL = "Update returnl set " _
                                & "  unitprice = '" & unitprice & "',  " _
                                & "  currencyCode  = '" & currency & "',  " _
                                & "  exchangeRate = '" & exchangeRate & "',  " _
                                & "  qty = '" & (CDbl(itemQty.Text)) & "',  " _
                                & "  UoMCode = '" & Replace(UoMCode, "'", "''") & "',  " _
                                & "  discount = '" & CDbl(txtDiscount.Text) & "',  " _
                                & "  inventoryUOM = '" & Replace(inventoryUoM, "'", "''") & "',  " _
                                & "  ItemsPerUnit = '" & forPurchaseQty & "',  " _
                                & "  taxCode = '" & taxCode & "',  " _
                                & "  wrhse = '" & Replace(warehouse.SelectedValue, "'", "''") & "',  " _
                                & "  taxAmount = '" & taxAmount & "', " _
                                & uDef & " " _
                                & "  lineTotalLocal = '" & lineTotalLocal & "',  " _
                                & "  lineTotalForeign = '" & lineTotalForeign & "',  " _
                                & "  returnReason = '" & Trim(Replace(reason.SelectedValue, "'", "''")) & "',  " _
                                & "  ocrCode = '" & Trim(Replace(OcrCode.Text, "'", "''")) & "',  " _
                                & " ocrCode2 = '" & Trim(Replace(OcrCode2.Text, "'", "''")) & "',  " _
                                & " ocrCode3 = '" & Trim(Replace(OcrCode3.Text, "'", "''")) & "',  " _
                                & " ocrCode4 = '" & Trim(Replace(OcrCode4.Text, "'", "''")) & "',  " _
                                & " ocrCode5 = '" & Trim(Replace(OcrCode5.Text, "'", "''")) & "' " _
                                & "where dellID='" & dellID1 & "' "
                        ' This line's update runs before the raw-material rows are rescaled, and
                        ' each statement is executed on its own.
                        qr.RunSQL(strSQL, Session("dbName"))

                        ' Raw-material lines of the same BOM are rescaled to FG qty × the per-unit
                        ' qty from bomrawmaterials. For example, FG qty 2 and b.qty 5 give 10.
                        ' Only open lines (empty transno) for the current branch and user are
                        ' affected.
                        strSQL = "Update returnl ln " _
                                & "JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode  " _
                                & "set   ln.qty = (" & (CDbl(itemQty.Text)) & " * b.qty) " _
                                & "where ln.transno=''        and ln.brcode='" & Session("brcode") & "' " _
                                & "       and ln.usercd='" & Session("usercd") & "' " _
                                & "       and ln.bomID='" & bomID.Text & "' " _
                                & "       and ln.bomClass='RM' "
                        qr.RunSQL(strSQL, Session("dbName"))
                    End If
                Else
                    ' Plain and raw-material lines are only rewritten when quantity, reason or any
                    ' of the five ocrCode values differ from their original labels. Changes to
                    ' warehouse, UoM or custom fields alone do not trigger an update here.
                    If itemQty.Text <> itemQtyOriginal.Text Or reason.SelectedValue <> reasonO.Text Or OcrCode.Text <> OcrCodeO.Text Or OcrCode2.Text <> OcrCode2O.Text Or OcrCode3.Text <> OcrCode3O.Text Or OcrCode4.Text <> OcrCode4O.Text Or OcrCode5.Text <> OcrCode5O.Text Then
                        ' Only the quantity is checked here. itemsPerUnit_text is still parsed
                        ' with CDbl later for non-service documents.
                        If IsNumeric(itemQty.Text) = False Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(partNum, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        Dim OldItems As New DataTable
                        Dim unitprice As Double = 0
                        Dim exchangeRate As Double = 1
                        Dim forPurchaseQty As Double = 1
                        Dim UoMCode As String = ""
                        Dim inventoryUoM As String = ""
                        Dim discount As Double = 0
                        Dim taxCode As String = ""
                        Dim taxType As String = ""
                        Dim taxRate As Double = 0
                        Dim taxAmount As Double = 0
                        Dim currency As String = "PHP"
                        Dim lineTotalLocal As Double = 0
                        Dim lineTotalForeign As Double = 0
                        Dim gvTotal As Double = 0
                        ' The same reload and tax lookup as the FG branch follow. Default values
                        ' apply when the line or tax code is not found.
                        strSQL = "Select * from returnl where dellID = '" & dellID1 & "'"
                        OldItems = qr.GetSQLQuery(strSQL, Session("dbName"))
                        For Each o In OldItems.Rows
                            unitprice = o("unitPrice")
                            exchangeRate = o("exchangeRate")
                            ' The stored items-per-unit is kept only for Service documents,
                            ' because the branch below overwrites it with the grid value
                            ' otherwise.
                            forPurchaseQty = o("ItemsPerUnit")
                            UoMCode = o("UoMCode")
                            inventoryUoM = o("inventoryUOM")
                            discount = o("discount")
                            taxCode = o("taxCode")
                            currency = o("currencyCode")
                        Next

                        Dim taxDetails As New DataTable
                        strSQL = "select  ifnull(t.name,'') as taxName, " _
                              & "         ifnull(t.rate,'0') as rate " _
                              & "From TaxGroup t where t.code = '" & Replace(Trim(taxCode), "'", "''") & "' "
                        taxDetails = qr.GetSQLQuery(strSQL, Session("dbName"))
                        For Each o2 In taxDetails.Rows
                            taxRate = o2("rate")
                        Next

                        If Trim(taxCode) = "" Then
                            taxType = "E"
                        Else
                            taxType = "L"
                        End If

                        ' inventoryUOM keeps the stored value here. Only UoMCode takes the edited
                        ' UoM, unlike the FG branch, which sets both.
                        If cboDocType.SelectedValue = "Service" Then
                            UoMCode = ""
                            inventoryUoM = ""
                            forPurchaseQty = 1
                        Else
                            ' The same "-1" rule and "<" split as the FG branch decide where the
                            ' UoM text comes from.
                            If gvUOMO.Text = "-1" Then
                                UoMCode = Trim(gvUOMTEXT.Text)
                            Else
                                Dim uom As String() = gvUoM.SelectedValue.Split("<")
                                UoMCode = uom(0)
                            End If
                            forPurchaseQty = CDbl(itemsPerUnit_text.Text)
                        End If

                        ' This uses the same percent-to-amount discount and tax arithmetic as the
                        ' FG branch. The worked example above applies unchanged.
                        discount = unitprice * CDbl(itemQty.Text) * (discount / 100)
                        If taxRate > 0 And taxType = "L" Then
                            taxAmount = ((unitprice * CDbl(itemQty.Text)) - discount) * (taxRate / 100)
                        Else
                            taxAmount = 0
                        End If

                        lineTotalLocal = ((unitprice * CDbl(itemQty.Text)) - discount) + taxAmount
                        lineTotalForeign = lineTotalLocal * exchangeRate

                        ' This statement matches the FG branch except that uDef comes right after
                        ' the discount column. No raw-material rescale follows for these rows.
                        strSQL = "Update returnl set " _
                                & "  unitprice = '" & unitprice & "',  " _
                                & "  currencyCode  = '" & currency & "',  " _
                                & "  exchangeRate = '" & exchangeRate & "',  " _
                                & "  qty = '" & (CDbl(itemQty.Text)) & "',  " _
                                & "  UoMCode = '" & Replace(UoMCode, "'", "''") & "',  " _
                                & "  discount = '" & CDbl(txtDiscount.Text) & "', " _
                                & uDef & " " _
                                & "  inventoryUOM = '" & Replace(inventoryUoM, "'", "''") & "',  " _
                                & "  ItemsPerUnit = '" & forPurchaseQty & "',  " _
                                & "  taxCode = '" & taxCode & "',  " _
                                & "  wrhse = '" & Replace(warehouse.SelectedValue, "'", "''") & "',  " _
                                & "  taxAmount = '" & taxAmount & "',  " _
                                & "  lineTotalLocal = '" & lineTotalLocal & "',  " _
                                & "  lineTotalForeign = '" & lineTotalForeign & "',  " _
                                & "  returnReason = '" & Trim(Replace(reason.SelectedValue, "'", "''")) & "',  " _
                                & "  ocrCode = '" & Trim(Replace(OcrCode.Text, "'", "''")) & "',  " _
                                & " ocrCode2 = '" & Trim(Replace(OcrCode2.Text, "'", "''")) & "',  " _
                                & " ocrCode3 = '" & Trim(Replace(OcrCode3.Text, "'", "''")) & "',  " _
                                & " ocrCode4 = '" & Trim(Replace(OcrCode4.Text, "'", "''")) & "',  " _
                                & " ocrCode5 = '" & Trim(Replace(OcrCode5.Text, "'", "''")) & "' " _
                                & "where dellID='" & dellID1 & "' "
                        qr.RunSQL(strSQL, Session("dbName"))
                    End If
                End If
            End If
        Next

        ' The rows are reloaded from the database so the grid shows the recomputed totals and
        ' rescaled raw-material quantities.
        PopulateItems()
        ' The grid is locked again, and the buttons are swapped so that editing has to be reopened
        ' through btnEditList.
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
    End Sub
End Class
