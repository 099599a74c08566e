Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web.Script
Imports System.Web.Script.Serialization

Partial Class ARDownpaymentInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Saves the in-grid edits of this user's down-payment invoice lines and then rebuilds the
    ''' customer's automatic discount lines. The steps run in a fixed order. First it reads the
    ''' customer's discount setup and deletes the previous discount lines. Next it recomputes and
    ''' updates each edited item line. It then re-reads the stored lines to total each discount
    ''' tier, inserts one negative line per named tier, and refreshes and locks the grid. A failed
    ''' check shows a popup and exits; statements already run in this call are not undone here.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim sSQL As String = ""
        Dim gcon As New BasePage
        ' Reset so that it stays 0 when no line reaches the tax-group lookup. Otherwise it ends up
        ' holding the rate of the last line processed in the grid loop.
        Session("taxrate") = 0
        Dim rCardCode As String = txtCustomerCode.Text
        ' Eight discount names come from BPGroup1..BPGroup8. Each name is matched against
        ' item.itmnme to find the item code used for that tier's discount line. Only the first
        ' four tiers carry a percentage.
        Dim Disc1_Desc As String = ""
        Dim Disc2_Desc As String = ""
        Dim Disc3_Desc As String = ""
        Dim Disc4_Desc As String = ""
        Dim Disc5_Desc As String = ""
        Dim Disc6_Desc As String = ""
        Dim Disc7_Desc As String = ""
        Dim Disc8_Desc As String = ""
        ' The four tier percentages, read from U_Disc1..U_Disc4. They are divided by 100 when
        ' applied, so 10 means 10%.
        Dim Disc1_Value As Double = 0
        Dim Disc2_Value As Double = 0
        Dim Disc3_Value As Double = 0
        Dim Disc4_Value As Double = 0
        ' Bases for the four percentages, read from U_Discbase1..U_Discbase4. Disc5_Base goes with
        ' Disc1_Value, Disc6_Base with Disc2_Value, Disc7_Base with Disc3_Value and Disc8_Base
        ' with Disc4_Value. The value is compared upper-cased and trimmed against "GROSS" and
        ' "NET".
        Dim Disc5_Base As String = ""
        Dim Disc6_Base As String = ""
        Dim Disc7_Base As String = ""
        Dim Disc8_Base As String = ""
        Dim hdTable As New DataTable
        ' Per-tier discount totals summed over all positive-quantity lines. The suffix is two
        ' higher than the tier: RowTotalDiscValue3 feeds the Disc1_Desc line and
        ' RowTotalDiscValue10 feeds the Disc8_Desc line.
        Dim RowTotalDiscValue3 As Double = 0
        Dim RowTotalDiscValue4 As Double = 0
        Dim RowTotalDiscValue5 As Double = 0
        Dim RowTotalDiscValue6 As Double = 0
        Dim RowTotalDiscValue7 As Double = 0
        Dim RowTotalDiscValue8 As Double = 0
        Dim RowTotalDiscValue9 As Double = 0
        Dim RowTotalDiscValue10 As Double = 0
        ' Copied from the customer row into the ocrCode, ocrCode2 and ocrCode3 columns of every
        ' inserted discount line, in that order: cost center, brand, then sales employee code.
        Dim dim_cost_center As String = ""
        Dim dim_salesEmpCode As String = ""
        Dim dim_brand As String = ""
        ' These three keep their initial values throughout this handler. So each insert writes an
        ' empty taxCode, and each IIf below takes its first branch: lineTotalLocal gets the
        ' negated tier total and taxAmount gets 0.
        Dim taxOption As String = ""
        Dim percentdiscount As Double = 0
        Dim wTaxRate As String = "E"

        ' Reads the customer's discount setup by code. The sales employee code comes from a
        ' subquery joining salesemp to customer on slpcode, with an empty string when none exists.
        ' u_brand is always the literal 'ALL'. The subquery trims txtCustomerCode.Text, while the
        ' outer filter uses rCardCode untrimmed.
        sSQL = "SELECT c.BPGroup1, " & _
                "       c.BPGroup2, " & _
                "       c.BPGroup3, " & _
                "       c.BPGroup4, " & _
                "       c.BPGroup5, " & _
                "       c.BPGroup6, " & _
                "       c.BPGroup7, " & _
                "       c.BPGroup8, " & _
                "       c.U_Disc1, " & _
                "       c.U_Disc2, " & _
                "       c.U_Disc3, " & _
                "       c.U_Disc4, " & _
                "       c.U_Discbase1, " & _
                "       c.U_Discbase2, " & _
                "       c.U_Discbase3, " & _
                "       c.U_Discbase4, " & _
                "       c.u_cost_center, " & _
                "       c.ECVatGroup, " & _
                "        ifnull((select rate from taxgroup where code=c.ECVatGroup) ,0) as taxrate, " & _
                "       IFNULL((select s.U_SalesEmpCode from salesemp s join customer ct on ct.slpcode=s.sempcd where ct.code = '" & SqlText(Trim(txtCustomerCode.Text)) & "'),'') as U_SalesEmpCode, " & _
                "       'ALL' as u_brand From customer c Where c.code = '" & SqlText(rCardCode) & "'"
        ' When no customer row matches, the loop below never runs. All names stay empty and all
        ' percentages stay 0, so no discount lines are deleted or inserted later in this handler.
        hdTable = gcon.GetSQLQuery(sSQL, Session("dbName"))

        ' Only the first returned row is used; Exit For stops after copying it.
        For Each hdRow In hdTable.Rows
            Disc1_Desc = hdRow.Item("BPGroup1")
            Disc2_Desc = hdRow.Item("BPGroup2")
            Disc3_Desc = hdRow.Item("BPGroup3")
            Disc4_Desc = hdRow.Item("BPGroup4")
            Disc5_Desc = hdRow.Item("BPGroup5")
            Disc6_Desc = hdRow.Item("BPGroup6")
            Disc7_Desc = hdRow.Item("BPGroup7")
            Disc8_Desc = hdRow.Item("BPGroup8")
            Disc1_Value = hdRow.Item("U_Disc1")
            Disc2_Value = hdRow.Item("U_Disc2")
            Disc3_Value = hdRow.Item("U_Disc3")
            Disc4_Value = hdRow.Item("U_Disc4")
            Disc5_Base = hdRow.Item("U_Discbase1")
            Disc6_Base = hdRow.Item("U_Discbase2")
            Disc7_Base = hdRow.Item("U_Discbase3")
            Disc8_Base = hdRow.Item("U_Discbase4")
            dim_cost_center = hdRow.Item("u_cost_center")
            dim_salesEmpCode = hdRow.Item("U_SalesEmpCode")
            dim_brand = hdRow.Item("u_brand")
            Exit For
        Next
        ' Each named tier first deletes its previous draft discount line. A draft line has an
        ' empty transNo, this session's brCode and usercd, and an itemcd equal to the
        ' earliest-added item carrying that name. Deleting before the inserts at the end keeps
        ' repeated clicks from stacking a second discount line for the same tier.
        If Trim(Disc1_Desc) <> "" Then
            sSQL = "Delete from ardownpaymentinvoicel Where transNo='' " & _
    "       and brCode = '" & Session("brcode") & "'" & _
    "       and usercd = '" & Session("usercd") & "'" & _
    "       and itemcd = (select itmcode from item where itmnme = '" & Replace(Disc1_Desc, "'", "''") & "' order by dtadded limit 1) "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If
        ' Same delete for the second tier's name. Tiers with a blank name are skipped, so any line
        ' left from an earlier configuration with that name is not removed.
        If Trim(Disc2_Desc) <> "" Then
            sSQL = "Delete from ardownpaymentinvoicel Where transNo='' " & _
    "       and brCode = '" & Session("brcode") & "'" & _
    "       and usercd = '" & Session("usercd") & "'" & _
    "       and itemcd = (select itmcode from item where itmnme = '" & Replace(Disc2_Desc, "'", "''") & "' order by dtadded limit 1) "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If
        If Trim(Disc3_Desc) <> "" Then
            sSQL = "Delete from ardownpaymentinvoicel Where transNo='' " & _
    "       and brCode = '" & Session("brcode") & "'" & _
    "       and usercd = '" & Session("usercd") & "'" & _
    "       and itemcd = (select itmcode from item where itmnme = '" & Replace(Disc3_Desc, "'", "''") & "' order by dtadded limit 1) "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If
        If Trim(Disc4_Desc) <> "" Then
            sSQL = "Delete from ardownpaymentinvoicel Where transNo='' " & _
    "       and brCode = '" & Session("brcode") & "'" & _
    "       and usercd = '" & Session("usercd") & "'" & _
    "       and itemcd = (select itmcode from item where itmnme = '" & Replace(Disc4_Desc, "'", "''") & "' order by dtadded limit 1) "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If
        ' Tiers five to eight have names but no percentages of their own. Their lines are still
        ' deleted and re-inserted, carrying totals only through the fall-through described in the
        ' discount loop below.
        If Trim(Disc5_Desc) <> "" Then
            sSQL = "Delete from ardownpaymentinvoicel Where transNo='' " & _
    "       and brCode = '" & Session("brcode") & "'" & _
    "       and usercd = '" & Session("usercd") & "'" & _
    "       and itemcd = (select itmcode from item where itmnme = '" & Replace(Disc5_Desc, "'", "''") & "' order by dtadded limit 1) "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If
        If Trim(Disc6_Desc) <> "" Then
            sSQL = "Delete from ardownpaymentinvoicel Where transNo='' " & _
    "       and brCode = '" & Session("brcode") & "'" & _
    "       and usercd = '" & Session("usercd") & "'" & _
    "       and itemcd = (select itmcode from item where itmnme = '" & Replace(Disc6_Desc, "'", "''") & "' order by dtadded limit 1) "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If
        If Trim(Disc7_Desc) <> "" Then
            sSQL = "Delete from ardownpaymentinvoicel Where transNo='' " & _
    "       and brCode = '" & Session("brcode") & "'" & _
    "       and usercd = '" & Session("usercd") & "'" & _
    "       and itemcd = (select itmcode from item where itmnme = '" & Replace(Disc7_Desc, "'", "''") & "' order by dtadded limit 1) "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If
        If Trim(Disc8_Desc) <> "" Then
            sSQL = "Delete from ardownpaymentinvoicel Where transNo='' " & _
    "       and brCode = '" & Session("brcode") & "'" & _
    "       and usercd = '" & Session("usercd") & "'" & _
    "       and itemcd = (select itmcode from item where itmnme = '" & Replace(Disc8_Desc, "'", "''") & "' order by dtadded limit 1) "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If

        ' Walks every row of gvList. Edits are read from the template controls, compared with the
        ' labels that hold the stored values, and written back to ardownpaymentinvoicel keyed by
        ' the line's invlID.
        For Each gvrow As GridViewRow In gvList.Rows
            ' Header, footer and pager rows are skipped; only data rows carry line controls.
            If gvrow.RowType = DataControlRowType.DataRow Then
                ' The item code in cell 1 is used only inside validation messages, with
                ' apostrophes removed.
                Dim itemCode As String = gvrow.Cells(1).Text
                Dim txtUnitPrice As TextBox = TryCast(gvrow.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblUnitPrice As Label = TryCast(gvrow.Cells(0).FindControl("lblUnitPrice"), Label)
                Dim txtItemQty As TextBox = TryCast(gvrow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemQty As Label = TryCast(gvrow.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblBomClass As Label = TryCast(gvrow.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(gvrow.Cells(0).FindControl("lblBomID"), Label)
                Dim cboGvTaxCode As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim lblTaxCode As Label = TryCast(gvrow.Cells(0).FindControl("lblTaxCode"), Label)
                Dim cboGvWarehouse As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim lblWrhse As Label = TryCast(gvrow.Cells(0).FindControl("lblWrhse"), Label)
                Dim txtDiscount As TextBox = TryCast(gvrow.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim lblDiscount As Label = TryCast(gvrow.Cells(0).FindControl("lblDiscount"), Label)
                Dim txtDiscountAmount As TextBox = TryCast(gvrow.Cells(0).FindControl("txtDiscountAmount"), TextBox)
                Dim lblDiscountAmount As Label = TryCast(gvrow.Cells(0).FindControl("lblDiscountAmount"), Label)
                ' lblID, found through cell 15, holds the invlID of the stored line. It keys both
                ' the UOM lookup and the UPDATE for this row.
                Dim lblID As Label = TryCast(gvrow.Cells(15).FindControl("lblID"), Label)
                Dim pBillItemID As String = lblID.Text
                Dim txtOcrCode As TextBox = TryCast(gvrow.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(gvrow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(gvrow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(gvrow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(gvrow.Cells(0).FindControl("txtOcrCode5"), TextBox)
                Dim lblOcrCode As Label = TryCast(gvrow.Cells(0).FindControl("lblOcrCode"), Label)
                Dim lblOcrCode2 As Label = TryCast(gvrow.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim lblOcrCode3 As Label = TryCast(gvrow.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim lblOcrCode4 As Label = TryCast(gvrow.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim lblOcrCode5 As Label = TryCast(gvrow.Cells(0).FindControl("lblOcrCode5"), Label)
                Dim cboGvVatInclusive As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboVATInc"), DropDownList)
                Dim lblGvVatInc As Label = TryCast(gvrow.Cells(0).FindControl("lblVATInc"), Label)
                Dim cboGvWtax As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboGvWtax"), DropDownList)
                Dim lblGvWtax As Label = TryCast(gvrow.Cells(0).FindControl("lblGvWtax"), Label)
                ' Collects assignments for the user-defined line columns. Each entry ends in a
                ' comma, for example "U_Color = 'Red',". The whole string is spliced into the
                ' UPDATE between taxCode and taxAmount, so that trailing comma is what joins it to
                ' the next column.
                Dim sUpdateCols As String = ""
                Dim hdCfTable As New DataTable
                ' The custom-field definitions are fetched again for each grid row. Each
                ' definition row supplies dataType, validationType, aliasID and descr.
                hdCfTable = CustomFields(g_TableNameLine)
                For Each hdCfRow In hdCfTable.Rows
                    ' Alphanumeric fields are written as quoted text. Validation type "N" reads a
                    ' textbox named txtU_<alias>, and "V" reads the selected value of a dropdown
                    ' named cboU_<alias>. Any other validation type adds nothing for that field.
                    If hdCfRow.Item("dataType") = "A" Then
                        Select Case hdCfRow.Item("validationType")
                            Case "N"
                                Dim txt As TextBox = TryCast(gvrow.Cells(0).FindControl("txtU_" & hdCfRow.Item("aliasID")), TextBox)
                                If Trim(sUpdateCols) = "" Then
                                    ' The text value is escaped with SqlText and then trimmed
                                    ' before it is quoted into the assignment.
                                    sUpdateCols = "U_" & hdCfRow.Item("aliasID") & " = '" & Trim(SqlText(txt.Text)) & "',"
                                Else
                                    sUpdateCols = sUpdateCols & "U_" & hdCfRow.Item("aliasID") & " = '" & Trim(SqlText(txt.Text)) & "',"
                                End If
                                Exit Select
                            Case "V"
                                Dim ddl As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboU_" & hdCfRow.Item("aliasID")), DropDownList)
                                If Trim(sUpdateCols) = "" Then
                                    ' Dropdown values only have single quotes doubled; backslashes
                                    ' are left as they are.
                                    sUpdateCols = "U_" & hdCfRow.Item("aliasID") & " = '" & Trim(Replace(ddl.SelectedValue, "'", "''")) & "',"
                                Else
                                    sUpdateCols = sUpdateCols & "U_" & hdCfRow.Item("aliasID") & " = '" & Trim(Replace(ddl.SelectedValue, "'", "''")) & "',"
                                End If
                                Exit Select
                        End Select
                    ElseIf hdCfRow.Item("dataType") = "N" Then
                        ' Numeric fields are checked with IsNumeric and written through CDbl. A
                        ' non-numeric entry shows a popup, but processing continues. That field is
                        ' then left out of the UPDATE, so its stored value is unchanged.
                        Select Case hdCfRow.Item("validationType")
                            Case "N"
                                Dim txt As TextBox = TryCast(gvrow.Cells(0).FindControl("txtU_" & hdCfRow.Item("aliasID")), TextBox)
                                If IsNumeric(txt.Text) Then
                                    If Trim(sUpdateCols) = "" Then
                                        sUpdateCols = "U_" & hdCfRow.Item("aliasID") & " = '" & CDbl(txt.Text) & "',"
                                    Else
                                        sUpdateCols = sUpdateCols & "U_" & hdCfRow.Item("aliasID") & " = '" & CDbl(txt.Text) & "',"
                                    End If
                                Else
                                    ' The field's descr is shown with apostrophes removed. The
                                    ' loop moves on to the next field rather than exiting.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(hdCfRow.Item("descr"), "'", ""), "Invalid entry")
                                End If
                                Exit Select
                            Case "V"
                                Dim ddl As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboU_" & hdCfRow.Item("aliasID")), DropDownList)
                                If IsNumeric(ddl.SelectedValue) Then
                                    If Trim(sUpdateCols) = "" Then
                                        ' This branch appends ", " with a trailing space. The
                                        ' joined SQL is equivalent either way.
                                        sUpdateCols = "U_" & hdCfRow.Item("aliasID") & " = '" & CDbl(ddl.SelectedValue) & "', "
                                    Else
                                        sUpdateCols = sUpdateCols & "U_" & hdCfRow.Item("aliasID") & " = '" & CDbl(ddl.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(hdCfRow.Item("descr"), "'", ""), "Invalid entry")
                                End If
                                Exit Select
                        End Select
                    End If
                Next

                ' The quantity is checked first. A non-numeric quantity stops the whole handler at
                ' this row. Rows before it are already updated, the discount lines deleted above
                ' are not re-inserted, and the grid is not refreshed or locked.
                If Not IsNumeric(txtItemQty.Text) Then
                    ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemCode, "'", ""), "Invalid quantity")
                    Exit Sub
                Else
                    ' A quantity of zero or below is skipped without any message, so that line
                    ' keeps its stored values. This also excludes the discount lines, which carry
                    ' qty -1.
                    If CDbl(txtItemQty.Text) > 0 Then
                        ' The discount amount must be numeric because it is concatenated unquoted
                        ' into discountAmount in both UPDATE statements.
                        If Not IsNumeric(txtDiscountAmount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount Amount for item code " & Replace(itemCode, "'", ""), "Invalid Discount Amount")
                            Exit Sub
                        End If
                        ' A finished-good BOM parent (bomID above zero and class "FG") gets its
                        ' own update plus a rescale of its raw-material lines. Every other line
                        ' takes the Else branch, which only updates the line itself. lblBomID must
                        ' hold a number for CDbl; the grid query supplies '0' when bomID is null.
                        If (CDbl(lblBomID.Text) > 0) And (UCase(lblBomClass.Text) = "FG") Then
                            If Not IsNumeric(txtItemQty.Text) Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemCode, "'", ""), "Invalid quantity")
                                Exit Sub
                            End If
                            ' The unit price and discount percentage are checked here before the
                            ' change test. A failure exits the same way as a bad quantity.
                            If Not IsNumeric(txtUnitPrice.Text) Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemCode, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If
                            If Not IsNumeric(txtDiscount.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemCode, "'", ""), "Invalid Discount %")
                                Exit Sub
                            End If
                            ' The textboxes and dropdowns are compared with labels carrying the
                            ' stored values. Because this point is reached only when the quantity
                            ' is above zero, the final term holds for every such row, so each
                            ' positive-quantity FG line is rewritten. VB's Or evaluates every
                            ' comparison, so all these controls must exist in the row.
                            If txtItemQty.Text <> lblItemQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text Or txtDiscount.Text <> lblDiscount.Text Or cboGvTaxCode.SelectedValue <> lblTaxCode.Text Or txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Or cboGvWarehouse.SelectedValue <> lblWrhse.Text Or txtItemQty.Text > 0 Then
                                If Not IsNumeric(txtItemQty.Text) Then
                                    ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemCode, "'", ""), "Invalid quantity")
                                    Exit Sub
                                End If
                                If Not IsNumeric(txtUnitPrice.Text) Then
                                    ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemCode, "'", ""), "Invalid unit price")
                                    Exit Sub
                                End If
                                If Not IsNumeric(txtDiscount.Text) Then
                                    ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemCode, "'", ""), "Invalid Discount %")
                                    Exit Sub
                                End If
                                Dim dUnitPrice As Double = 0
                                ' For PHP the entered price is used as is. For other currencies
                                ' the exchange rate is normalised first. A non-numeric or zero
                                ' rate is replaced by "1" and written back to txtExchangeRate, so
                                ' every later CDbl of that textbox in this click also sees 1.
                                ' Example: price 50 at rate 56 gives 2800.
                                If cboCurrency.SelectedValue = "PHP" Then
                                    dUnitPrice = CDbl(txtUnitPrice.Text)
                                Else
                                    If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = "1"
                                    If CDbl(txtExchangeRate.Text) = 0 Then txtExchangeRate.Text = "1"
                                    dUnitPrice = CDbl(txtUnitPrice.Text) * CDbl(txtExchangeRate.Text)
                                End If
                                ' These defaults are kept when a lookup returns no row:
                                ' ItemsPerUnit 1, empty UOM codes, empty tax code and zero rates.
                                ' currencyCode is always written as "PHP", while lineCurrency
                                ' takes the header currency.
                                Dim dExRate As Double = 1
                                Dim sUOMCode As String = ""
                                Dim sInvUOMCode As String = ""
                                Dim dDiscPrcnt As Double = 0
                                Dim sDisType As String = ""
                                Dim sTaxCode As String = ""
                                Dim dTaxRate As Double = 0
                                Dim dTaxAmnt As Double = 0
                                Dim sCurrency As String = "PHP"
                                Dim dLineTotLocal As Double = 0
                                Dim dLineTotFrgn As Double = 0
                                Dim sWTaxCode As String = ""
                                Dim dWTaxAmnt As Double = 0

                                Dim dtTaxI As New DataTable
                                ' One query returns the tax group's rate together with the
                                ' customer's withholding code. When the selected tax code is empty
                                ' or unknown, no row comes back. sDisType then stays "", the rate
                                ' stays 0 and sWTaxCode stays "", so the withholding lookup below
                                ' searches for an empty code.
                                sSQL = "select  ifnull(t.name,'') as taxName, " & _
                         "         ifnull((SELECT wTCode from customer where code='" & SqlText(txtCustomerCode.Text) & "'),'') as wTCode, " & _
                         "         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & Replace(Trim(cboGvTaxCode.SelectedValue), "'", "''") & "' "
                                dtTaxI = gcon.GetSQLQuery(sSQL, Session("dbName"))

                                ' Only a matching tax-group row sets sDisType. Session("taxrate")
                                ' is overwritten here for each line, so after the loop it holds
                                ' the rate of the last line processed.
                                For Each dtTRow In dtTaxI.Rows
                                    sDisType = cboGvTaxCode.SelectedValue
                                    dTaxRate = dtTRow.Item("rate")
                                    sWTaxCode = dtTRow.Item("wTCode")
                                    Session("taxrate") = dTaxRate
                                Next

                                ' "L" marks a line whose tax group was found, and "E" one whose
                                ' tax group was not. VAT is computed only for "L" with a rate
                                ' above zero, so a found group with rate 0 also yields no tax.
                                If Trim(sDisType) = "" Then
                                    sTaxCode = "E"
                                Else
                                    sTaxCode = "L"
                                End If

                                ' Service documents store no UOM and one item per unit. Item
                                ' documents re-read the line's current UOM codes and ItemsPerUnit
                                ' by invlID, then write them back upper-cased and trimmed. UOMs
                                ' are not editable in this grid.
                                If cboDocType.SelectedValue = "Service" Then
                                    sUOMCode = ""
                                    sInvUOMCode = ""
                                    dExRate = 1
                                Else
                                    Dim dtUOM As New DataTable
                                    sSQL = " Select i.UomCode, " & _
                                           "         i.inventoryUoM, " & _
                                           "         i.itemsperunit " & _
                                           " From ardownpaymentinvoicel i " & _
                                           " where i.invlID='" & SqlText(pBillItemID) & "' "
                                    dtUOM = gcon.GetSQLQuery(sSQL, Session("dbName"))
                                    For Each dtURow In dtUOM.Rows
                                        sUOMCode = Trim(UCase(dtURow.Item("UomCode")))
                                        sInvUOMCode = Trim(UCase(dtURow.Item("inventoryUoM")))
                                        dExRate = dtURow.Item("itemsperunit")
                                    Next
                                End If
                                ' Despite the name, this is an amount, not a percentage: price ×
                                ' quantity × discount%/100. Example: price 100, quantity 2 and 10%
                                ' give 20, leaving a net of 180.
                                dDiscPrcnt = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) * (CDbl(txtDiscount.Text) / 100)
                                '=============Computation for taxes ==========================================
                                If dTaxRate > 0 And sTaxCode = "L" Then
                                    ' When VAT is inclusive, the tax is extracted from the net:
                                    ' 180 at 12% gives 180 − 180/1.12 ≈ 19.29. When it is
                                    ' exclusive, the tax is added on top: 180 × 0.12 = 21.6.
                                    ' VAT-inclusive is matched case-insensitively.
                                    If UCase(cboGvVatInclusive.SelectedValue) = "Y" Then
                                        dTaxAmnt = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) - ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) / (1 + (dTaxRate / 100))
                                    Else
                                        dTaxAmnt = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) * (dTaxRate / 100)
                                    End If
                                Else
                                    dTaxAmnt = 0
                                End If
                                '==============================================================================
                                '==============Computation for witholding taxes====================================
                                If cboGvWtax.SelectedValue = "Y" Then
                                    ' Withholding is computed only when the line's dropdown value
                                    ' is exactly "Y". The query takes the latest rate for the
                                    ' customer's code whose effective date is before now. When no
                                    ' row is found, the amount stays 0.
                                    Dim dtWT As New DataTable
                                    sSQL = "Select Rate, " & _
                                           "       category, " & _
                                           "       BaseType FRom withholdingtax Where wtcode = '" & SqlText(sWTaxCode) & "'    and effecDate < now() Order by effecdate desc Limit 1"
                                    dtWT = gcon.GetSQLQuery(sSQL, Session("dbName"))
                                    For Each dtWRow In dtWT.Rows
                                        ' BaseType "N" excludes VAT from the base, and any other
                                        ' BaseType includes it. With a 2% rate, net 180 and the
                                        ' VAT figures above: N-inclusive (180 − 19.29) × 2% ≈
                                        ' 3.21; N-exclusive 180 × 2% = 3.6; other-inclusive 180 ×
                                        ' 2% = 3.6; other-exclusive 201.6 × 2% ≈ 4.03.
                                        If Trim(dtWRow.Item("BaseType")) = "N" Then
                                            If UCase(cboGvVatInclusive.SelectedValue) = "Y" Then
                                                dWTaxAmnt = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt - dTaxAmnt) * (CDbl(dtWRow.Item("rate")) / 100)
                                            Else
                                                dWTaxAmnt = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) * (CDbl(dtWRow.Item("rate")) / 100)
                                            End If
                                        Else
                                            If UCase(cboGvVatInclusive.SelectedValue) = "Y" Then
                                                dWTaxAmnt = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) * (CDbl(dtWRow.Item("rate")) / 100)
                                            Else
                                                dWTaxAmnt = (((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) + dTaxAmnt) * (CDbl(dtWRow.Item("rate")) / 100)
                                            End If
                                        End If
                                        'compute amount base on category if Income or expense
                                        If Trim(dtWRow.Item("category")) = "I" Then
                                            dWTaxAmnt = dWTaxAmnt
                                        Else
                                            dWTaxAmnt = dWTaxAmnt
                                        End If
                                    Next
                                Else
                                    dWTaxAmnt = 0
                                End If
                                '========================================================================
                                If UCase(cboGvVatInclusive.SelectedValue) = "Y" Then
                                    ' When VAT is inclusive, the net already contains the tax, so
                                    ' the line total is 180. When exclusive, the tax is added,
                                    ' giving 201.6. Withholding is stored separately and is not
                                    ' subtracted from the line total.
                                    dLineTotLocal = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt)
                                Else
                                    dLineTotLocal = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) + dTaxAmnt
                                End If
                                ' The foreign total is the local total multiplied by the exchange
                                ' rate; for example, 201.6 at rate 1 stays 201.6. On the PHP path
                                ' the rate text is used without the normalisation above.
                                dLineTotFrgn = dLineTotLocal * CDbl(txtExchangeRate.Text)
                                ' Rewrites the line by invlID. Numeric values are quoted as text,
                                ' except discountAmount. taxCode receives the selected tax-group
                                ' code (sDisType), not the E/L flag. The custom-field assignments
                                ' sit between taxCode and taxAmount.
                                sSQL = "Update ardownpaymentinvoicel set" & _
                  "   unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                  "   currencyCode  = '" & sCurrency & "', " & _
                  "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                  "   qty = '" & CDbl(txtItemQty.Text) & "', " & _
                  "   wrhse = '" & SqlText(cboGvWarehouse.SelectedValue) & "', " & _
                  "    UoMCode = '" & SqlText(sUOMCode) & "', " & _
                  "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                  "   inventoryUOM = '" & SqlText(sInvUOMCode) & "', " & _
                  "   ItemsPerUnit = '" & dExRate & "', " & _
                  "   taxCode = '" & SqlText(sDisType) & "', " & sUpdateCols & _
                  "   taxAmount = '" & dTaxAmnt & "', " & _
                  "   lineTotalLocal = '" & dLineTotLocal & "', " & _
                  "   lineCurrency = '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                  "   lineTotalForeign = '" & dLineTotFrgn & "', " & _
                  "   Wtax = '" & SqlText(cboGvWtax.SelectedValue) & "', " & _
                  "   WtaxAmount = '" & dWTaxAmnt & "', " & _
                  "   vatinc = '" & SqlText(cboGvVatInclusive.SelectedValue) & "', " & _
                  "   ocrCode = '" & Trim(SqlText(txtOcrCode.Text)) & "', " & _
                  "  ocrCode2 = '" & Trim(SqlText(txtOcrCode2.Text)) & "', " & _
                  "  ocrCode3 = '" & Trim(SqlText(txtOcrCode3.Text)) & "', " & _
                  "  ocrCode4 = '" & Trim(SqlText(txtOcrCode4.Text)) & "', " & _
                  "  ocrCode5 = '" & Trim(SqlText(txtOcrCode5.Text)) & "', " & _
                  "   discountAmount = " & CDbl(txtDiscountAmount.Text) & " where invlID = '" & SqlText(pBillItemID) & "' "
                                gcon.RunSQL(sSQL, Session("dbName"))
                                'RM
                                sSQL = "Update ardownpaymentinvoicel ln JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode  " & _
                    "set   ln.qty = (" & CDbl(txtItemQty.Text) & " * b.qty) " & _
                    "where ln.transno='' " & _
                    "       and ln.brcode='" & Session("brcode") & "' " & _
                    "       and ln.usercd='" & Session("usercd") & "' " & _
                    "       and ln.bomID='" & SqlText(lblBomID.Text) & "' " & _
                    "       and ln.bomClass='RM' "
                                ' Rescales the raw-material lines of this BOM from the parent
                                ' quantity. Each draft RM line of this branch and user, joined to
                                ' bomrawmaterials on bomID and item code, gets qty = parent
                                ' quantity × the component quantity; for example, 3 × 2 = 6. The
                                ' component prices and totals are not recomputed here.
                                gcon.RunSQL(sSQL, Session("dbName"))
                            End If
                        Else
                            ' This branch handles non-BOM lines and BOM lines not classed "FG". It
                            ' uses the same change test, except that it has no separate pre-checks
                            ' of price and discount, and it does not touch raw-material lines.
                            If txtItemQty.Text <> lblItemQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text Or txtDiscount.Text <> lblDiscount.Text Or cboGvTaxCode.SelectedValue <> lblTaxCode.Text Or cboGvWarehouse.SelectedValue <> lblWrhse.Text Or txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Or txtItemQty.Text > 0 Then
                                ' These checks repeat those made for the FG path. A failure here
                                ' also ends the whole handler, not just this row.
                                If Not IsNumeric(txtItemQty.Text) Then
                                    ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemCode, "'", ""), "Invalid quantity")
                                    Exit Sub
                                End If
                                If Not IsNumeric(txtUnitPrice.Text) Then
                                    ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemCode, "'", ""), "Invalid unit price")
                                    Exit Sub
                                End If
                                If Not IsNumeric(txtDiscount.Text) Then
                                    ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemCode, "'", ""), "Invalid Discount %")
                                    Exit Sub
                                End If
                                Dim dUnitPrice As Double = 0
                                If cboCurrency.SelectedValue = "PHP" Then
                                    dUnitPrice = CDbl(txtUnitPrice.Text)
                                Else
                                    ' The exchange-rate normalisation matches the FG branch. The
                                    ' rewritten textbox value also feeds the discount-line inserts
                                    ' after the loop.
                                    If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = "1"
                                    If CDbl(txtExchangeRate.Text) = 0 Then txtExchangeRate.Text = "1"
                                    dUnitPrice = CDbl(txtUnitPrice.Text) * CDbl(txtExchangeRate.Text)
                                End If
                                Dim dExRate As Double = 1
                                Dim sUOMCode As String = ""
                                Dim sInvUOMCode As String = ""
                                Dim dDiscPrcnt As Double = 0
                                Dim sDisType As String = ""
                                Dim sTaxCode As String = ""
                                Dim dTaxRate As Double = 0
                                Dim dTaxAmnt As Double = 0
                                Dim sCurrency As String = "PHP"
                                Dim dLineTotLocal As Double = 0
                                Dim dLineTotFrgn As Double = 0
                                Dim sWTaxCode As String = ""
                                Dim dWTaxAmnt As Double = 0

                                Dim dtTaxI As New DataTable
                                sSQL = "select  ifnull(t.name,'') as taxName, " & _
                         "         ifnull((SELECT wTCode from customer where code='" & SqlText(txtCustomerCode.Text) & "'),'') as wTCode, " & _
                         "         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & Replace(Trim(cboGvTaxCode.SelectedValue), "'", "''") & "' "
                                ' Same tax-group lookup as the FG branch. Because the customer's
                                ' withholding code is fetched inside this query, it is empty
                                ' whenever the tax code does not match a TaxGroup row.
                                dtTaxI = gcon.GetSQLQuery(sSQL, Session("dbName"))

                                For Each dtTRow In dtTaxI.Rows
                                    sDisType = cboGvTaxCode.SelectedValue
                                    dTaxRate = dtTRow.Item("rate")
                                    sWTaxCode = dtTRow.Item("wTCode")
                                    Session("taxrate") = dTaxRate
                                Next

                                If Trim(sDisType) = "" Then
                                    sTaxCode = "E"
                                Else
                                    sTaxCode = "L"
                                End If

                                If cboDocType.SelectedValue = "Service" Then
                                    sUOMCode = ""
                                    sInvUOMCode = ""
                                    dExRate = 1
                                Else
                                    Dim dtUOM As New DataTable
                                    sSQL = " Select i.UomCode, " & _
                                           "         i.inventoryUoM, " & _
                                           "         i.itemsperunit " & _
                                           " From ardownpaymentinvoicel i " & _
                                           " where i.invlID='" & SqlText(pBillItemID) & "' "
                                    ' The UOM values are read from the stored line itself, so a
                                    ' line missing from the table keeps the empty defaults and an
                                    ' ItemsPerUnit of 1.
                                    dtUOM = gcon.GetSQLQuery(sSQL, Session("dbName"))
                                    For Each dtURow In dtUOM.Rows
                                        sUOMCode = Trim(UCase(dtURow.Item("UomCode")))
                                        sInvUOMCode = Trim(UCase(dtURow.Item("inventoryUoM")))
                                        dExRate = dtURow.Item("itemsperunit")
                                    Next
                                End If
                                ' Same discount amount as the FG branch. It is based on the
                                ' entered unit price, not the currency-converted dUnitPrice.
                                dDiscPrcnt = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) * (CDbl(txtDiscount.Text) / 100)
                                '=============Computation for taxes ==========================================
                                If dTaxRate > 0 And sTaxCode = "L" Then
                                    If UCase(cboGvVatInclusive.SelectedValue) = "Y" Then
                                        dTaxAmnt = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) - ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) / (1 + (dTaxRate / 100))
                                    Else
                                        dTaxAmnt = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) * (dTaxRate / 100)
                                    End If
                                Else
                                    dTaxAmnt = 0
                                End If
                                '==============================================================================
                                '==============Computation for witholding taxes====================================
                                If cboGvWtax.SelectedValue = "Y" Then
                                    Dim dtWT As New DataTable
                                    sSQL = "Select Rate, " & _
                                           "       category, " & _
                                           "       BaseType FRom withholdingtax Where wtcode = '" & SqlText(sWTaxCode) & "'    and effecDate < now() Order by effecdate desc Limit 1"
                                    ' The withholding rate is chosen by effective date: a later
                                    ' row whose date is already past replaces an older one. A row
                                    ' dated in the future is ignored until its date arrives.
                                    dtWT = gcon.GetSQLQuery(sSQL, Session("dbName"))
                                    For Each dtWRow In dtWT.Rows
                                        If Trim(dtWRow.Item("BaseType")) = "N" Then
                                            If UCase(cboGvVatInclusive.SelectedValue) = "Y" Then
                                                dWTaxAmnt = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt - dTaxAmnt) * (CDbl(dtWRow.Item("rate")) / 100)
                                            Else
                                                dWTaxAmnt = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) * (CDbl(dtWRow.Item("rate")) / 100)
                                            End If
                                        Else
                                            If UCase(cboGvVatInclusive.SelectedValue) = "Y" Then
                                                dWTaxAmnt = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) * (CDbl(dtWRow.Item("rate")) / 100)
                                            Else
                                                dWTaxAmnt = (((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) + dTaxAmnt) * (CDbl(dtWRow.Item("rate")) / 100)
                                            End If
                                        End If
                                        'compute amount base on category if Income or expense
                                        If Trim(dtWRow.Item("category")) = "I" Then
                                            dWTaxAmnt = dWTaxAmnt
                                        Else
                                            dWTaxAmnt = dWTaxAmnt
                                        End If
                                    Next
                                Else
                                    dWTaxAmnt = 0
                                End If
                                '========================================================================
                                If UCase(cboGvVatInclusive.SelectedValue) = "Y" Then
                                    dLineTotLocal = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt)
                                Else
                                    dLineTotLocal = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - dDiscPrcnt) + dTaxAmnt
                                End If
                                ' Computed from the local total and the current exchange-rate
                                ' textbox, matching the FG branch.
                                dLineTotFrgn = dLineTotLocal * CDbl(txtExchangeRate.Text)
                                sSQL = "Update ardownpaymentinvoicel set" & _
                  "   unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                  "   currencyCode  = '" & sCurrency & "', " & _
                  "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                  "   qty = '" & CDbl(txtItemQty.Text) & "', " & _
                  "   wrhse = '" & SqlText(cboGvWarehouse.SelectedValue) & "', " & _
                  "    UoMCode = '" & SqlText(sUOMCode) & "', " & _
                  "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                  "   inventoryUOM = '" & SqlText(sInvUOMCode) & "', " & _
                  "   ItemsPerUnit = '" & dExRate & "', " & _
                  "   taxCode = '" & SqlText(sDisType) & "', " & sUpdateCols & _
                  "   taxAmount = '" & dTaxAmnt & "', " & _
                  "   lineTotalLocal = '" & dLineTotLocal & "', " & _
                  "   lineCurrency = '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                  "   lineTotalForeign = '" & dLineTotFrgn & "', " & _
                  "   Wtax = '" & SqlText(cboGvWtax.SelectedValue) & "', " & _
                  "   WtaxAmount = '" & dWTaxAmnt & "', " & _
                  "   vatinc = '" & SqlText(cboGvVatInclusive.SelectedValue) & "', " & _
                  "   ocrCode = '" & Trim(SqlText(txtOcrCode.Text)) & "', " & _
                  "  ocrCode2 = '" & Trim(SqlText(txtOcrCode2.Text)) & "', " & _
                  "  ocrCode3 = '" & Trim(SqlText(txtOcrCode3.Text)) & "', " & _
                  "  ocrCode4 = '" & Trim(SqlText(txtOcrCode4.Text)) & "', " & _
                  "  ocrCode5 = '" & Trim(SqlText(txtOcrCode5.Text)) & "', " & _
                  "   discountAmount = " & CDbl(txtDiscountAmount.Text) & " where invlID = '" & SqlText(pBillItemID) & "' "
                                ' Saves the recomputed line. Its stored qty and unitprice are what
                                ' the totals query below reads, so this update must run before
                                ' that query.
                                gcon.RunSQL(sSQL, Session("dbName"))
                            End If
                        End If
                    End If
                End If
            End If
        Next
        '-- add newly added discount row
        Dim gvItem As New DataTable
        ' Re-reads the stored lines to compute discount bases. A draft (empty transNo) is filtered
        ' by this branch, user and an empty lnstatus. A saved transaction is filtered by its
        ' transNo only. Both include non-BOM lines and FG parents but exclude raw-material
        ' components, so BOM contents are not discounted twice. Results are ordered by dtAdded.
        If Session("transNo") = "" Then
            sSQL = "select p.serNo, " & _
    "       p.itemcd, " & _
    "       p.itemnm, " & _
    "       p.qty, " & _
    "       p.qty as openQty, " & _
    "       ifnull(p.UoMCode,'') as UoMCode, " & _
    "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
    "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
    "       ifnull(p.bomID,'0') as bomID, " & _
    "       ifnull(p.bomClass,'') as bomClass, " & _
    "       p.discount, " & _
    "       p.inventoryUoM, " & _
    "       p.ItemsPerUnit, " & _
    "       p.taxCode, " & _
    "       ifnull(p.taxAmount,0) as taxAmount, " & _
    "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
    "       p.lineCurrency, " & _
    "       p.currencyCode, " & _
    "       p.wrhse, " & _
    "       p.invlID as id, " & _
    "       p.ocrCode , " & _
    "       p.ocrCode2, " & _
    "       p.ocrCode3 From ardownpaymentinvoicel p Left Join Item I on p.itemcd = I.itmcode where p.transno='' " & _
    "       and p.lnstatus='' " & _
    "       and p.brcode='" & Session("brcode") & "'" & _
    "       and p.usercd='" & Session("usercd") & "' " & _
    "       and ( " & _
    "                (ifnull(p.bomID,'0') = 0) " & _
    "                or " & _
    "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
    "           ) " & _
    "Order by p.dtAdded "
        Else
            sSQL = "select p.serNo, " & _
    "       p.itemcd, " & _
    "       p.itemnm, " & _
    "       p.qty, " & _
    "       p.qty as openQty, " & _
    "       ifnull(p.UoMCode,'') as UoMCode, " & _
    "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " & _
    "       format(ifnull(p.unitPrice,0),6) as uprice, " & _
    "       ifnull(p.bomID,'0') as bomID, " & _
    "       ifnull(p.bomClass,'') as bomClass, " & _
    "       p.discount, " & _
    "       p.inventoryUoM, " & _
    "       p.ItemsPerUnit, " & _
    "       p.taxCode, " & _
    "       ifnull(p.taxAmount,0) as taxAmount, " & _
    "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
    "       p.lineCurrency, " & _
    "       p.currencyCode, " & _
    "       p.wrhse, " & _
    "       p.invlID as id, " & _
    "       p.ocrCode, " & _
    "       p.ocrCode2, " & _
    "       p.ocrCode3 From ardownpaymentinvoicel p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & Session("transNo") & "' " & _
    "       and ( " & _
    "                (ifnull(p.bomID,'0') = 0) " & _
    "                or " & _
    "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
    "           ) " & _
    "Order by p.dtAdded "
        End If
        ' Only uprice and qty are used from the result. uprice is formatted to six decimals in SQL
        ' and converted back to Double in the loop.
        gvItem = gcon.GetSQLQuery(sSQL, Session("dbName"))

        ' For each line, the gross value is unit price × quantity, and dUnitPrice becomes the
        ' running remainder after each tier. dDiscountAmnt is redeclared as 0 for every row, so a
        ' tier-1 base other than GROSS or NET adds nothing.
        For Each gvRow In gvItem.Rows
            Dim dPriceVal As Double = gvRow.Item("uprice")
            Dim dUnitPrice As Double = gvRow.Item("uprice")
            Dim dQty As Double = gvRow.Item("qty")
            Dim dDiscountAmnt As Double = 0
            Dim dItemPriceVal As Double = 0
            dItemPriceVal = dPriceVal * dQty
            dUnitPrice = dItemPriceVal
            ' Only lines with quantity above zero contribute, which keeps the qty -1 discount
            ' lines of a saved transaction out of the bases.
            If dQty > 0 Then
                ' Tier 1 applies GROSS to the full line value and NET to the remainder; at this
                ' first tier the two are equal. The remainder is then reduced by the amount taken.
                If Disc1_Value > 0 Then
                    Select Case UCase(Trim(Disc5_Base))
                        Case "GROSS"
                            dDiscountAmnt = dItemPriceVal * (Disc1_Value / 100)
                        Case "NET"
                            dDiscountAmnt = dUnitPrice * (Disc1_Value / 100)
                    End Select
                    dUnitPrice = dUnitPrice - dDiscountAmnt
                    ' The amount is credited to the first non-empty tier name, starting at this
                    ' tier's own. Example: if Disc1_Desc is blank and Disc2_Desc is named, tier-1
                    ' amounts land in RowTotalDiscValue4 and share the tier-2 line.
                    If Trim(Disc1_Desc) <> "" Then
                        RowTotalDiscValue3 = RowTotalDiscValue3 + dDiscountAmnt
                    ElseIf Trim(Disc2_Desc) <> "" Then
                        RowTotalDiscValue4 = RowTotalDiscValue4 + dDiscountAmnt
                    ElseIf Trim(Disc3_Desc) <> "" Then
                        RowTotalDiscValue5 = RowTotalDiscValue5 + dDiscountAmnt
                    ElseIf Trim(Disc4_Desc) <> "" Then
                        RowTotalDiscValue6 = RowTotalDiscValue6 + dDiscountAmnt
                    ElseIf Trim(Disc5_Desc) <> "" Then
                        RowTotalDiscValue7 = RowTotalDiscValue7 + dDiscountAmnt
                    ElseIf Trim(Disc6_Desc) <> "" Then
                        RowTotalDiscValue8 = RowTotalDiscValue8 + dDiscountAmnt
                    ElseIf Trim(Disc7_Desc) <> "" Then
                        RowTotalDiscValue9 = RowTotalDiscValue9 + dDiscountAmnt
                    ElseIf Trim(Disc8_Desc) <> "" Then
                        RowTotalDiscValue10 = RowTotalDiscValue10 + dDiscountAmnt
                    End If
                End If

                '-- 2
                If Disc2_Value > 0 Then
                    ' Tier 2 works the same way on the reduced remainder. Case Else resets the
                    ' amount so that an unknown base does not reuse tier 1's figure. Example for a
                    ' 200 line: tier 1 at 10% GROSS takes 20, leaving 180; tier 2 at 5% NET takes
                    ' 9, leaving 171.
                    Select Case UCase(Trim(Disc6_Base))
                        Case "GROSS"
                            dDiscountAmnt = dItemPriceVal * (Disc2_Value / 100)
                        Case "NET"
                            dDiscountAmnt = dUnitPrice * (Disc2_Value / 100)
                        Case Else
                            dDiscountAmnt = 0
                    End Select
                    dUnitPrice = dUnitPrice - dDiscountAmnt
                    ' The fall-through starts at tier 2's own name, so tier-2 amounts never reach
                    ' RowTotalDiscValue3.
                    If Trim(Disc2_Desc) <> "" Then
                        RowTotalDiscValue4 = RowTotalDiscValue4 + dDiscountAmnt
                    ElseIf Trim(Disc3_Desc) <> "" Then
                        RowTotalDiscValue5 = RowTotalDiscValue5 + dDiscountAmnt
                    ElseIf Trim(Disc4_Desc) <> "" Then
                        RowTotalDiscValue6 = RowTotalDiscValue6 + dDiscountAmnt
                    ElseIf Trim(Disc5_Desc) <> "" Then
                        RowTotalDiscValue7 = RowTotalDiscValue7 + dDiscountAmnt
                    ElseIf Trim(Disc6_Desc) <> "" Then
                        RowTotalDiscValue8 = RowTotalDiscValue8 + dDiscountAmnt
                    ElseIf Trim(Disc7_Desc) <> "" Then
                        RowTotalDiscValue9 = RowTotalDiscValue9 + dDiscountAmnt
                    ElseIf Trim(Disc8_Desc) <> "" Then
                        RowTotalDiscValue10 = RowTotalDiscValue10 + dDiscountAmnt
                    End If
                End If

                '-- 3
                If Disc3_Value > 0 Then
                    ' Continuing the example, tier 3 at 10% GROSS takes 20 of the original 200,
                    ' not of the 171 remainder, leaving 151. With NET it would take 17.1 instead.
                    Select Case UCase(Trim(Disc7_Base))
                        Case "GROSS"
                            dDiscountAmnt = dItemPriceVal * (Disc3_Value / 100)
                        Case "NET"
                            dDiscountAmnt = dUnitPrice * (Disc3_Value / 100)
                        Case Else
                            dDiscountAmnt = 0
                    End Select
                    dUnitPrice = dUnitPrice - dDiscountAmnt
                    If Trim(Disc3_Desc) <> "" Then
                        RowTotalDiscValue5 = RowTotalDiscValue5 + dDiscountAmnt
                    ElseIf Trim(Disc4_Desc) <> "" Then
                        RowTotalDiscValue6 = RowTotalDiscValue6 + dDiscountAmnt
                    ElseIf Trim(Disc5_Desc) <> "" Then
                        RowTotalDiscValue7 = RowTotalDiscValue7 + dDiscountAmnt
                    ElseIf Trim(Disc6_Desc) <> "" Then
                        RowTotalDiscValue8 = RowTotalDiscValue8 + dDiscountAmnt
                    ElseIf Trim(Disc7_Desc) <> "" Then
                        RowTotalDiscValue9 = RowTotalDiscValue9 + dDiscountAmnt
                    ElseIf Trim(Disc8_Desc) <> "" Then
                        RowTotalDiscValue10 = RowTotalDiscValue10 + dDiscountAmnt
                    End If
                End If

                '-- 4
                If Disc4_Value > 0 Then
                    ' Tier 4 is the last percentage. Its amount can fall through only to tier
                    ' names four to eight.
                    Select Case UCase(Trim(Disc8_Base))
                        Case "GROSS"
                            dDiscountAmnt = dItemPriceVal * (Disc4_Value / 100)
                        Case "NET"
                            dDiscountAmnt = dUnitPrice * (Disc4_Value / 100)
                        Case Else
                            dDiscountAmnt = 0
                    End Select
                    dUnitPrice = dUnitPrice - dDiscountAmnt
                    If Trim(Disc4_Desc) <> "" Then
                        RowTotalDiscValue6 = RowTotalDiscValue6 + dDiscountAmnt
                    ElseIf Trim(Disc5_Desc) <> "" Then
                        RowTotalDiscValue7 = RowTotalDiscValue7 + dDiscountAmnt
                    ElseIf Trim(Disc6_Desc) <> "" Then
                        RowTotalDiscValue8 = RowTotalDiscValue8 + dDiscountAmnt
                    ElseIf Trim(Disc7_Desc) <> "" Then
                        RowTotalDiscValue9 = RowTotalDiscValue9 + dDiscountAmnt
                    ElseIf Trim(Disc8_Desc) <> "" Then
                        RowTotalDiscValue10 = RowTotalDiscValue10 + dDiscountAmnt
                    End If
                End If
            End If
        Next

        ' Inserts the tier-1 discount line through INSERT…SELECT on ITEM. If no item has that
        ' name, nothing is inserted. A named tier is inserted even when its total is 0. The line
        ' always gets transno '', qty -1, a positive unitprice equal to the tier total, a negative
        ' lineTotalLocal, bomID 0 and bomClass FG; the FG class lets the totals query above list
        ' it. Example: total 29 gives unitprice 29 and lineTotalLocal −29.
        If Trim(Disc1_Desc) <> "" Then
            sSQL = "Insert Into ardownpaymentinvoicel ( transno, " & _
          " brcode, " & _
          " usercd, " & _
          " serno, " & _
          " itemcd, " & _
          " itemnm, " & _
          " unitprice, " & _
          " qty, " & _
          " UoMCode, " & _
          " lnstatus, " & _
          " wrhse, " & _
          " dtAdded, " & _
          " bomID, " & _
          " bomClass, " & _
          " currencyCode, " & _
          " exchangeRate, " & _
          " lineTotalLocal, " & _
          " lineCurrency, " & _
          " lineTotalForeign, " & _
          " ocrCode, " & _
          " ocrCode2, " & _
          " ocrCode3, " & _
          " taxCode, taxAmount " & _
          " ) " & _
          "   SELECT        " & _
          " '', " & _
          "       '" & Session("brcode") & "', " & _
          "       '" & Session("usercd") & "', " & _
          "       itmcode, " & _
          "       itmcode, " & _
          "       '" & Replace(Trim(Disc1_Desc), "'", "''") & "', " & _
          "       '" & RowTotalDiscValue3 & "', " & _
          "       '-1', " & _
          "       '', " & _
          "       '', " & _
          "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
          "       now(), " & _
          "       '0', " & _
          "       'FG', " & _
          "       'PHP', " & _
          "       '" & CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue3 * -1), (RowTotalDiscValue3 * -1) + (RowTotalDiscValue3 * ((percentdiscount * -1) / 100))) & "', " & _
          "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue3 * -1), (RowTotalDiscValue3 * -1) + (RowTotalDiscValue3 * ((percentdiscount * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & SqlText(dim_cost_center) & "', " & _
          "       '" & SqlText(dim_brand) & "', " & _
          "       '" & SqlText(dim_salesEmpCode) & "'," & _
          "       '" & taxOption & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", 0, (RowTotalDiscValue3 * ((percentdiscount * -1) / 100))) & "' " & _
          "   From ITEM  " & _
          "   Where itmnme = '" & Replace(Trim(Disc1_Desc), "'", "''") & "' order by dtadded limit 1 " & _
          "  "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If

        ' Tier-2 line built from RowTotalDiscValue4. lineTotalForeign is the negated total times
        ' the exchange rate, for example −9 × 1 = −9.
        If Trim(Disc2_Desc) <> "" Then
            sSQL = "Insert Into ardownpaymentinvoicel ( transno, " & _
          " brcode, " & _
          " usercd, " & _
          " serno, " & _
          " itemcd, " & _
          " itemnm, " & _
          " unitprice, " & _
          " qty, " & _
          " UoMCode, " & _
          " lnstatus, " & _
          " wrhse, " & _
          " dtAdded, " & _
          " bomID, " & _
          " bomClass, " & _
          " currencyCode, " & _
          " exchangeRate, " & _
          " lineTotalLocal, " & _
          " lineCurrency, " & _
          " lineTotalForeign, " & _
          " ocrCode, " & _
          " ocrCode2, " & _
          " ocrCode3, " & _
          " taxCode, taxAmount " & _
          " ) " & _
          "   SELECT        " & _
          " '', " & _
          "       '" & Session("brcode") & "', " & _
          "       '" & Session("usercd") & "', " & _
          "       itmcode, " & _
          "       itmcode, " & _
          "       '" & Replace(Trim(Disc2_Desc), "'", "''") & "', " & _
          "       '" & RowTotalDiscValue4 & "', " & _
          "       '-1', " & _
          "       '', " & _
          "       '', " & _
          "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
          "       now(), " & _
          "       '0', " & _
          "       'FG', " & _
          "       'PHP', " & _
          "       '" & CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue4 * -1), (RowTotalDiscValue4 * -1) + (RowTotalDiscValue4 * ((percentdiscount * -1) / 100))) & "', " & _
          "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue4 * -1), (RowTotalDiscValue4 * -1) + (RowTotalDiscValue4 * ((percentdiscount * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & SqlText(dim_cost_center) & "', " & _
          "       '" & SqlText(dim_brand) & "', " & _
          "       '" & SqlText(dim_salesEmpCode) & "'," & _
          "       '" & taxOption & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", 0, (RowTotalDiscValue4 * ((percentdiscount * -1) / 100))) & "' " & _
          "   From ITEM  " & _
          "   Where itmnme = '" & Replace(Trim(Disc2_Desc), "'", "''") & "' order by dtadded limit 1 " & _
          "  "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If

        ' Tier-3 line built from RowTotalDiscValue5. serno and itemcd both take the matched item's
        ' itmcode, and itemnm takes the trimmed tier name.
        If Trim(Disc3_Desc) <> "" Then
            sSQL = "Insert Into ardownpaymentinvoicel ( transno, " & _
          " brcode, " & _
          " usercd, " & _
          " serno, " & _
          " itemcd, " & _
          " itemnm, " & _
          " unitprice, " & _
          " qty, " & _
          " UoMCode, " & _
          " lnstatus, " & _
          " wrhse, " & _
          " dtAdded, " & _
          " bomID, " & _
          " bomClass, " & _
          " currencyCode, " & _
          " exchangeRate, " & _
          " lineTotalLocal, " & _
          " lineCurrency, " & _
          " lineTotalForeign, " & _
          " ocrCode, " & _
          " ocrCode2, " & _
          " ocrCode3, " & _
          " taxCode, taxAmount " & _
          " ) " & _
          "   SELECT        " & _
          " '', " & _
          "       '" & Session("brcode") & "', " & _
          "       '" & Session("usercd") & "', " & _
          "       itmcode, " & _
          "       itmcode, " & _
          "       '" & Replace(Trim(Disc3_Desc), "'", "''") & "', " & _
          "       '" & RowTotalDiscValue5 & "', " & _
          "       '-1', " & _
          "       '', " & _
          "       '', " & _
          "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
          "       now(), " & _
          "       '0', " & _
          "       'FG', " & _
          "       'PHP', " & _
          "       '" & CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue5 * -1), (RowTotalDiscValue5 * -1) + (RowTotalDiscValue5 * ((percentdiscount * -1) / 100))) & "', " & _
          "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue5 * -1), (RowTotalDiscValue5 * -1) + (RowTotalDiscValue5 * ((percentdiscount * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & SqlText(dim_cost_center) & "', " & _
          "       '" & SqlText(dim_brand) & "', " & _
          "       '" & SqlText(dim_salesEmpCode) & "'," & _
          "       '" & taxOption & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", 0, (RowTotalDiscValue5 * ((percentdiscount * -1) / 100))) & "' " & _
          "   From ITEM  " & _
          "   Where itmnme = '" & Replace(Trim(Disc3_Desc), "'", "''") & "' order by dtadded limit 1 " & _
          "  "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If

        ' Tier-4 line built from RowTotalDiscValue6, the last tier that has its own percentage.
        If Trim(Disc4_Desc) <> "" Then
            sSQL = "Insert Into ardownpaymentinvoicel ( transno, " & _
          " brcode, " & _
          " usercd, " & _
          " serno, " & _
          " itemcd, " & _
          " itemnm, " & _
          " unitprice, " & _
          " qty, " & _
          " UoMCode, " & _
          " lnstatus, " & _
          " wrhse, " & _
          " dtAdded, " & _
          " bomID, " & _
          " bomClass, " & _
          " currencyCode, " & _
          " exchangeRate, " & _
          " lineTotalLocal, " & _
          " lineCurrency, " & _
          " lineTotalForeign, " & _
          " ocrCode, " & _
          " ocrCode2, " & _
          " ocrCode3, " & _
          " taxCode, taxAmount " & _
          " ) " & _
          "   SELECT        " & _
          " '', " & _
          "       '" & Session("brcode") & "', " & _
          "       '" & Session("usercd") & "', " & _
          "       itmcode, " & _
          "       itmcode, " & _
          "       '" & Replace(Trim(Disc4_Desc), "'", "''") & "', " & _
          "       '" & RowTotalDiscValue6 & "', " & _
          "       '-1', " & _
          "       '', " & _
          "       '', " & _
          "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
          "       now(), " & _
          "       '0', " & _
          "       'FG', " & _
          "       'PHP', " & _
          "       '" & CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue6 * -1), (RowTotalDiscValue6 * -1) + (RowTotalDiscValue6 * ((percentdiscount * -1) / 100))) & "', " & _
          "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue6 * -1), (RowTotalDiscValue6 * -1) + (RowTotalDiscValue6 * ((percentdiscount * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & SqlText(dim_cost_center) & "', " & _
          "       '" & SqlText(dim_brand) & "', " & _
          "       '" & SqlText(dim_salesEmpCode) & "'," & _
          "       '" & taxOption & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", 0, (RowTotalDiscValue6 * ((percentdiscount * -1) / 100))) & "' " & _
          "   From ITEM  " & _
          "   Where itmnme = '" & Replace(Trim(Disc4_Desc), "'", "''") & "' order by dtadded limit 1 " & _
          "  "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If

        ' Tier-5 line built from RowTotalDiscValue7. That total is non-zero only when a percentage
        ' tier above it had a blank name and fell through to this one.
        If Trim(Disc5_Desc) <> "" Then
            sSQL = "Insert Into ardownpaymentinvoicel ( transno, " & _
          " brcode, " & _
          " usercd, " & _
          " serno, " & _
          " itemcd, " & _
          " itemnm, " & _
          " unitprice, " & _
          " qty, " & _
          " UoMCode, " & _
          " lnstatus, " & _
          " wrhse, " & _
          " dtAdded, " & _
          " bomID, " & _
          " bomClass, " & _
          " currencyCode, " & _
          " exchangeRate, " & _
          " lineTotalLocal, " & _
          " lineCurrency, " & _
          " lineTotalForeign, " & _
          " ocrCode, " & _
          " ocrCode2, " & _
          " ocrCode3, " & _
          " taxCode, taxAmount " & _
          " ) " & _
          "   SELECT        " & _
          " '', " & _
          "       '" & Session("brcode") & "', " & _
          "       '" & Session("usercd") & "', " & _
          "       itmcode, " & _
          "       itmcode, " & _
          "       '" & Replace(Trim(Disc5_Desc), "'", "''") & "', " & _
          "       '" & RowTotalDiscValue7 & "', " & _
          "       '-1', " & _
          "       '', " & _
          "       '', " & _
          "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
          "       now(), " & _
          "       '0', " & _
          "       'FG', " & _
          "       'PHP', " & _
          "       '" & CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue7 * -1), (RowTotalDiscValue7 * -1) + (RowTotalDiscValue7 * ((percentdiscount * -1) / 100))) & "', " & _
          "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue7 * -1), (RowTotalDiscValue7 * -1) + (RowTotalDiscValue7 * ((percentdiscount * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & SqlText(dim_cost_center) & "', " & _
          "       '" & SqlText(dim_brand) & "', " & _
          "       '" & SqlText(dim_salesEmpCode) & "'," & _
          "       '" & taxOption & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", 0, (RowTotalDiscValue7 * ((percentdiscount * -1) / 100))) & "' " & _
          "   From ITEM  " & _
          "   Where itmnme = '" & Replace(Trim(Disc5_Desc), "'", "''") & "' order by dtadded limit 1 " & _
          "  "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If

        ' Tier-6 line built from RowTotalDiscValue8, which is filled only by fall-through from the
        ' tiers above it.
        If Trim(Disc6_Desc) <> "" Then
            sSQL = "Insert Into ardownpaymentinvoicel ( transno, " & _
          " brcode, " & _
          " usercd, " & _
          " serno, " & _
          " itemcd, " & _
          " itemnm, " & _
          " unitprice, " & _
          " qty, " & _
          " UoMCode, " & _
          " lnstatus, " & _
          " wrhse, " & _
          " dtAdded, " & _
          " bomID, " & _
          " bomClass, " & _
          " currencyCode, " & _
          " exchangeRate, " & _
          " lineTotalLocal, " & _
          " lineCurrency, " & _
          " lineTotalForeign, " & _
          " ocrCode, " & _
          " ocrCode2, " & _
          " ocrCode3, " & _
          " taxCode, taxAmount " & _
          " ) " & _
          "   SELECT        " & _
          " '', " & _
          "       '" & Session("brcode") & "', " & _
          "       '" & Session("usercd") & "', " & _
          "       itmcode, " & _
          "       itmcode, " & _
          "       '" & Replace(Trim(Disc6_Desc), "'", "''") & "', " & _
          "       '" & RowTotalDiscValue8 & "', " & _
          "       '-1', " & _
          "       '', " & _
          "       '', " & _
          "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
          "       now(), " & _
          "       '0', " & _
          "       'FG', " & _
          "       'PHP', " & _
          "       '" & CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue8 * -1), (RowTotalDiscValue8 * -1) + (RowTotalDiscValue8 * ((percentdiscount * -1) / 100))) & "', " & _
          "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue8 * -1), (RowTotalDiscValue8 * -1) + (RowTotalDiscValue8 * ((percentdiscount * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & SqlText(dim_cost_center) & "', " & _
          "       '" & SqlText(dim_brand) & "', " & _
          "       '" & SqlText(dim_salesEmpCode) & "'," & _
          "       '" & taxOption & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", 0, (RowTotalDiscValue8 * ((percentdiscount * -1) / 100))) & "' " & _
          "   From ITEM  " & _
          "   Where itmnme = '" & Replace(Trim(Disc6_Desc), "'", "''") & "' order by dtadded limit 1 " & _
          "  "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If

        ' Tier-7 line built from RowTotalDiscValue9, which is filled only by fall-through from the
        ' tiers above it.
        If Trim(Disc7_Desc) <> "" Then
            sSQL = "Insert Into ardownpaymentinvoicel ( transno, " & _
          " brcode, " & _
          " usercd, " & _
          " serno, " & _
          " itemcd, " & _
          " itemnm, " & _
          " unitprice, " & _
          " qty, " & _
          " UoMCode, " & _
          " lnstatus, " & _
          " wrhse, " & _
          " dtAdded, " & _
          " bomID, " & _
          " bomClass, " & _
          " currencyCode, " & _
          " exchangeRate, " & _
          " lineTotalLocal, " & _
          " lineCurrency, " & _
          " lineTotalForeign, " & _
          " ocrCode, " & _
          " ocrCode2, " & _
          " ocrCode3, " & _
          " taxCode, taxAmount " & _
          " ) " & _
          "   SELECT        " & _
          " '', " & _
          "       '" & Session("brcode") & "', " & _
          "       '" & Session("usercd") & "', " & _
          "       itmcode, " & _
          "       itmcode, " & _
          "       '" & Replace(Trim(Disc7_Desc), "'", "''") & "', " & _
          "       '" & RowTotalDiscValue9 & "', " & _
          "       '-1', " & _
          "       '', " & _
          "       '', " & _
          "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
          "       now(), " & _
          "       '0', " & _
          "       'FG', " & _
          "       'PHP', " & _
          "       '" & CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue9 * -1), (RowTotalDiscValue9 * -1) + (RowTotalDiscValue9 * ((percentdiscount * -1) / 100))) & "', " & _
          "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue9 * -1), (RowTotalDiscValue9 * -1) + (RowTotalDiscValue9 * ((percentdiscount * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & SqlText(dim_cost_center) & "', " & _
          "       '" & SqlText(dim_brand) & "', " & _
          "       '" & SqlText(dim_salesEmpCode) & "'," & _
          "       '" & taxOption & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", 0, (RowTotalDiscValue9 * ((percentdiscount * -1) / 100))) & "' " & _
          "   From ITEM  " & _
          "   Where itmnme = '" & Replace(Trim(Disc7_Desc), "'", "''") & "' order by dtadded limit 1 " & _
          "  "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If

        ' Tier-8 line built from RowTotalDiscValue10, the final fall-through target. Amounts reach
        ' it only when every tier name from the applying tier through tier 7 is blank.
        If Trim(Disc8_Desc) <> "" Then
            sSQL = "Insert Into ardownpaymentinvoicel ( transno, " & _
          " brcode, " & _
          " usercd, " & _
          " serno, " & _
          " itemcd, " & _
          " itemnm, " & _
          " unitprice, " & _
          " qty, " & _
          " UoMCode, " & _
          " lnstatus, " & _
          " wrhse, " & _
          " dtAdded, " & _
          " bomID, " & _
          " bomClass, " & _
          " currencyCode, " & _
          " exchangeRate, " & _
          " lineTotalLocal, " & _
          " lineCurrency, " & _
          " lineTotalForeign, " & _
          " ocrCode, " & _
          " ocrCode2, " & _
          " ocrCode3, " & _
          " taxCode, taxAmount " & _
          " ) " & _
          "   SELECT        " & _
          " '', " & _
          "       '" & Session("brcode") & "', " & _
          "       '" & Session("usercd") & "', " & _
          "       itmcode, " & _
          "       itmcode, " & _
          "       '" & Replace(Trim(Disc8_Desc), "'", "''") & "', " & _
          "       '" & RowTotalDiscValue10 & "', " & _
          "       '-1', " & _
          "       '', " & _
          "       '', " & _
          "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
          "       now(), " & _
          "       '0', " & _
          "       'FG', " & _
          "       'PHP', " & _
          "       '" & CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue10 * -1), (RowTotalDiscValue10 * -1) + (RowTotalDiscValue10 * ((percentdiscount * -1) / 100))) & "', " & _
          "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", (RowTotalDiscValue10 * -1), (RowTotalDiscValue10 * -1) + (RowTotalDiscValue10 * ((percentdiscount * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
          "       '" & SqlText(dim_cost_center) & "', " & _
          "       '" & SqlText(dim_brand) & "', " & _
          "       '" & SqlText(dim_salesEmpCode) & "'," & _
          "       '" & taxOption & "', " & _
          "       '" & IIf(percentdiscount = 0 Or wTaxRate = "E", 0, (RowTotalDiscValue10 * ((percentdiscount * -1) / 100))) & "' " & _
          "   From ITEM  " & _
          "   Where itmnme = '" & Replace(Trim(Disc8_Desc), "'", "''") & "' order by dtadded limit 1 " & _
          "  "
            gcon.RunSQL(sSQL, Session("dbName"))
        End If

        ' Reloads and locks the grid after all writes. Disabling Apply and enabling Edit means the
        ' next apply first needs the list to be made editable again.
        PopulateItems()
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
    End Sub

    ''' <summary>
    ''' Escapes text for a single-quoted SQL literal. Backslashes are doubled first, then single
    ''' quotes. For example, O'Neil\A becomes O''Neil\\A. Doubling backslashes matters for
    ''' MySQL-style literals, and the statements in this class use IFNULL, LIMIT and NOW().
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

End Class
