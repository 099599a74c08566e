Imports System.Web.UI.WebControls
Imports QCore.WebControls
Imports QCoreWeb
Imports BeldeTix.SharedClass
Imports Newtonsoft.Json

Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Handles the apply button. It validates every grid row, recomputes and writes each
    ''' positive-quantity line to invoicel, then rebuilds the customer's discount lines and
    ''' refreshes the page. The steps run in a fixed order: customer lookup, a validation pass over
    ''' all rows, deletion of earlier discount lines, per-row updates, and, for Item documents, a
    ''' pass over the reloaded lines. That last pass sums discounts per cost-code triple and inserts
    ''' one negative line per discount slot. Every query and statement goes through b, against the
    ''' database named in Session("dbName").
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        ' Reused for every statement built below; each block overwrites it before running, so no
        ' text carries over from one statement to the next.
        Dim sql As String = ""
        ' Used only for its GetSQLQuery and RunSQL helpers. One instance serves the whole click.
        Dim b As New BasePage
        ' Reset so that Session("taxrate") ends up holding only a rate found by this click's
        ' per-line tax lookups. If no line reaches a lookup, it stays 0.
        Session("taxrate") = 0

        ' An empty grid leaves nothing to recompute and nothing to base discount lines on, so the
        ' handler stops before touching the database.
        If gvList.Rows.Count = 0 Then
            ShowPopupMessage("Kindly add an item before applying any changes.", "No Items in the list")
            Exit Sub
        End If

        ' The default VAT-inclusive choice must be set before anything runs. The handler only
        ' checks that it is set; per-line VAT handling below reads each row's own cboVATInc
        ' instead.
        If cboDefVatInc.SelectedValue = "" Then
            ShowPopupMessage("Please select default vat inc.", "No default vat inc")
            Exit Sub
        End If

        ' The customer code as typed keys the customer query below. The eight group names, four
        ' discounts and VAT data read from that customer drive the whole discount-line rebuild.
        Dim r As String = txtCustomerCode.Text
        ' bpgroup1 to bpgroup8 hold item names, matched against item.itmnme, for up to eight
        ' discount slots. An empty name means the slot is unused, and every delete, insert and
        ' accumulation step skips it.
        Dim bpgroup1 As String = ""
        Dim bpgroup2 As String = ""
        Dim bpgroup3 As String = ""
        Dim bpgroup4 As String = ""
        Dim bpgroup5 As String = ""
        Dim bpgroup6 As String = ""
        Dim bpgroup7 As String = ""
        Dim bpgroup8 As String = ""

        ' The customer's four discount percentages. Each applies only when above zero. Its
        ' matching udiscbase value decides whether the percent is taken from the line's gross
        ' ("GROSS") or from what is left after the earlier discounts ("NET").
        Dim udisc1 As Double = 0
        Dim udisc2 As Double = 0
        Dim udisc3 As Double = 0
        Dim udisc4 As Double = 0

        Dim udiscbase1 As String = ""
        Dim udiscbase2 As String = ""
        Dim udiscbase3 As String = ""
        Dim udiscbase4 As String = ""

        ' Holds the single customer row returned by the lookup below.
        Dim dt As New DataTable
        ' Running discount totals for the eight slots. They accumulate across reloaded lines that
        ' share the same ocrCode triple and are zeroed after that triple's discount lines are
        ' inserted.
        Dim gvBpGroup1 As Double = 0
        Dim gvBpGroup2 As Double = 0
        Dim gvBpGroup3 As Double = 0
        Dim gvBpGroup4 As Double = 0
        Dim gvBpGroup5 As Double = 0
        Dim gvBpGroup6 As Double = 0
        Dim gvBpGroup7 As Double = 0
        Dim gvBpGroup8 As Double = 0
        ' Filled from the customer row. Only ocrForItem4, the customer's VAT group, is used later:
        ' it becomes the taxCode of every inserted discount line.
        Dim ocrForItem As String = ""
        Dim ocrForItem2 As String = ""
        Dim ocrForItem3 As String = ""
        Dim ocrForItem4 As String = ""
        ' taxRate and taxCode describe the customer's VAT group and decide whether inserted
        ' discount lines carry VAT. Code "E" (no VAT group) or a zero rate gives untaxed discount
        ' lines.
        Dim taxRate As Double = 0
        Dim taxCode As String = "E"

        ' Reads the customer's eight group names (NULL becomes an empty string), the discount
        ' settings, the cost center and the VAT group. The VAT group's rate comes from taxgroup
        ' and is 0 when no rate row exists. The sales employee code is found through the
        ' customer's slpcode, and u_brand is the constant 'ALL'.
        sql = "SELECT ifnull(c.BPGroup1,'') BPGroup1, " & _
              "       ifnull(c.BPGroup2,'') BPGroup2, " & _
              "       ifnull(c.BPGroup3,'') BPGroup3, " & _
              "       ifnull(c.BPGroup4,'') BPGroup4, " & _
              "       ifnull(c.BPGroup5,'') BPGroup5, " & _
              "       ifnull(c.BPGroup6,'') BPGroup6, " & _
              "       ifnull(c.BPGroup7,'') BPGroup7, " & _
              "       ifnull(c.BPGroup8,'') BPGroup8, " & _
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
              "       'ALL' as u_brand " & _
              "From customer c Where c.code = '" & SqlText(r) & "'"
        ' If no customer matches, the table is empty and every default above stays: empty groups,
        ' zero discounts and taxCode "E". In that case no discount line is deleted or inserted.
        dt = b.GetSQLQuery(sql, Session("dbName"))

        ' Only the first customer row is read; the Exit For below stops the loop after it.
        For Each dr In dt.Rows
            bpgroup1 = dr.Item("BPGroup1")
            bpgroup2 = dr.Item("BPGroup2")
            bpgroup3 = dr.Item("BPGroup3")
            bpgroup4 = dr.Item("BPGroup4")
            bpgroup5 = dr.Item("BPGroup5")
            bpgroup6 = dr.Item("BPGroup6")
            bpgroup7 = dr.Item("BPGroup7")
            bpgroup8 = dr.Item("BPGroup8")
            ' These four percentages and their bases feed the accumulation step near the end,
            ' which adds each line's discounts to the slot totals.
            udisc1 = dr.Item("U_Disc1")
            udisc2 = dr.Item("U_Disc2")
            udisc3 = dr.Item("U_Disc3")
            udisc4 = dr.Item("U_Disc4")
            udiscbase1 = dr.Item("U_Discbase1")
            udiscbase2 = dr.Item("U_Discbase2")
            udiscbase3 = dr.Item("U_Discbase3")
            udiscbase4 = dr.Item("U_Discbase4")
            ocrForItem = dr.Item("u_cost_center")
            ocrForItem2 = dr.Item("U_SalesEmpCode")
            ocrForItem3 = dr.Item("u_brand")
            ocrForItem4 = dr.Item("ECVatGroup").ToString
            ' Arrives as 0 when the VAT group has no taxgroup row, because of the ifnull in the
            ' query.
            taxRate = CDbl(dr.Item("taxrate"))
            ' Any non-blank VAT group switches taxCode to "L". Together with a rate above zero,
            ' this makes the inserted discount lines carry VAT.
            If Trim(ocrForItem4) <> "" Then taxCode = "L"
            Exit For
        Next

        ' Every row is checked before the discount lines are deleted or any row is updated, so an
        ' invalid entry leaves the list as it was.
        Dim vLineFields As DataTable = CustomFields(g_TableNameLine)
        ' Header and footer rows are skipped; only data rows are validated.
        For Each vRow As GridViewRow In gvList.Rows
            If vRow.RowType = DataControlRowType.DataRow Then
                ' Only custom line fields of numeric data type are checked here. A field with
                ' validation type "N" is read from its txtU_ textbox, and one with "V" from its
                ' cboU_ dropdown. Both controls are located by the field's aliasID.
                For Each vFld As DataRow In vLineFields.Rows
                    If vFld("dataType") = "N" Then
                        Dim vBox As TextBox = TryCast(vRow.Cells(0).FindControl("txtU_" & vFld("aliasID")), TextBox)
                        Dim vCbo As DropDownList = TryCast(vRow.Cells(0).FindControl("cboU_" & vFld("aliasID")), DropDownList)
                        ' The first failing field stops the whole click with a message naming the
                        ' field's description (quotes stripped), before anything is written.
                        If (vFld("validationType") = "N" AndAlso IsNumeric(vBox.Text) = False) OrElse (vFld("validationType") = "V" AndAlso IsNumeric(vCbo.SelectedValue) = False) Then
                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(vFld("descr"), "'", ""), "Invalid entry")
                            Exit Sub
                        End If
                    End If
                Next
                ' Item code from the second cell with single quotes removed; it is used only in
                ' the messages below.
                Dim vItemcd As String = Replace(vRow.Cells(1).Text, "'", "")
                Dim vQty As String = TryCast(vRow.Cells(0).FindControl("txtItemQty"), TextBox).Text
                ' Quantity must be numeric on every row, including zero-quantity ones. The second
                ' pass compares and multiplies the quantity text as a number for every row.
                If IsNumeric(vQty) = False Then
                    ShowPopupMessage("You have entered an invalid quantity for item code " & vItemcd, "Invalid quantity")
                    Exit Sub
                End If
                Dim vDimMsg As String = ""
                ' ValidateDimension fills vDimMsg with the text to show when it returns False.
                If ValidateDimension(vRow, gvList, vDimMsg) = False Then
                    ShowPopupMessage(vDimMsg, "No Entry")
                    Exit Sub
                End If
                ' Items per unit, unit price and discount percent are checked only on rows with a
                ' positive quantity, the same rows the second pass writes. For example, a row with
                ' quantity 0 and an empty price passes here and is left untouched below.
                If CDbl(vQty) > 0 Then
                    If IsNumeric(TryCast(vRow.Cells(0).FindControl("txtItemsPerUnit"), TextBox).Text) = False Then
                        ShowPopupMessage("You have entered an invalid Items per Unit for item code " & vItemcd, "Invalid Items per Unit")
                        Exit Sub
                    End If
                    If IsNumeric(TryCast(vRow.Cells(0).FindControl("txtUnitPrice"), TextBox).Text) = False Then
                        ShowPopupMessage("You have entered an invalid Unit Price for item code " & vItemcd, "Invalid unit price")
                        Exit Sub
                    End If
                    If IsNumeric(TryCast(vRow.Cells(0).FindControl("txtDiscount"), TextBox).Text) = False Then
                        ShowPopupMessage("You have entered an invalid Discount % for item code " & vItemcd, "Invalid Discount %")
                        Exit Sub
                    End If
                End If
            End If
        Next

        ' Removes slot 1's existing discount line from this transaction number, branch and user,
        ' so the rebuild below does not add a second copy. The item code matched is that of the
        ' earliest-added item with the slot's name, which is the same item the inserts use. These
        ' deletes run for every document type, while the rebuild only runs for Item documents.
        If Trim(bpgroup1) <> "" Then
            sql = "Delete from invoicel Where transNo='" & Session("transNo") & "'" & _
                     "       and brCode = '" & Session("brcode") & "'" & _
                     "       and usercd = '" & Session("usercd") & "'" & _
                     "       and itemcd = (select itmcode from item where itmnme = '" & Replace(bpgroup1, "'", "''") & "' order by dtadded limit 1) "
            b.RunSQL(sql, Session("dbName"))
        End If

        ' The same delete for slot 2. Each slot is handled on its own, so a customer with slots 1
        ' and 3 named and slot 2 empty gets exactly two deletes.
        If Trim(bpgroup2) <> "" Then
            sql = "Delete from invoicel Where transNo='" & Session("transNo") & "'" & _
                     "       and brCode = '" & Session("brcode") & "'" & _
                     "       and usercd = '" & Session("usercd") & "'" & _
                     "       and itemcd = (select itmcode from item where itmnme = '" & Replace(bpgroup2, "'", "''") & "' order by dtadded limit 1) "
            b.RunSQL(sql, Session("dbName"))
        End If

        ' Slot 3's delete. The subquery picks one item code by dtadded order, so only lines
        ' carrying that one code are removed, even if other items share the name.
        If Trim(bpgroup3) <> "" Then
            sql = "Delete from invoicel Where transNo='" & Session("transNo") & "'" & _
                     "       and brCode = '" & Session("brcode") & "'" & _
                     "       and usercd = '" & Session("usercd") & "'" & _
                     "       and itemcd = (select itmcode from item where itmnme = '" & Replace(bpgroup3, "'", "''") & "' order by dtadded limit 1) "
            b.RunSQL(sql, Session("dbName"))
        End If

        ' Slot 4's delete, scoped like the others by Session("transNo"), which is an empty string
        ' for a draft, together with branch and user.
        If Trim(bpgroup4) <> "" Then
            sql = "Delete from invoicel Where transNo='" & Session("transNo") & "'" & _
                     "       and brCode = '" & Session("brcode") & "'" & _
                     "       and usercd = '" & Session("usercd") & "'" & _
                     "       and itemcd = (select itmcode from item where itmnme = '" & Replace(bpgroup4, "'", "''") & "' order by dtadded limit 1) "
            b.RunSQL(sql, Session("dbName"))
        End If

        ' Slot 5's delete. Slots 5 to 8 have no discount percentage of their own, but their
        ' earlier lines are still cleared whenever the slot is named.
        If Trim(bpgroup5) <> "" Then
            sql = "Delete from invoicel Where transNo='" & Session("transNo") & "'" & _
                     "       and brCode = '" & Session("brcode") & "'" & _
                     "       and usercd = '" & Session("usercd") & "'" & _
                     "       and itemcd = (select itmcode from item where itmnme = '" & Replace(bpgroup5, "'", "''") & "' order by dtadded limit 1) "
            b.RunSQL(sql, Session("dbName"))
        End If

        ' Slot 6's delete, following the same pattern.
        If Trim(bpgroup6) <> "" Then
            sql = "Delete from invoicel Where transNo='" & Session("transNo") & "'" & _
                     "       and brCode = '" & Session("brcode") & "'" & _
                     "       and usercd = '" & Session("usercd") & "'" & _
                     "       and itemcd = (select itmcode from item where itmnme = '" & Replace(bpgroup6, "'", "''") & "' order by dtadded limit 1) "
            b.RunSQL(sql, Session("dbName"))
        End If

        ' Slot 7's delete, following the same pattern.
        If Trim(bpgroup7) <> "" Then
            sql = "Delete from invoicel Where transNo='" & Session("transNo") & "'" & _
                     "       and brCode = '" & Session("brcode") & "'" & _
                     "       and usercd = '" & Session("usercd") & "'" & _
                     "       and itemcd = (select itmcode from item where itmnme = '" & Replace(bpgroup7, "'", "''") & "' order by dtadded limit 1) "
            b.RunSQL(sql, Session("dbName"))
        End If

        ' Slot 8's delete. After this, none of the named slots has a stored discount line for this
        ' transaction until the rebuild inserts new ones.
        If Trim(bpgroup8) <> "" Then
            sql = "Delete from invoicel Where transNo='" & Session("transNo") & "'" & _
                     "       and brCode = '" & Session("brcode") & "'" & _
                     "       and usercd = '" & Session("usercd") & "'" & _
                     "       and itemcd = (select itmcode from item where itmnme = '" & Replace(bpgroup8, "'", "''") & "' order by dtadded limit 1) "
            b.RunSQL(sql, Session("dbName"))
        End If

        'set ocr and custom fields
        For Each gvrow As GridViewRow In gvList.Rows
            ' Second pass over the grid. By now every data row has passed the checks above.
            If gvrow.RowType = DataControlRowType.DataRow Then


                ' The raw item code text. Quotes are stripped only where it is placed into
                ' messages.
                Dim itmcd As String = gvrow.Cells(1).Text
                ' Each editable control is paired with a label holding the value the grid was
                ' loaded with, for example txtItemQty with lblItemQty. These pairs feed the change
                ' tests below and the discount conversion.
                Dim txtdescr As TextBox = TryCast(gvrow.Cells(0).FindControl("txtDescription"), TextBox)
                Dim lblItmnm As Label = TryCast(gvrow.Cells(0).FindControl("lblDescription"), Label)
                Dim txtUprice As TextBox = TryCast(gvrow.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblUprice As Label = TryCast(gvrow.Cells(0).FindControl("lblUnitPrice"), Label)
                Dim txtQty As TextBox = TryCast(gvrow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblqty As Label = TryCast(gvrow.Cells(0).FindControl("lblItemQty"), Label)
                ' The BOM id and class decide below whether the line is a BOM finished good whose
                ' raw-material lines must be rescaled.
                Dim lblBomClass As Label = TryCast(gvrow.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(gvrow.Cells(0).FindControl("lblBomID"), Label)
                Dim cboTaxCode As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim lblTaxCode As Label = TryCast(gvrow.Cells(0).FindControl("lblTaxCode"), Label)
                Dim cboGvUoM As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboGvUom"), DropDownList)
                Dim lblGvUoM As Label = TryCast(gvrow.Cells(0).FindControl("lblUOM"), Label)
                Dim txtGvUoM As TextBox = CType(gvrow.Cells(0).FindControl("txtUOM"), TextBox)
                Dim lblItmPerUnit As Label = CType(gvrow.Cells(0).FindControl("lblItemsPerUnit"), Label)
                Dim txtItmPerUnit As TextBox = CType(gvrow.Cells(0).FindControl("txtItemsPerUnit"), TextBox)
                Dim cboWarehouse As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim lblOldWarehouse As Label = TryCast(gvrow.Cells(0).FindControl("lblWrhse"), Label)
                Dim txtDiscount As TextBox = TryCast(gvrow.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim lblDiscount As Label = TryCast(gvrow.Cells(0).FindControl("lblDiscount"), Label)
                Dim txtDiscAmount As TextBox = TryCast(gvrow.Cells(0).FindControl("txtDiscountAmount"), TextBox)
                Dim lblDiscountAmount As Label = TryCast(gvrow.Cells(0).FindControl("lblDiscountAmount"), Label)

                'compute unit price and discunt conversion
                If IsNumeric(txtDiscount.Text) And IsNumeric(txtDiscAmount.Text) And IsNumeric(txtUprice.Text) Then
                    ' Decides whether the percent or the amount wins. Trace with price 200.
                    ' Percent changed from the loaded 0 to 10: the amount becomes 20. Percent
                    ' unchanged at 10 with amount 0: the amount becomes 20. Percent unchanged at
                    ' 10 with amount 30: the percent becomes 15, so the amount wins. Percent 0
                    ' with amount 30: the percent becomes 15. Both 0: nothing changes.
                    If CDbl(txtDiscount.Text) <> CDbl(lblDiscount.Text) Then
                        ' A changed discount percent sets the amount.
                        txtDiscAmount.Text = txtUprice.Text * (txtDiscount.Text / 100)
                    ElseIf txtDiscount.Text > 0 Then
                        If txtDiscAmount.Text = 0 Then
                            ' A positive percent with no amount yet fills the amount from the unit
                            ' price, e.g. 10% of 200 is 20.
                            txtDiscAmount.Text = txtUprice.Text * (txtDiscount.Text / 100)
                        Else
                            ' The amount is expressed as a share of the unit price, e.g. 30 of 200
                            ' gives 15.
                            txtDiscount.Text = txtDiscAmount.Text / txtUprice.Text * 100
                        End If
                    Else
                        If txtDiscAmount.Text > 0 Then
                            'compute discount percent
                            txtDiscount.Text = txtDiscAmount.Text / txtUprice.Text * 100
                        End If
                    End If
                End If
                ' The cell at index 15 holds the hidden labels for item group, inventory UoM and
                ' the line's invlID.
                Dim lblFgGroup As Label = TryCast(gvrow.Cells(15).FindControl("lblItemGroup"), Label)
                Dim lblInvUoM As Label = TryCast(gvrow.Cells(15).FindControl("lblInventoryUoM"), Label)

                Dim xID As Label = TryCast(gvrow.Cells(15).FindControl("lblID"), Label)
                ' invlID of the stored line. Each UPDATE below targets exactly this row.
                Dim invID As String = xID.Text

                ' The five cost-code textboxes, each paired with a label holding its loaded value.
                ' All five are written back to ocrCode to ocrCode5.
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

                ' Row-level flags. A VAT-inclusive value of "Y" means the unit price already
                ' contains VAT; withholding is computed only when its flag is "Y".
                Dim cboVatInc As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboVATInc"), DropDownList)
                Dim lblGvVATInc As Label = TryCast(gvrow.Cells(0).FindControl("lblVATInc"), Label)

                Dim cboWtax As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboGvWtax"), DropDownList)
                Dim lblWTax As Label = TryCast(gvrow.Cells(0).FindControl("lblGvWtax"), Label)

                ' fieldHead collects one "U_alias = 'value'," fragment per custom line field and
                ' is spliced into the middle of the UPDATE. Each fragment ends with a separator so
                ' the next column stays valid. Example: an alpha field Color with "Red" and a
                ' numeric field Size with "3" give "U_Color = 'Red',U_Size = '3',".
                Dim fieldHead As String = ""
                For Each drField In vLineFields.Rows
                    ' Alpha fields are written as trimmed text with single quotes doubled, taken
                    ' from the textbox or the dropdown according to validation type.
                    If drField.Item("dataType") = "A" Then
                        Select Case drField.Item("validationType")
                            Case "N"
                                Dim txtField As TextBox = TryCast(gvrow.Cells(0).FindControl("txtU_" & drField.Item("aliasID")), TextBox)
                                ' The first and later branches produce the same text, because
                                ' fieldHead starts empty and concatenating onto an empty string
                                ' adds nothing.
                                If Trim(fieldHead) = "" Then
                                    fieldHead = "U_" & drField.Item("aliasID") & " = '" & Trim(Replace(txtField.Text, "'", "''")) & "',"
                                Else
                                    fieldHead = fieldHead & "U_" & drField.Item("aliasID") & " = '" & Trim(Replace(txtField.Text, "'", "''")) & "',"
                                End If
                            Case "V"
                                Dim cboField As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboU_" & drField.Item("aliasID")), DropDownList)
                                If Trim(fieldHead) = "" Then
                                    fieldHead = "U_" & drField.Item("aliasID") & " = '" & Trim(Replace(cboField.SelectedValue, "'", "''")) & "',"
                                Else
                                    fieldHead = fieldHead & "U_" & drField.Item("aliasID") & " = '" & Trim(Replace(cboField.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf drField.Item("dataType") = "N" Then
                        ' Numeric fields are written through CDbl. The IsNumeric guard mirrors the
                        ' validation pass, and a value failing it is left out of the SET list, so
                        ' that column keeps its stored value.
                        Select Case drField.Item("validationType")
                            Case "N"
                                Dim txtField As TextBox = TryCast(gvrow.Cells(0).FindControl("txtU_" & drField.Item("aliasID")), TextBox)
                                If IsNumeric(txtField.Text) Then
                                    If Trim(fieldHead) = "" Then
                                        fieldHead = "U_" & drField.Item("aliasID") & " = '" & CDbl(txtField.Text) & "',"
                                    Else
                                        fieldHead = fieldHead & "U_" & drField.Item("aliasID") & " = '" & CDbl(txtField.Text) & "',"
                                    End If
                                End If
                            Case "V"
                                Dim cboField As DropDownList = TryCast(gvrow.Cells(0).FindControl("cboU_" & drField.Item("aliasID")), DropDownList)
                                If IsNumeric(cboField.SelectedValue) Then
                                    If Trim(fieldHead) = "" Then
                                        ' The dropdown variant appends ", " rather than ","; both
                                        ' are valid separators in the SET list.
                                        fieldHead = "U_" & drField.Item("aliasID") & " = '" & CDbl(cboField.SelectedValue) & "', "
                                    Else
                                        fieldHead = fieldHead & "U_" & drField.Item("aliasID") & " = '" & CDbl(cboField.SelectedValue) & "', "
                                    End If
                                End If
                        End Select
                    End If
                Next


                ' Only lines with a positive quantity are recomputed and written; rows at zero or
                ' below keep their stored values. The quantity text was checked as numeric in the
                ' first pass, so this comparison converts it to a number.
                If txtQty.Text > 0 Then
                    ' BOM finished-good lines (bomID above zero and class "FG") take this branch,
                    ' so their raw-material lines can be rescaled after the update. Every other
                    ' positive line goes to the Else branch.
                    If lblBomID.Text > 0 And UCase(lblBomClass.Text) = "FG" Then


                        ' These checks mirror the first pass. The discount conversion above may
                        ' have rewritten txtDiscount, which the later check re-tests.
                        If IsNumeric(txtQty.Text) = False Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itmcd, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        If IsNumeric(txtUprice.Text) = False Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itmcd, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                        If IsNumeric(txtDiscount.Text) = False Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itmcd, "'", ""), "Invalid Discount %")
                            Exit Sub
                        End If

                        ' The enclosing block already requires a quantity above zero, so the final
                        ' "txtQty.Text > 0" term makes this test true for every row that gets
                        ' here. As a result, every positive finished-good line is rewritten
                        ' whether or not it was edited.
                        If txtQty.Text <> lblqty.Text Or txtUprice.Text <> lblUprice.Text Or txtDiscount.Text <> lblDiscount.Text Or cboTaxCode.SelectedValue <> lblTaxCode.Text Or cboGvUoM.SelectedValue <> lblGvUoM.Text Or txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Or Trim(txtdescr.Text) <> Trim(lblItmnm.Text) Or cboWarehouse.SelectedValue <> lblOldWarehouse.Text Or txtQty.Text > 0 Then
                            If IsNumeric(txtQty.Text) = False Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itmcd, "'", ""), "Invalid quantity")
                                Exit Sub
                            End If
                            If IsNumeric(txtUprice.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itmcd, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If
                            If IsNumeric(txtDiscount.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itmcd, "'", ""), "Invalid Discount %")
                                Exit Sub
                            End If

                            'set values
                            Dim gvLocalPrice As Double = 0
                            ' For PHP the unit price is already local. For other currencies, a
                            ' non-numeric or zero exchange rate is replaced with "1" in the
                            ' textbox itself. That keeps the CDbl conversion and the foreign-total
                            ' multiplication working for this row and for every later use of the
                            ' field in this click.
                            If cboCurrency.SelectedValue = "PHP" Then
                                gvLocalPrice = txtUprice.Text
                            Else
                                If IsNumeric(txtExchangeRate.Text) = False Then
                                    txtExchangeRate.Text = "1"
                                End If
                                If txtExchangeRate.Text = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                gvLocalPrice = txtUprice.Text * txtExchangeRate.Text
                            End If

                            ' Per-line working values. They are declared inside the branch, so
                            ' nothing carries over from the previous row.
                            Dim gvUOMQty As Double = 1
                            Dim gvUoMCode As String = ""
                            Dim gvInvUoM As String = ""
                            Dim gvLocalTotal As Double = 0
                            Dim gvTaxCode As String = ""
                            Dim gvTaxType As String = ""
                            Dim gvTaxAmount As Double = 0
                            Dim gvLineTotalLocal As Double = 0
                            ' currencyCode is always written as "PHP", while lineCurrency takes
                            ' the selected currency.
                            Dim gvlinecurrency As String = "PHP"
                            Dim gvLineTotalForeign As Double = 0
                            Dim gvWtaxCode As String = ""
                            Dim WTaxRate As Double = 0

                            Dim dtTax As New DataTable
                            'get taxcode
                            sql = "select  ifnull(t.name,'') as taxName," & _
                                  "         ifnull((SELECT wTCode from customer where code='" & SqlText(txtCustomerCode.Text) & "'),'') as wTCode, " & _
                                  "         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & Replace(Trim(cboTaxCode.SelectedValue), "'", "''") & "' "
                            ' Looks up the row's tax code in TaxGroup and returns its rate (0 when
                            ' NULL) together with the customer's withholding code wTCode. When no
                            ' row matches, gvTaxType stays empty, the line becomes "E" and it
                            ' carries no tax.
                            dtTax = b.GetSQLQuery(sql, Session("dbName"))

                            For Each drTax In dtTax.Rows
                                gvTaxType = cboTaxCode.SelectedValue
                                gvTaxAmount = drTax.Item("rate")
                                gvWtaxCode = drTax("wTCode")
                                ' Session("taxrate") ends up holding the rate of the last
                                ' processed line that found a tax row.
                                Session("taxrate") = gvTaxAmount
                            Next

                            ' "L" lines are taxed and "E" lines are not. The choice depends on
                            ' whether a TaxGroup row was found, not on the rate, so an "L" line
                            ' with rate 0 still gets no tax below.
                            If Trim(gvTaxType) = "" Then
                                gvTaxCode = "E"
                            Else
                                gvTaxCode = "L"
                            End If

                            ' Service documents carry no units of measure, so the UoM fields are
                            ' cleared and items per unit is fixed at 1.
                            If cboDocType.SelectedValue = "Service" Then
                                gvUoMCode = ""
                                gvInvUoM = ""
                                gvUOMQty = 1
                            Else
                                ' A loaded UoM of "-1" marks a line whose unit is typed freely in
                                ' txtUOM. Otherwise the unit code is the part of the dropdown
                                ' value before the first "<": a value such as "BOX<12" gives
                                ' "BOX", and a value with no "<" is used whole.
                                If lblGvUoM.Text = "-1" Then
                                    gvUoMCode = Trim(txtGvUoM.Text)
                                Else

                                    Dim splitGv As String() = cboGvUoM.SelectedValue.Split(New Char() {"<"c})
                                    gvUoMCode = splitGv(0)

                                End If
                                gvInvUoM = lblInvUoM.Text
                                ' The items-per-unit text is converted to Double and written as
                                ' ItemsPerUnit.
                                gvUOMQty = txtItmPerUnit.Text
                            End If

                            ' The whole line's discount: the per-unit discount amount times the
                            ' quantity, e.g. 20 off each of 3 units gives 60.
                            gvLocalTotal = txtDiscAmount.Text * txtQty.Text
                            ' Tax applies only when a rate was found and the line is "L". With
                            ' VAT-inclusive pricing, the VAT is taken out of the discounted gross:
                            ' price 112, qty 1, no discount and rate 12 give 112 − 112/1.12 = 12.
                            ' With exclusive pricing it is added on: a net of 100 at 12% gives 12.
                            If gvTaxAmount > 0 And gvTaxCode = "L" Then
                                If UCase(cboVatInc.SelectedValue) = "Y" Then
                                    gvTaxAmount = ((txtUprice.Text * txtQty.Text) - gvLocalTotal) - (((txtUprice.Text * txtQty.Text) - gvLocalTotal) / (1 + (gvTaxAmount / 100)))
                                Else
                                    gvTaxAmount = ((txtUprice.Text * txtQty.Text) - gvLocalTotal) * (gvTaxAmount / 100)
                                End If
                            Else
                                gvTaxAmount = 0
                            End If

                            ' Withholding applies only when the row's flag is "Y". The rate comes
                            ' from the withholdingtax entry for the customer's wTCode with the
                            ' latest effective date before now. With no such entry the amount
                            ' stays 0.
                            If cboWtax.SelectedValue = "Y" Then
                                Dim dtwTax As New DataTable
                                sql = "Select Rate," & _
                                      "        category," & _
                                      "        BaseType FRom withholdingtax Where wtcode = '" & Replace(gvWtaxCode, "'", "''") & "'" & _
                                      "    and effecDate < now() Order by effecdate desc Limit 1"
                                dtwTax = b.GetSQLQuery(sql, Session("dbName"))
                                For Each drWTax In dtwTax.Rows
                                    ' Base type "N" leaves VAT out of the base, and any other base
                                    ' type includes it. Continuing the 12% example with a 2% rate:
                                    ' an inclusive 112 gives (112 − 12) × 2% = 2 under "N" and 112
                                    ' × 2% = 2.24 otherwise. An exclusive 100 gives 100 × 2% = 2
                                    ' under "N" and (100 + 12) × 2% = 2.24 otherwise.
                                    If Trim(drWTax.Item("BaseType")) = "N" Then
                                        If UCase(cboVatInc.SelectedValue) = "Y" Then
                                            WTaxRate = ((txtUprice.Text * txtQty.Text) - gvLocalTotal - gvTaxAmount) * (CDbl(drWTax.Item("rate")) / 100)
                                        Else
                                            WTaxRate = ((txtUprice.Text * txtQty.Text) - gvLocalTotal) * (CDbl(drWTax.Item("rate")) / 100)
                                        End If
                                    Else
                                        If UCase(cboVatInc.SelectedValue) = "Y" Then
                                            WTaxRate = ((((txtUprice.Text * txtQty.Text) - gvLocalTotal)) * (CDbl(drWTax.Item("rate")) / 100))
                                        Else
                                            WTaxRate = ((((txtUprice.Text * txtQty.Text) - gvLocalTotal) + gvTaxAmount) * (CDbl(drWTax.Item("rate")) / 100))
                                        End If
                                    End If
                                    If Trim(drWTax.Item("category")) = "I" Then
                                        WTaxRate = WTaxRate
                                    Else
                                        WTaxRate = WTaxRate
                                    End If
                                Next
                            Else
                                WTaxRate = 0
                            End If

                            ' The stored line total is the discounted gross including VAT in both
                            ' cases: inclusive prices already contain it, and exclusive ones add
                            ' gvTaxAmount. Example: price 100 exclusive, qty 2, 10 off each, rate
                            ' 12 gives 180 + 21.6 = 201.6.
                            If UCase(cboVatInc.SelectedValue) = "Y" Then
                                gvLineTotalLocal = (txtUprice.Text * txtQty.Text) - gvLocalTotal
                            Else
                                gvLineTotalLocal = ((txtUprice.Text * txtQty.Text) - gvLocalTotal) + gvTaxAmount
                            End If
                            ' The foreign total is the local total multiplied by the value in the
                            ' exchange-rate textbox.
                            gvLineTotalForeign = gvLineTotalLocal * txtExchangeRate.Text
                            ' Writes every recomputed value to the one row identified by invID.
                            ' fieldHead sits between inventoryUOM and ItemsPerUnit. It is empty
                            ' when no custom field contributes; otherwise it ends with a
                            ' separator, so ItemsPerUnit follows correctly.
                            sql = "Update invoicel set " & _
                                  "  itemnm = '" & SqlText(Trim(txtdescr.Text)) & "', " & _
                                  "  unitprice = '" & CDbl(txtUprice.Text) & "', " & _
                                  "  currencyCode  = '" & gvlinecurrency & "', " & _
                                  "  exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  "  qty = '" & CDbl(txtQty.Text) & "', " & _
                                  "  wrhse = '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                  "  UoMCode = '" & SqlText(gvUoMCode) & "', " & _
                                  "  discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                  "  discountamount = '" & CDbl(txtDiscAmount.Text) & "', " & _
                                  "  inventoryUOM = '" & Replace(gvInvUoM, "'", "''") & "', " & _
                                  fieldHead & _
                                  "  ItemsPerUnit = '" & gvUOMQty & "', " & _
                                  "  taxCode = '" & Replace(gvTaxType, "'", "''") & "', " & _
                                  "  taxAmount = '" & gvTaxAmount & "', " & _
                                  "  lineTotalLocal = '" & gvLineTotalLocal & "', " & _
                                  "  lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "  lineTotalForeign = '" & gvLineTotalForeign & "', " & _
                                  "  Wtax = '" & Replace(cboWtax.SelectedValue, "'", "''") & "', " & _
                                  "  WtaxAmount = '" & WTaxRate & "', " & _
                                  "  vatinc = '" & Replace(cboVatInc.SelectedValue, "'", "''") & "', " & _
                                  "  ocrCode = '" & Trim(SqlText(txtOcrCode.Text)) & "', " & _
                                  "  ocrCode2 = '" & Trim(SqlText(txtOcrCode2.Text)) & "', " & _
                                  "  ocrCode3 = '" & Trim(SqlText(txtOcrCode3.Text)) & "', " & _
                                  "  ocrCode4 = '" & Trim(SqlText(txtOcrCode4.Text)) & "', " & _
                                  "  ocrCode5 = '" & Trim(SqlText(txtOcrCode5.Text)) & "' " & _
                                  "where invlID = '" & Replace(invID, "'", "''") & "' "
                            b.RunSQL(sql, Session("dbName"))

                            ' Rescales this BOM's raw-material lines. Each RM line with a matching
                            ' bomID, whose item appears in bomrawmaterials for that BOM, gets the
                            ' finished-good quantity times its per-unit BOM quantity: 3 finished
                            ' units with a component quantity of 2 give 6. Only lines with an
                            ' empty transno for this branch and user are touched.
                            sql = "Update invoicel ln " & _
                                  "JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode  " & _
                                  "set  " & _
                                  " ln.qty = (" & CDbl(txtQty.Text) & " * b.qty) " & _
                                  "where ln.transno=''" & _
                                  "       and ln.brcode='" & Session("brcode") & "' " & _
                                  "       and ln.usercd='" & Session("usercd") & "' " & _
                                  "       and ln.bomID='" & Replace(lblBomID.Text, "'", "''") & "' " & _
                                  "       and ln.bomClass='RM' "
                            b.RunSQL(sql, Session("dbName"))
                        End If
                    Else
                        ' The same always-true test as the finished-good branch, with the
                        ' warehouse compared in a different position, so every positive
                        ' non-finished-good line is rewritten.
                        If txtQty.Text <> lblqty.Text Or txtUprice.Text <> lblUprice.Text Or txtDiscount.Text <> lblDiscount.Text Or cboTaxCode.SelectedValue <> lblTaxCode.Text Or cboWarehouse.SelectedValue <> lblOldWarehouse.Text Or cboGvUoM.SelectedValue <> lblGvUoM.Text Or txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Or Trim(txtdescr.Text) <> Trim(lblItmnm.Text) Or txtQty.Text > 0 Then
                            If IsNumeric(txtQty.Text) = False Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itmcd, "'", ""), "Invalid quantity")
                                Exit Sub
                            End If

                            ' Items per unit is checked here as well, because it is converted into
                            ' gvUOMQty and written as ItemsPerUnit.
                            If IsNumeric(txtItmPerUnit.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Items per Unit for item code " & Replace(itmcd, "'", ""), "Invalid Items per Unit")
                                Exit Sub
                            End If
                            If IsNumeric(txtUprice.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itmcd, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If
                            If IsNumeric(txtDiscount.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itmcd, "'", ""), "Invalid Discount %")
                                Exit Sub
                            End If

                            'set values
                            Dim gvLocalPrice As Double = 0
                            ' The same exchange-rate handling as the finished-good branch: a bad
                            ' or zero rate becomes "1" in the textbox for non-PHP currencies.
                            If cboCurrency.SelectedValue = "PHP" Then
                                gvLocalPrice = txtUprice.Text
                            Else
                                If IsNumeric(txtExchangeRate.Text) = False Then
                                    txtExchangeRate.Text = "1"
                                End If
                                If txtExchangeRate.Text = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                gvLocalPrice = txtUprice.Text * txtExchangeRate.Text
                            End If

                            Dim gvUOMQty As Double = 1
                            Dim gvUoMCode As String = ""
                            Dim gvInvUoM As String = ""
                            Dim gvLocalTotal As Double = 0
                            Dim gvTaxCode As String = ""
                            Dim gvTaxType As String = ""
                            Dim gvTaxAmount As Double = 0
                            Dim gvLineTotalLocal As Double = 0
                            Dim gvlinecurrency As String = "PHP"
                            Dim gvLineTotalForeign As Double = 0
                            Dim gvWtaxCode As String = ""
                            Dim WTaxRate As Double = 0

                            Dim dtTax As New DataTable
                            'get taxcode
                            sql = "select  ifnull(t.name,'') as taxName," & _
                                  "         ifnull((SELECT wTCode from customer where code='" & SqlText(txtCustomerCode.Text) & "'),'') as wTCode, " & _
                                  "         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & Replace(Trim(cboTaxCode.SelectedValue), "'", "''") & "' "
                            ' The same TaxGroup lookup as the finished-good branch; an unknown or
                            ' empty code leaves the line untaxed.
                            dtTax = b.GetSQLQuery(sql, Session("dbName"))

                            For Each drTax In dtTax.Rows
                                gvTaxType = cboTaxCode.SelectedValue
                                gvTaxAmount = drTax.Item("rate")
                                gvWtaxCode = drTax("wTCode")
                                Session("taxrate") = gvTaxAmount
                            Next

                            If Trim(gvTaxType) = "" Then
                                gvTaxCode = "E"
                            Else
                                gvTaxCode = "L"
                            End If

                            ' The same unit-of-measure rules: Service documents have no units,
                            ' "-1" means a typed unit, and otherwise the dropdown value is cut at
                            ' the first "<".
                            If cboDocType.SelectedValue = "Service" Then
                                gvUoMCode = ""
                                gvInvUoM = ""
                                gvUOMQty = 1
                            Else
                                If lblGvUoM.Text = "-1" Then
                                    gvUoMCode = Trim(txtGvUoM.Text)
                                Else
                                    Dim splitGv As String() = cboGvUoM.SelectedValue.Split(New Char() {"<"c})
                                    gvUoMCode = splitGv(0)

                                End If

                                gvInvUoM = lblInvUoM.Text
                                gvUOMQty = txtItmPerUnit.Text
                            End If

                            ' The whole-line discount, as in the finished-good branch: the
                            ' per-unit amount times the quantity.
                            gvLocalTotal = (txtDiscAmount.Text) * (txtQty.Text)
                            ' The same VAT rules: an inclusive price removes VAT from the
                            ' discounted gross, and an exclusive price adds rate × net.
                            If gvTaxAmount > 0 And gvTaxCode = "L" Then
                                If UCase(cboVatInc.SelectedValue) = "Y" Then
                                    gvTaxAmount = ((txtUprice.Text * txtQty.Text) - gvLocalTotal) - (((txtUprice.Text * txtQty.Text) - gvLocalTotal) / (1 + (gvTaxAmount / 100)))
                                Else
                                    gvTaxAmount = ((txtUprice.Text * txtQty.Text) - gvLocalTotal) * (gvTaxAmount / 100)
                                End If
                            Else
                                gvTaxAmount = 0
                            End If

                            ' The same withholding rules: the "N" base leaves VAT out and other
                            ' bases include it.
                            If cboWtax.SelectedValue = "Y" Then
                                Dim dtwTax As New DataTable
                                sql = "Select Rate," & _
                                      "        category," & _
                                      "        BaseType FRom withholdingtax Where wtcode = '" & Replace(gvWtaxCode, "'", "''") & "'" & _
                                      "    and effecDate < now() Order by effecdate desc Limit 1"
                                dtwTax = b.GetSQLQuery(sql, Session("dbName"))
                                For Each drWTax In dtwTax.Rows
                                    If Trim(drWTax.Item("BaseType")) = "N" Then
                                        If UCase(cboVatInc.SelectedValue) = "Y" Then
                                            WTaxRate = ((((txtUprice.Text * txtQty.Text) - gvLocalTotal) - gvTaxAmount)) * (CDbl(drWTax.Item("rate")) / 100)
                                        Else
                                            WTaxRate = ((((txtUprice.Text * txtQty.Text) - gvLocalTotal))) * (CDbl(drWTax.Item("rate")) / 100)
                                        End If
                                    Else
                                        If UCase(cboVatInc.SelectedValue) = "Y" Then
                                            WTaxRate = (((txtUprice.Text * txtQty.Text) - gvLocalTotal)) * (CDbl(drWTax.Item("rate")) / 100)
                                        Else
                                            WTaxRate = ((((txtUprice.Text * txtQty.Text) - gvLocalTotal) + gvTaxAmount)) * (CDbl(drWTax.Item("rate")) / 100)
                                        End If
                                    End If
                                    If Trim(drWTax.Item("category")) = "I" Then
                                        WTaxRate = WTaxRate
                                    Else
                                        WTaxRate = WTaxRate
                                    End If
                                Next
                            Else
                                WTaxRate = 0
                            End If

                            ' The same line-total rule, so the stored total includes VAT under
                            ' both VAT modes.
                            If UCase(cboVatInc.SelectedValue) = "Y" Then
                                gvLineTotalLocal = (txtUprice.Text * txtQty.Text) - gvLocalTotal
                            Else
                                gvLineTotalLocal = ((txtUprice.Text * txtQty.Text) - gvLocalTotal) + gvTaxAmount
                            End If
                            gvLineTotalForeign = gvLineTotalLocal * txtExchangeRate.Text
                            ' The same UPDATE as the finished-good branch, except that fieldHead
                            ' sits after taxCode. No raw-material rescale follows, because the
                            ' line is not a BOM finished good.
                            sql = "Update invoicel set " & _
                                  "  itemnm = '" & SqlText(Trim(txtdescr.Text)) & "', " & _
                                  "  unitprice = '" & CDbl(txtUprice.Text) & "', " & _
                                  "  currencyCode  = '" & gvlinecurrency & "', " & _
                                  "  exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  "  qty = '" & CDbl(txtQty.Text) & "', " & _
                                  "  wrhse = '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                  "  UoMCode = '" & SqlText(gvUoMCode) & "', " & _
                                  "  discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                  "  discountamount = '" & CDbl(txtDiscAmount.Text) & "', " & _
                                  "  inventoryUOM = '" & Replace(gvInvUoM, "'", "''") & "', " & _
                                  "  ItemsPerUnit = '" & gvUOMQty & "', " & _
                                  "  taxCode = '" & Replace(gvTaxType, "'", "''") & "', " & _
                                  fieldHead & _
                                  "  taxAmount = '" & gvTaxAmount & "', " & _
                                  "  lineTotalLocal = '" & gvLineTotalLocal & "', " & _
                                  "  lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "  lineTotalForeign = '" & gvLineTotalForeign & "', " & _
                                  "  Wtax = '" & Replace(cboWtax.SelectedValue, "'", "''") & "', " & _
                                  "  WtaxAmount = '" & WTaxRate & "', " & _
                                  "  vatinc = '" & Replace(cboVatInc.SelectedValue, "'", "''") & "', " & _
                                  "  ocrCode = '" & Trim(SqlText(txtOcrCode.Text)) & "', " & _
                                  "  ocrCode2 = '" & Trim(SqlText(txtOcrCode2.Text)) & "', " & _
                                  "  ocrCode3 = '" & Trim(SqlText(txtOcrCode3.Text)) & "', " & _
                                  "  ocrCode4 = '" & Trim(SqlText(txtOcrCode4.Text)) & "', " & _
                                  "  ocrCode5 = '" & Trim(SqlText(txtOcrCode5.Text)) & "' " & _
                                  "where invlID = '" & Replace(invID, "'", "''") & "' "
                            b.RunSQL(sql, Session("dbName"))

                        End If
                    End If
                End If
            End If
        Next

        ' Discount lines are rebuilt only for Item documents, from the lines as stored after the
        ' updates above. For other document types, the deletions above are not followed by new
        ' discount lines.
        If cboDocType.SelectedValue = "Item" Then
            Dim dtItems As New DataTable
            ' Draft lines, which have no transaction number yet, are selected by empty transno,
            ' empty lnstatus, branch and user. A saved transaction's lines are selected by transno
            ' alone. Both queries leave out raw-material rows by keeping only non-BOM lines and
            ' BOM finished goods. Both sort by the three cost codes, so lines sharing a triple
            ' come together.
            If Session("transNo") = "" Then
                sql = "select p.serNo, " & _
                      "       p.itemcd, " & _
                      "       p.itemnm, " & _
                      "       p.qty, " & _
                      "       p.qty as openQty, " & _
                      "       ifnull(p.UoMCode,'') as UoMCode, " & _
                      "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                      "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                      "       ifnull(p.bomID,'0') as bomID, " & _
                      "       ifnull(p.bomClass,'') as bomClass, " & _
                      "       p.discount, " & _
                      "       p.inventoryUoM, " & _
                      "       p.ItemsPerUnit, " & _
                      "       p.taxCode, " & _
                      "       ifnull(p.taxAmount,0) as taxAmount, " & _
                      "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                      " else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                      "       p.lineCurrency, " & _
                      "       p.currencyCode, " & _
                      "       p.wrhse, " & _
                      "       p.invlID as id, " & _
                      "       p.ocrCode , " & _
                      "       p.ocrCode2, " & _
                      "       p.ocrCode3 " & _
                      "From invoicel p " & _
                      "Left Join Item I on p.itemcd = I.itmcode " & _
                      "where p.transno='' " & _
                      "       and p.lnstatus='' " & _
                      "       and p.brcode='" & Session("brcode") & "'" & _
                      "       and p.usercd='" & Session("usercd") & "' " & _
                      "       and ( " & _
                      "                (ifnull(p.bomID,'0') = 0) " & _
                      "                or " & _
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                      "           ) " & _
                      "Order by p.ocrCode, p.ocrCode2, p.ocrCode3 "
            Else
                sql = "select p.serNo, " & _
                      "       p.itemcd, " & _
                      "       p.itemnm, " & _
                      "       p.qty, " & _
                      "       p.qty as openQty, " & _
                      "       ifnull(p.UoMCode,'') as UoMCode, " & _
                      "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                      "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                      "       ifnull(p.bomID,'0') as bomID, " & _
                      "       ifnull(p.bomClass,'') as bomClass, " & _
                      "       p.discount, " & _
                      "       p.inventoryUoM, " & _
                      "       p.ItemsPerUnit, " & _
                      "       p.taxCode, " & _
                      "       ifnull(p.taxAmount,0) as taxAmount, " & _
                      "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                      " else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                      "       p.lineCurrency, " & _
                      "       p.currencyCode, " & _
                      "       p.wrhse, " & _
                      "       p.invlID as id, " & _
                      "       p.ocrCode, " & _
                      "       p.ocrCode2, " & _
                      "       p.ocrCode3 " & _
                      "From invoicel p " & _
                      "Left Join Item I on p.itemcd = I.itmcode " & _
                      "where p.transno='" & Session("transNo") & "' " & _
                      "       and ( " & _
                      "                (ifnull(p.bomID,'0') = 0) " & _
                      "                or " & _
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                      "           ) " & _
                      "Order by p.ocrCode, p.ocrCode2, p.ocrCode3 "
            End If
            ' Read once, before any discount line is inserted, so the lines inserted during the
            ' loop never feed back into the sums.
            dtItems = b.GetSQLQuery(sql, Session("dbName"))

            ' gvOcr, gvOcr2 and gvOcr3 hold the triple currently being summed, and the inserted
            ' discount lines are tagged with them.
            Dim gvOcr As String = ""
            Dim gvOcr2 As String = ""
            Dim gvOcr3 As String = ""

            ' True only until the first row has set the current triple.
            Dim gvOcrFirst As Boolean = True
            For Each dr In dtItems.Rows
                ' The price arrives as formatted text and is converted to Double along with the
                ' quantity. itmDiscAmount then becomes the line's gross, price times quantity, and
                ' GrossPrice starts equal to it before each discount reduces it in turn.
                Dim Unitprice As Double = dr.Item("uprice")
                Dim GrossPrice As Double = dr.Item("uprice")
                Dim qty As Double = dr.Item("qty")
                ' Reset to 0 on every row, so an unrecognised base for the first discount adds
                ' nothing.
                Dim discAmnt As Double = 0
                Dim itmDiscAmount As Double = 0

                itmDiscAmount = Unitprice * qty
                GrossPrice = itmDiscAmount

                ' The first row only records its triple. Nothing is inserted yet, because there
                ' are no totals to flush.
                If gvOcrFirst Then
                    gvOcrFirst = False
                    gvOcr = dr.Item("ocrCode")
                    gvOcr2 = dr.Item("ocrCode2")
                    gvOcr3 = dr.Item("ocrCode3")

                Else
                    ' When the triple changes, the totals gathered for the previous triple are
                    ' written as discount lines tagged with that triple. The totals are then
                    ' zeroed, and the new triple becomes current. Each code is trimmed before
                    ' comparing, so "A " and "A" count as the same.
                    If Trim(gvOcr) <> Trim(dr.Item("ocrCode")) Or Trim(gvOcr2) <> Trim(dr.Item("ocrCode2")) Or Trim(gvOcr3) <> Trim(dr.Item("ocrCode3")) Then
                        ' Slot 1's line for the finished triple. It copies the earliest-added item
                        ' named bpgroup1 into serno and itemcd and stores the summed discount as
                        ' unitprice with qty −1, bomID 0 and class FG, using the customer's VAT
                        ' group as taxCode. With a zero taxRate or taxCode "E", the total is the
                        ' negated sum. Otherwise VAT is added: a sum of 50 at 12% gives
                        ' lineTotalLocal −56 and taxAmount −6. If no item has that name, nothing
                        ' is inserted.
                        If Trim(bpgroup1) <> "" Then
                            sql = "Insert Into invoicel ( transno, " & _
                                  " brcode, " & _
                                  " usercd, " & _
                                  " serno, " & _
                                  " itemcd, " & _
                                  " itemnm, " & _
                                  " unitprice, " & _
                                  " itemsperunit, " & _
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
                                  "   SELECT         '" & Session("transNo") & "', " & _
                                  "        '" & Session("brcode") & "', " & _
                                  "       '" & Session("usercd") & "', " & _
                                  "       itmcode, " & _
                                  "       itmcode, " & _
                                  "       '" & Replace(Trim(bpgroup1), "'", "''") & "', " & _
                                  "       '" & gvBpGroup1 & "', " & _
                                  "       '1', " & _
                                  "       '-1', " & _
                                  "       '', " & _
                                  "       '', " & _
                                  "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                  "       now(), " & _
                                  "       '0', " & _
                                  "       'FG', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup1 * -1, gvBpGroup1 * -1 + (gvBpGroup1 * (taxRate * -1 / 100))) & "', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup1 * -1, gvBpGroup1 * -1 + (gvBpGroup1 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & Replace(gvOcr, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                                  "       '" & ocrForItem4 & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup1 * (taxRate * -1 / 100)) & "' " & _
                                  "   From ITEM  " & _
                                  "   Where itmnme = '" & Replace(Trim(bpgroup1), "'", "''") & "' order by dtadded limit 1 " & _
                                  "  "
                            ' A line is written whenever the slot is named, even when the triple's
                            ' sum is 0.
                            b.RunSQL(sql, Session("dbName"))
                        End If

                        ' Slot 2's line. Its total holds the second discount, plus the first
                        ' discount whenever slot 1 is unnamed.
                        If Trim(bpgroup2) <> "" Then
                            sql = "Insert Into invoicel ( transno, " & _
                                  " brcode, " & _
                                  " usercd, " & _
                                  " serno, " & _
                                  " itemcd, " & _
                                  " itemnm, " & _
                                  " unitprice, " & _
                                  " itemsperunit, " & _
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
                                  "   SELECT         '" & Session("transNo") & "', " & _
                                  "        '" & Session("brcode") & "', " & _
                                  "       '" & Session("usercd") & "', " & _
                                  "       itmcode, " & _
                                  "       itmcode, " & _
                                  "       '" & Replace(Trim(bpgroup2), "'", "''") & "', " & _
                                  "       '" & gvBpGroup2 & "', " & _
                                  "       '1', " & _
                                  "       '-1', " & _
                                  "       '', " & _
                                  "       '', " & _
                                  "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                  "       now(), " & _
                                  "       '0', " & _
                                  "       'FG', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup2 * -1, gvBpGroup2 * -1 + (gvBpGroup2 * (taxRate * -1 / 100))) & "', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup2 * -1, gvBpGroup2 * -1 + (gvBpGroup2 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & Replace(gvOcr, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                                  "       '" & ocrForItem4 & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup2 * (taxRate * -1 / 100)) & "' " & _
                                  "   From ITEM  " & _
                                  "   Where itmnme = '" & Replace(Trim(bpgroup2), "'", "''") & "' order by dtadded limit 1 " & _
                                  "  "
                            b.RunSQL(sql, Session("dbName"))
                        End If

                        ' Slot 3's line. It collects the third discount, plus the first or second
                        ' when the slots before it are unnamed.
                        If Trim(bpgroup3) <> "" Then
                            sql = "Insert Into invoicel ( transno, " & _
                                  " brcode, " & _
                                  " usercd, " & _
                                  " serno, " & _
                                  " itemcd, " & _
                                  " itemnm, " & _
                                  " unitprice, " & _
                                  " itemsperunit, " & _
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
                                  "   SELECT         '" & Session("transNo") & "', " & _
                                  "        '" & Session("brcode") & "', " & _
                                  "       '" & Session("usercd") & "', " & _
                                  "       itmcode, " & _
                                  "       itmcode, " & _
                                  "       '" & Replace(Trim(bpgroup3), "'", "''") & "', " & _
                                  "       '" & gvBpGroup3 & "', " & _
                                  "       '1', " & _
                                  "       '-1', " & _
                                  "       '', " & _
                                  "       '', " & _
                                  "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                  "       now(), " & _
                                  "       '0', " & _
                                  "       'FG', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup3 * -1, gvBpGroup3 * -1 + (gvBpGroup3 * (taxRate * -1 / 100))) & "', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup3 * -1, gvBpGroup3 * -1 + (gvBpGroup3 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & Replace(gvOcr, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                                  "       '" & ocrForItem4 & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup3 * (taxRate * -1 / 100)) & "' " & _
                                  "   From ITEM  " & _
                                  "   Where itmnme = '" & Replace(Trim(bpgroup3), "'", "''") & "' order by dtadded limit 1 " & _
                                  "  "
                            b.RunSQL(sql, Session("dbName"))
                        End If

                        ' Slot 4's line. It collects the fourth discount, plus any earlier
                        ' discount that cascaded past unnamed slots.
                        If Trim(bpgroup4) <> "" Then
                            sql = "Insert Into invoicel ( transno, " & _
                                  " brcode, " & _
                                  " usercd, " & _
                                  " serno, " & _
                                  " itemcd, " & _
                                  " itemnm, " & _
                                  " unitprice, " & _
                                  " itemsperunit, " & _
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
                                  "   SELECT         '" & Session("transNo") & "', " & _
                                  "        '" & Session("brcode") & "', " & _
                                  "       '" & Session("usercd") & "', " & _
                                  "       itmcode, " & _
                                  "       itmcode, " & _
                                  "       '" & Replace(Trim(bpgroup4), "'", "''") & "', " & _
                                  "       '" & gvBpGroup4 & "', " & _
                                  "       '1', " & _
                                  "       '-1', " & _
                                  "       '', " & _
                                  "       '', " & _
                                  "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                  "       now(), " & _
                                  "       '0', " & _
                                  "       'FG', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup4 * -1, gvBpGroup4 * -1 + (gvBpGroup4 * (taxRate * -1 / 100))) & "', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup4 * -1, gvBpGroup4 * -1 + (gvBpGroup4 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & Replace(gvOcr, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                                  "       '" & ocrForItem4 & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup4 * (taxRate * -1 / 100)) & "' " & _
                                  "   From ITEM  " & _
                                  "   Where itmnme = '" & Replace(Trim(bpgroup4), "'", "''") & "' order by dtadded limit 1 " & _
                                  "  "
                            b.RunSQL(sql, Session("dbName"))
                        End If

                        ' Slot 5's line. The slot has no percentage of its own, so its sum is
                        ' non-zero only when a discount cascaded past unnamed slots 1 to 4.
                        If Trim(bpgroup5) <> "" Then
                            sql = "Insert Into invoicel ( transno, " & _
                                  " brcode, " & _
                                  " usercd, " & _
                                  " serno, " & _
                                  " itemcd, " & _
                                  " itemnm, " & _
                                  " unitprice, " & _
                                  " itemsperunit, " & _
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
                                  "   SELECT         '" & Session("transNo") & "', " & _
                                  "        '" & Session("brcode") & "', " & _
                                  "       '" & Session("usercd") & "', " & _
                                  "       itmcode, " & _
                                  "       itmcode, " & _
                                  "       '" & Replace(Trim(bpgroup5), "'", "''") & "', " & _
                                  "       '" & gvBpGroup5 & "', " & _
                                  "       '1', " & _
                                  "       '-1', " & _
                                  "       '', " & _
                                  "       '', " & _
                                  "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                  "       now(), " & _
                                  "       '0', " & _
                                  "       'FG', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup5 * -1, gvBpGroup5 * -1 + (gvBpGroup5 * (taxRate * -1 / 100))) & "', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup5 * -1, gvBpGroup5 * -1 + (gvBpGroup5 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & Replace(gvOcr, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                                  "       '" & ocrForItem4 & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup5 * (taxRate * -1 / 100)) & "' " & _
                                  "   From ITEM  " & _
                                  "   Where itmnme = '" & Replace(Trim(bpgroup5), "'", "''") & "' order by dtadded limit 1 " & _
                                  "  "
                            b.RunSQL(sql, Session("dbName"))
                        End If

                        ' Slot 6's line, filled only by cascading past unnamed lower slots.
                        If Trim(bpgroup6) <> "" Then
                            sql = "Insert Into invoicel ( transno, " & _
                                  " brcode, " & _
                                  " usercd, " & _
                                  " serno, " & _
                                  " itemcd, " & _
                                  " itemnm, " & _
                                  " unitprice, " & _
                                  " itemsperunit, " & _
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
                                  "   SELECT         '" & Session("transNo") & "', " & _
                                  "        '" & Session("brcode") & "', " & _
                                  "       '" & Session("usercd") & "', " & _
                                  "       itmcode, " & _
                                  "       itmcode, " & _
                                  "       '" & Replace(Trim(bpgroup6), "'", "''") & "', " & _
                                  "       '" & gvBpGroup6 & "', " & _
                                  "       '1', " & _
                                  "       '-1', " & _
                                  "       '', " & _
                                  "       '', " & _
                                  "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                  "       now(), " & _
                                  "       '0', " & _
                                  "       'FG', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup6 * -1, gvBpGroup6 * -1 + (gvBpGroup6 * (taxRate * -1 / 100))) & "', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup6 * -1, gvBpGroup6 * -1 + (gvBpGroup6 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & Replace(gvOcr, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                                  "       '" & ocrForItem4 & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup6 * (taxRate * -1 / 100)) & "' " & _
                                  "   From ITEM  " & _
                                  "   Where itmnme = '" & Replace(Trim(bpgroup6), "'", "''") & "' order by dtadded limit 1 " & _
                                  "  "
                            b.RunSQL(sql, Session("dbName"))
                        End If

                        ' Slot 7's line, filled only by cascading past unnamed lower slots.
                        If Trim(bpgroup7) <> "" Then
                            sql = "Insert Into invoicel ( transno, " & _
                                  " brcode, " & _
                                  " usercd, " & _
                                  " serno, " & _
                                  " itemcd, " & _
                                  " itemnm, " & _
                                  " unitprice, " & _
                                  " itemsperunit, " & _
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
                                  "   SELECT         '" & Session("transNo") & "', " & _
                                  "        '" & Session("brcode") & "', " & _
                                  "       '" & Session("usercd") & "', " & _
                                  "       itmcode, " & _
                                  "       itmcode, " & _
                                  "       '" & Replace(Trim(bpgroup7), "'", "''") & "', " & _
                                  "       '" & gvBpGroup7 & "', " & _
                                  "       '1', " & _
                                  "       '-1', " & _
                                  "       '', " & _
                                  "       '', " & _
                                  "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                  "       now(), " & _
                                  "       '0', " & _
                                  "       'FG', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup7 * -1, gvBpGroup7 * -1 + (gvBpGroup7 * (taxRate * -1 / 100))) & "', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup7 * -1, gvBpGroup7 * -1 + (gvBpGroup7 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & Replace(gvOcr, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                                  "       '" & ocrForItem4 & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup7 * (taxRate * -1 / 100)) & "' " & _
                                  "   From ITEM  " & _
                                  "   Where itmnme = '" & Replace(Trim(bpgroup7), "'", "''") & "' order by dtadded limit 1 " & _
                                  "  "
                            b.RunSQL(sql, Session("dbName"))
                        End If

                        ' Slot 8's line, the last place a cascading discount can land. A discount
                        ' that finds every slot from its start to 8 unnamed is added nowhere.
                        If Trim(bpgroup8) <> "" Then
                            sql = "Insert Into invoicel ( transno, " & _
                                  " brcode, " & _
                                  " usercd, " & _
                                  " serno, " & _
                                  " itemcd, " & _
                                  " itemnm, " & _
                                  " unitprice, " & _
                                  " itemsperunit, " & _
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
                                  "   SELECT         '" & Session("transNo") & "', " & _
                                  "        '" & Session("brcode") & "', " & _
                                  "       '" & Session("usercd") & "', " & _
                                  "       itmcode, " & _
                                  "       itmcode, " & _
                                  "       '" & Replace(Trim(bpgroup8), "'", "''") & "', " & _
                                  "       '" & gvBpGroup8 & "', " & _
                                  "       '1', " & _
                                  "       '-1', " & _
                                  "       '', " & _
                                  "       '', " & _
                                  "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                  "       now(), " & _
                                  "       '0', " & _
                                  "       'FG', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup8 * -1, gvBpGroup8 * -1 + (gvBpGroup8 * (taxRate * -1 / 100))) & "', " & _
                                  "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup8 * -1, gvBpGroup8 * -1 + (gvBpGroup8 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                  "       '" & Replace(gvOcr, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                                  "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                                  "       '" & ocrForItem4 & "', " & _
                                  "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup8 * (taxRate * -1 / 100)) & "' " & _
                                  "   From ITEM  " & _
                                  "   Where itmnme = '" & Replace(Trim(bpgroup8), "'", "''") & "' order by dtadded limit 1 " & _
                                  "  "
                            b.RunSQL(sql, Session("dbName"))
                        End If
                        ' Zeroing here limits each triple's discount lines to the lines within
                        ' that triple.
                        gvBpGroup1 = 0
                        gvBpGroup2 = 0
                        gvBpGroup3 = 0
                        gvBpGroup4 = 0
                        gvBpGroup5 = 0
                        gvBpGroup6 = 0
                        gvBpGroup7 = 0
                        gvBpGroup8 = 0

                        ' The row that triggered the flush starts the new triple, and its own
                        ' discounts, added just below, go into the fresh totals.
                        gvOcr = dr.Item("ocrCode")
                        gvOcr2 = dr.Item("ocrCode2")
                        gvOcr3 = dr.Item("ocrCode3")
                    End If
                End If


                ' Only lines with a positive quantity contribute discounts.
                If qty > 0 Then
                    ' First discount. GROSS takes the percent of the line's gross and NET takes it
                    ' of what remains after earlier discounts; for the first discount the two are
                    ' equal. The amount goes to the first named slot, starting at slot 1.
                    If udisc1 > 0 Then
                        Dim dBaseType As String = UCase(Trim(udiscbase1))
                        Select Case dBaseType
                            Case "GROSS"
                                ' Example: price 100 and qty 2 give a gross of 200, and 10% of it
                                ' is 20.
                                discAmnt = itmDiscAmount * (udisc1 / 100)
                            Case "NET"
                                discAmnt = GrossPrice * (udisc1 / 100)
                        End Select
                        ' In that example GrossPrice drops to 180, which any later NET discount
                        ' uses as its base.
                        GrossPrice = GrossPrice - discAmnt
                        If Trim(bpgroup1) <> "" Then
                            gvBpGroup1 = gvBpGroup1 + discAmnt
                        Else
                            If Trim(bpgroup2) <> "" Then
                                gvBpGroup2 = gvBpGroup2 + discAmnt
                            Else
                                If Trim(bpgroup3) <> "" Then
                                    gvBpGroup3 = gvBpGroup3 + discAmnt
                                Else
                                    If Trim(bpgroup4) <> "" Then
                                        gvBpGroup4 = gvBpGroup4 + discAmnt
                                    Else
                                        If Trim(bpgroup5) <> "" Then
                                            gvBpGroup5 = gvBpGroup5 + discAmnt
                                        Else
                                            If Trim(bpgroup6) <> "" Then
                                                gvBpGroup6 = gvBpGroup6 + discAmnt
                                            Else
                                                If Trim(bpgroup7) <> "" Then
                                                    gvBpGroup7 = gvBpGroup7 + discAmnt
                                                Else
                                                    If Trim(bpgroup8) <> "" Then
                                                        gvBpGroup8 = gvBpGroup8 + discAmnt
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' The second discount starts its search at slot 2, so it never lands in slot
                    ' 1. Continuing the example, 5% NET gives 180 × 5% = 9 and leaves 171; as
                    ' GROSS it would give 200 × 5% = 10.
                    If udisc2 > 0 Then
                        Dim dBaseType As String = UCase(Trim(udiscbase2))
                        Select Case dBaseType
                            Case "GROSS"
                                discAmnt = itmDiscAmount * (udisc2 / 100)
                            Case "NET"
                                discAmnt = GrossPrice * (udisc2 / 100)
                            ' Zeroing here stops the previous discount's amount from being added
                            ' again when this base is unrecognised.
                            Case Else
                                discAmnt = 0
                        End Select
                        GrossPrice = GrossPrice - discAmnt
                        If Trim(bpgroup2) <> "" Then
                            gvBpGroup2 = gvBpGroup2 + discAmnt
                        Else
                            If Trim(bpgroup3) <> "" Then
                                gvBpGroup3 = gvBpGroup3 + discAmnt
                            Else
                                If Trim(bpgroup4) <> "" Then
                                    gvBpGroup4 = gvBpGroup4 + discAmnt
                                Else
                                    If Trim(bpgroup5) <> "" Then
                                        gvBpGroup5 = gvBpGroup5 + discAmnt
                                    Else
                                        If Trim(bpgroup6) <> "" Then
                                            gvBpGroup6 = gvBpGroup6 + discAmnt
                                        Else
                                            If Trim(bpgroup7) <> "" Then
                                                gvBpGroup7 = gvBpGroup7 + discAmnt
                                            Else
                                                If Trim(bpgroup8) <> "" Then
                                                    gvBpGroup8 = gvBpGroup8 + discAmnt
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' The third discount starts its search at slot 3, and NET uses whatever the
                    ' first two discounts left.
                    If udisc3 > 0 Then
                        Dim dBaseType As String = UCase(Trim(udiscbase3))
                        Select Case dBaseType
                            Case "GROSS"
                                discAmnt = itmDiscAmount * (udisc3 / 100)
                            Case "NET"
                                discAmnt = GrossPrice * (udisc3 / 100)
                            Case Else
                                discAmnt = 0
                        End Select
                        GrossPrice = GrossPrice - discAmnt
                        If Trim(bpgroup3) <> "" Then
                            gvBpGroup3 = gvBpGroup3 + discAmnt
                        Else
                            If Trim(bpgroup4) <> "" Then
                                gvBpGroup4 = gvBpGroup4 + discAmnt
                            Else
                                If Trim(bpgroup5) <> "" Then
                                    gvBpGroup5 = gvBpGroup5 + discAmnt
                                Else
                                    If Trim(bpgroup6) <> "" Then
                                        gvBpGroup6 = gvBpGroup6 + discAmnt
                                    Else
                                        If Trim(bpgroup7) <> "" Then
                                            gvBpGroup7 = gvBpGroup7 + discAmnt
                                        Else
                                            If Trim(bpgroup8) <> "" Then
                                                gvBpGroup8 = gvBpGroup8 + discAmnt
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' The fourth discount starts at slot 4. Slots 5 to 8 receive amounts only by
                    ' cascading from discounts 1 to 4 past unnamed slots.
                    If udisc4 > 0 Then
                        Dim dBaseType As String = UCase(Trim(udiscbase4))
                        Select Case dBaseType
                            Case "GROSS"
                                discAmnt = itmDiscAmount * (udisc4 / 100)
                            Case "NET"
                                discAmnt = GrossPrice * (udisc4 / 100)
                            Case Else
                                discAmnt = 0
                        End Select
                        GrossPrice = GrossPrice - discAmnt
                        If Trim(bpgroup4) <> "" Then
                            gvBpGroup4 = gvBpGroup4 + discAmnt
                        Else
                            If Trim(bpgroup5) <> "" Then
                                gvBpGroup5 = gvBpGroup5 + discAmnt
                            Else
                                If Trim(bpgroup6) <> "" Then
                                    gvBpGroup6 = gvBpGroup6 + discAmnt
                                Else
                                    If Trim(bpgroup7) <> "" Then
                                        gvBpGroup7 = gvBpGroup7 + discAmnt
                                    Else
                                        If Trim(bpgroup8) <> "" Then
                                            gvBpGroup8 = gvBpGroup8 + discAmnt
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' After the loop, the last triple's totals are flushed with the same inserts. When the
            ' reload returned no rows, the triple is empty and every total is 0, so each named
            ' slot still gets a zero-amount line with blank cost codes.
            If Trim(bpgroup1) <> "" Then
                sql = "Insert Into invoicel ( transno, " & _
                      " brcode, " & _
                      " usercd, " & _
                      " serno, " & _
                      " itemcd, " & _
                      " itemnm, " & _
                      " unitprice, " & _
                      " itemsperunit, " & _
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
                      "   SELECT         '" & Session("transNo") & "', " & _
                      "        '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(bpgroup1), "'", "''") & "', " & _
                      "       '" & gvBpGroup1 & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup1 * -1, gvBpGroup1 * -1 + (gvBpGroup1 * (taxRate * -1 / 100))) & "', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup1 * -1, gvBpGroup1 * -1 + (gvBpGroup1 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & Replace(gvOcr, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                      "       '" & ocrForItem4 & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup1 * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(bpgroup1), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                b.RunSQL(sql, Session("dbName"))
            End If

            ' Slot 2's final flush, with the same amounts and VAT rule as inside the loop.
            If Trim(bpgroup2) <> "" Then
                sql = "Insert Into invoicel ( transno, " & _
                      " brcode, " & _
                      " usercd, " & _
                      " serno, " & _
                      " itemcd, " & _
                      " itemnm, " & _
                      " unitprice, " & _
                      " itemsperunit, " & _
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
                      "   SELECT         '" & Session("transNo") & "', " & _
                      "        '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(bpgroup2), "'", "''") & "', " & _
                      "       '" & gvBpGroup2 & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup2 * -1, gvBpGroup2 * -1 + (gvBpGroup2 * (taxRate * -1 / 100))) & "', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup2 * -1, gvBpGroup2 * -1 + (gvBpGroup2 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & Replace(gvOcr, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                      "       '" & ocrForItem4 & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup2 * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(bpgroup2), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                b.RunSQL(sql, Session("dbName"))
            End If

            ' Slot 3's final flush.
            If Trim(bpgroup3) <> "" Then
                sql = "Insert Into invoicel ( transno, " & _
                      " brcode, " & _
                      " usercd, " & _
                      " serno, " & _
                      " itemcd, " & _
                      " itemnm, " & _
                      " unitprice, " & _
                      " itemsperunit, " & _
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
                      "   SELECT         '" & Session("transNo") & "', " & _
                      "        '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(bpgroup3), "'", "''") & "', " & _
                      "       '" & gvBpGroup3 & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup3 * -1, gvBpGroup3 * -1 + (gvBpGroup3 * (taxRate * -1 / 100))) & "', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup3 * -1, gvBpGroup3 * -1 + (gvBpGroup3 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & Replace(gvOcr, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                      "       '" & ocrForItem4 & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup3 * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(bpgroup3), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                b.RunSQL(sql, Session("dbName"))
            End If

            ' Slot 4's final flush.
            If Trim(bpgroup4) <> "" Then
                sql = "Insert Into invoicel ( transno, " & _
                      " brcode, " & _
                      " usercd, " & _
                      " serno, " & _
                      " itemcd, " & _
                      " itemnm, " & _
                      " unitprice, " & _
                      " itemsperunit, " & _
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
                      "   SELECT         '" & Session("transNo") & "', " & _
                      "        '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(bpgroup4), "'", "''") & "', " & _
                      "       '" & gvBpGroup4 & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup4 * -1, gvBpGroup4 * -1 + (gvBpGroup4 * (taxRate * -1 / 100))) & "', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup4 * -1, gvBpGroup4 * -1 + (gvBpGroup4 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & Replace(gvOcr, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                      "       '" & ocrForItem4 & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup4 * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(bpgroup4), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                b.RunSQL(sql, Session("dbName"))
            End If

            ' Slot 5's final flush, which carries only cascaded amounts.
            If Trim(bpgroup5) <> "" Then
                sql = "Insert Into invoicel ( transno, " & _
                      " brcode, " & _
                      " usercd, " & _
                      " serno, " & _
                      " itemcd, " & _
                      " itemnm, " & _
                      " unitprice, " & _
                      " itemsperunit, " & _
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
                      "   SELECT         '" & Session("transNo") & "', " & _
                      "        '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(bpgroup5), "'", "''") & "', " & _
                      "       '" & gvBpGroup5 & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup5 * -1, gvBpGroup5 * -1 + (gvBpGroup5 * (taxRate * -1 / 100))) & "', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup5 * -1, gvBpGroup5 * -1 + (gvBpGroup5 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & Replace(gvOcr, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                      "       '" & ocrForItem4 & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup5 * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(bpgroup5), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                b.RunSQL(sql, Session("dbName"))
            End If

            ' Slot 6's final flush.
            If Trim(bpgroup6) <> "" Then
                sql = "Insert Into invoicel ( transno, " & _
                      " brcode, " & _
                      " usercd, " & _
                      " serno, " & _
                      " itemcd, " & _
                      " itemnm, " & _
                      " unitprice, " & _
                      " itemsperunit, " & _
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
                      "   SELECT         '" & Session("transNo") & "', " & _
                      "        '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(bpgroup6), "'", "''") & "', " & _
                      "       '" & gvBpGroup6 & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup6 * -1, gvBpGroup6 * -1 + (gvBpGroup6 * (taxRate * -1 / 100))) & "', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup6 * -1, gvBpGroup6 * -1 + (gvBpGroup6 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & Replace(gvOcr, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                      "       '" & ocrForItem4 & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup6 * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(bpgroup6), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                b.RunSQL(sql, Session("dbName"))
            End If

            ' Slot 7's final flush.
            If Trim(bpgroup7) <> "" Then
                sql = "Insert Into invoicel ( transno, " & _
                      " brcode, " & _
                      " usercd, " & _
                      " serno, " & _
                      " itemcd, " & _
                      " itemnm, " & _
                      " unitprice, " & _
                      " itemsperunit, " & _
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
                      "   SELECT         '" & Session("transNo") & "', " & _
                      "        '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(bpgroup7), "'", "''") & "', " & _
                      "       '" & gvBpGroup7 & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup7 * -1, gvBpGroup7 * -1 + (gvBpGroup7 * (taxRate * -1 / 100))) & "', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup7 * -1, gvBpGroup7 * -1 + (gvBpGroup7 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & Replace(gvOcr, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                      "       '" & ocrForItem4 & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup7 * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(bpgroup7), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                b.RunSQL(sql, Session("dbName"))
            End If

            ' Slot 8's final flush. After this, every named slot has one line per cost-code triple
            ' seen in the reload.
            If Trim(bpgroup8) <> "" Then
                sql = "Insert Into invoicel ( transno, " & _
                      " brcode, " & _
                      " usercd, " & _
                      " serno, " & _
                      " itemcd, " & _
                      " itemnm, " & _
                      " unitprice, " & _
                      " itemsperunit, " & _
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
                      "   SELECT         '" & Session("transNo") & "', " & _
                      "        '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(bpgroup8), "'", "''") & "', " & _
                      "       '" & gvBpGroup8 & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup8 * -1, gvBpGroup8 * -1 + (gvBpGroup8 * (taxRate * -1 / 100))) & "', " & _
                      "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", gvBpGroup8 * -1, gvBpGroup8 * -1 + (gvBpGroup8 * (taxRate * -1 / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & Replace(gvOcr, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr2, "'", "''") & "', " & _
                      "       '" & Replace(gvOcr3, "'", "''") & "'," & _
                      "       '" & ocrForItem4 & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxCode = "E", 0, gvBpGroup8 * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(bpgroup8), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                b.RunSQL(sql, Session("dbName"))
            End If
        End If

        ' Called only after every update, delete and insert, so they work from the final set of
        ' stored lines.
        PopulateItems(Nothing)
        ComputeTotalPaymentDue()

        ' Locks the grid again and enables only the edit button, so the user must press edit
        ' before applying again. The exchange-rate field is locked as well, which keeps the rate
        ' used for these totals fixed.
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
        txtExchangeRate.Enabled = False

    End Sub

End Class
