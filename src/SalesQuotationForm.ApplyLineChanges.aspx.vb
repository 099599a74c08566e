Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class SalesQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles the Apply Changes button, and the steps run in a fixed order. It first checks that
    ''' the grid has rows and that a default VAT choice is made. It then loads the customer's rebate
    ''' settings and deletes the lines of the customer's rebate items. Next it rewrites every grid
    ''' row with a positive quantity into salesquotationl. For Item documents it then recomputes
    ''' rebate amounts per group of ocrCode, ocrCode2 and ocrCode3 values and inserts them as new
    ''' lines. Finally it reloads the grid. Each statement runs on its own, so a popup that exits
    ''' midway leaves earlier writes in place.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        ' Holds the text of every query and statement in turn. Each block replaces it completely
        ' before running it, so no fragment carries over from one statement to the next.
        Dim sqlString As String = ""
        ' This one instance runs every query (GetSQLQuery, read back as a DataTable) and every
        ' statement (RunSQL) in the handler, always with Session("dbName") as the second argument.
        Dim PC As New BasePage
        ' Reset on each click. Each grid row's tax lookup below overwrites it, so at the end it
        ' holds the rate of the last row whose tax group was found. It stays 0 if no group was
        ' found or the handler exited before any lookup.
        Session("taxrate") = 0

        ' Checked before anything touches the database, so an empty grid leads to no deletes,
        ' updates or inserts at all.
        If gvList.Rows.Count = 0 Then
            ShowPopupMessage("Kindly add an item before applying any changes.", "No Items in the list")
            Exit Sub
        End If
        ' Only the presence of a selection is checked here. The VAT-inclusive flag that drives
        ' each row's tax and total is read later from that row's own cboVATInc dropdown.
        If cboDefVatInc.SelectedValue = "" Then
            ShowPopupMessage("Please select default vat inc.", "No default vat inc")
            Exit Sub
        End If

        Dim Customer As String = txtCustomerCode.Text
        ' item1 to item8 receive BPGroup1 to BPGroup8. A non-blank value is an item name, matched
        ' against item.itmnme. Its existing lines in this transaction are deleted, and for Item
        ' documents it becomes the item of a generated rebate line. A blank value switches that
        ' slot off in both the delete step and the rebate pass.
        Dim item1 As String = ""
        Dim item2 As String = ""
        Dim item3 As String = ""
        Dim item4 As String = ""
        Dim item5 As String = ""
        Dim item6 As String = ""
        Dim item7 As String = ""
        Dim item8 As String = ""
        ' Rebate percentages from U_Disc1 to U_Disc4. A tier is applied only when its value is
        ' above 0, so 0 or a negative value turns that tier off for every row.
        Dim Disc1 As Double = 0
        Dim Disc2 As Double = 0
        Dim Disc3 As Double = 0
        Dim Disc4 As Double = 0
        ' Base of each tier, compared after Trim and UCase against "GROSS" and "NET", so " gross "
        ' also matches. With any other value, tiers 2 to 4 add 0. Tier 1 also adds 0, because the
        ' per-row discount starts at 0.
        Dim Discbase1 As String = ""
        Dim Discbase2 As String = ""
        Dim Discbase3 As String = ""
        Dim Discbase4 As String = ""
        ' Receives the customer query result. Only its first row is ever read.
        Dim dtItem As New DataTable
        ' Running rebate totals, one per slot, for the ocrCode group currently being read. They
        ' grow while rows of one group are read. They are written out and reset to 0 whenever the
        ' group changes, and written once more after the last row.
        Dim item1amt As Double = 0
        Dim item2amt As Double = 0
        Dim item3amt As Double = 0
        Dim item4amt As Double = 0
        Dim item5amt As Double = 0
        Dim item6amt As Double = 0
        Dim item7amt As Double = 0
        Dim item8amt As Double = 0

        ' Customer defaults read from the same row. newtaxgroup, newtaxcode and newtaxrate are
        ' overwritten by every grid row that gets rewritten. The generated rebate lines therefore
        ' carry the tax of the last rewritten row, or the customer's VAT group and its rate when
        ' no row was rewritten.
        Dim newcostcenter As String = ""
        Dim newsempcode As String = ""
        Dim newbrand As String = ""
        Dim newtaxgroup As String = ""
        Dim newtaxrate As Double = 0


        ' Stays "E" when no customer row is found. The rebate tax expressions then give zero tax
        ' on every generated line.
        Dim newtaxcode As String = "E"

        'Customer details 

        sqlString = "SELECT c.BPGroup1, " & _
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
                   "       IFNULL((select s.U_SalesEmpCode from salesemp s join customer ct on ct.slpcode=s.sempcd where ct.code = '" & EscapeSqlText(Trim(txtCustomerCode.Text)) & "'),'') as U_SalesEmpCode, " & _
                   "       'ALL' as u_brand " & _
                   "From customer c " & _
                   "Where c.code = '" & EscapeSqlText(Customer) & "'"
        ' Loads one customer's group names, rebate tiers, VAT group and that group's rate. The
        ' rate subquery falls back to 0 and the sales employee subquery falls back to an empty
        ' string, so those two columns never come back NULL. A customer code with no match returns
        ' no rows.
        dtItem = PC.GetSQLQuery(sqlString, Session("dbName"))

        ' Only the first returned row is read, because of the Exit For at the end of the body.
        ' With no rows the body never runs: every slot stays blank and every tier stays 0, so no
        ' deletes and no rebate lines follow.
        For Each dtRow In dtItem.Rows
            ' Each column is assigned straight into a String or Double variable. A DBNull in any
            ' of these columns cannot be converted and raises an exception, so the customer record
            ' needs values in all of them.
            item1 = dtRow("BPGroup1")
            item2 = dtRow("BPGroup2")
            item3 = dtRow("BPGroup3")
            item4 = dtRow("BPGroup4")
            item5 = dtRow("BPGroup5")
            item6 = dtRow("BPGroup6")
            item7 = dtRow("BPGroup7")
            item8 = dtRow("BPGroup8")
            ' Percentages arrive as numbers and are converted to Double. For example, a stored 10
            ' means 10 percent, applied later as basis × 10 / 100.
            Disc1 = dtRow("U_Disc1")
            Disc2 = dtRow("U_Disc2")
            Disc3 = dtRow("U_Disc3")
            Disc4 = dtRow("U_Disc4")
            Discbase1 = dtRow("U_Discbase1")
            Discbase2 = dtRow("U_Discbase2")
            Discbase3 = dtRow("U_Discbase3")
            Discbase4 = dtRow("U_Discbase4")

            newcostcenter = dtRow("u_cost_center")
            newsempcode = dtRow("U_SalesEmpCode")
            newbrand = dtRow("u_brand")

            ' The VAT group decides the default tax code type: a blank group gives "E" and any
            ' other value gives "L".
            newtaxgroup = dtRow("ECVatGroup")
            newtaxrate = dtRow("taxrate")

            ' Example: ECVatGroup "" gives newtaxcode "E" with the rate from the query, which is
            ' 0. Any other code gives "L", with that group's rate from taxgroup, or 0 when
            ' taxgroup has no row for the code.
            If newtaxgroup = "" Then
                newtaxcode = "E"
            Else
                newtaxcode = "L"
            End If

            ' Stops after the first row, so a duplicate customer code cannot change the values
            ' read.
            Exit For

        Next

        ' Deletes this transaction's lines for slot 1's item, limited to the current branch and
        ' user from Session. The item code comes from the earliest-added item row with that name.
        ' These lines are recreated by the rebate pass below, so deleting them first keeps the
        ' pass from adding a second copy. With a blank transaction number it removes lines whose
        ' transNo is ''.
        If Trim(item1) <> "" Then
            sqlString = "Delete from salesquotationl " & _
           "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
           "       and brCode = '" & Session("brcode") & "'" & _
           "       and usercd = '" & Session("usercd") & "'" & _
           "       and itemcd = (select itmcode from item where itmnme = '" & Replace(item1, "'", "''") & "' order by dtadded limit 1) "
            PC.RunSQL(sqlString, Session("dbName"))
        End If

        ' Same delete for slot 2. Slots are handled independently, so two slots naming the same
        ' item simply run the delete twice; the second run finds nothing left.
        If Trim(item2) <> "" Then
            sqlString = "Delete from salesquotationl " & _
           "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
           "       and brCode = '" & Session("brcode") & "'" & _
           "       and usercd = '" & Session("usercd") & "'" & _
           "       and itemcd = (select itmcode from item where itmnme = '" & Replace(item2, "'", "''") & "' order by dtadded limit 1) "
            PC.RunSQL(sqlString, Session("dbName"))
        End If

        ' Slot 3 delete. A name that matches no item makes the subquery NULL, and itemcd = NULL
        ' matches no rows, so nothing is removed.
        If Trim(item3) <> "" Then
            sqlString = "Delete from salesquotationl " & _
           "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
           "       and brCode = '" & Session("brcode") & "'" & _
           "       and usercd = '" & Session("usercd") & "'" & _
           "       and itemcd = (select itmcode from item where itmnme = '" & Replace(item3, "'", "''") & "' order by dtadded limit 1) "
            PC.RunSQL(sqlString, Session("dbName"))
        End If

        ' Slot 4 delete. Apostrophes in the name are doubled so the name stays inside its SQL
        ' string literal.
        If Trim(item4) <> "" Then
            sqlString = "Delete from salesquotationl " & _
           "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
           "       and brCode = '" & Session("brcode") & "'" & _
           "       and usercd = '" & Session("usercd") & "'" & _
           "       and itemcd = (select itmcode from item where itmnme = '" & Replace(item4, "'", "''") & "' order by dtadded limit 1) "
            PC.RunSQL(sqlString, Session("dbName"))
        End If

        ' Slot 5 delete, with the same transaction, branch and user filters as the slots before
        ' it.
        If Trim(item5) <> "" Then
            sqlString = "Delete from salesquotationl " & _
           "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
           "       and brCode = '" & Session("brcode") & "'" & _
           "       and usercd = '" & Session("usercd") & "'" & _
           "       and itemcd = (select itmcode from item where itmnme = '" & Replace(item5, "'", "''") & "' order by dtadded limit 1) "
            PC.RunSQL(sqlString, Session("dbName"))
        End If

        ' Slot 6 delete. Only the item name changes from the blocks above.
        If Trim(item6) <> "" Then
            sqlString = "Delete from salesquotationl " & _
           "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
           "       and brCode = '" & Session("brcode") & "'" & _
           "       and usercd = '" & Session("usercd") & "'" & _
           "       and itemcd = (select itmcode from item where itmnme = '" & Replace(item6, "'", "''") & "' order by dtadded limit 1) "
            PC.RunSQL(sqlString, Session("dbName"))
        End If

        ' Slot 7 delete. It runs only when the trimmed name is non-blank.
        If Trim(item7) <> "" Then
            sqlString = "Delete from salesquotationl " & _
           "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
           "       and brCode = '" & Session("brcode") & "'" & _
           "       and usercd = '" & Session("usercd") & "'" & _
           "       and itemcd = (select itmcode from item where itmnme = '" & Replace(item7, "'", "''") & "' order by dtadded limit 1) "
            PC.RunSQL(sqlString, Session("dbName"))
        End If

        ' Slot 8 delete, the last one. All of these deletes run before any grid row is validated.
        If Trim(item8) <> "" Then
            sqlString = "Delete from salesquotationl " & _
           "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
           "       and brCode = '" & Session("brcode") & "'" & _
           "       and usercd = '" & Session("usercd") & "'" & _
           "       and itemcd = (select itmcode from item where itmnme = '" & Replace(item8, "'", "''") & "' order by dtadded limit 1) "
            PC.RunSQL(sqlString, Session("dbName"))
        End If

        'Grid view
        For Each Row As GridViewRow In gvList.Rows
            ' Header, footer and pager rows are skipped, since only data rows carry the edit
            ' controls looked up below.
            If Row.RowType = DataControlRowType.DataRow Then
                ' Cells 1 and 2 hold bound text. The code is used only inside popup messages. The
                ' description is HTML-decoded because bound cell text is encoded, so "A &amp; B"
                ' becomes "A & B".
                Dim ItemCode As String = Row.Cells(1).Text
                Dim Description As String = HttpUtility.HtmlDecode(Row.Cells(2).Text)
                Dim txtDescription As TextBox = TryCast(Row.Cells(0).FindControl("txtDescription"), TextBox)
                Dim lblDescription As Label = TryCast(Row.Cells(0).FindControl("lblDescription"), Label)

                ' For any document type other than "Service", the description textbox is
                ' overwritten from the bound column. Only Service lines keep a typed description
                ' when itemnm is updated.
                If cboDocType.SelectedValue <> "Service" Then
                    txtDescription.Text = Description
                End If
                ' Each edit textbox or dropdown is paired with a label holding the value the row
                ' was loaded with. The comparisons further down use these pairs to detect edits.
                Dim txtUnitPrice As TextBox = TryCast(Row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblUnitPrice As Label = TryCast(Row.Cells(0).FindControl("lblUnitPrice"), Label)

                Dim txtQty As TextBox = TryCast(Row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblQty As Label = TryCast(Row.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblBomClass As Label = TryCast(Row.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(Row.Cells(0).FindControl("lblBomID"), Label)

                ' The tax dropdown's value is the TaxGroup code looked up for this row's rate. Its
                ' label holds the code as loaded.
                Dim cboGvTaxcode As DropDownList = TryCast(Row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim lblTaxcode As Label = TryCast(Row.Cells(0).FindControl("lblTaxCode"), Label)

                ' When lblUOM holds "-1", the row's unit is typed into txtUOM rather than chosen
                ' from cboGvUom; see the UOM step further down.
                Dim cboGvUom As DropDownList = TryCast(Row.Cells(0).FindControl("cboGvUom"), DropDownList)
                Dim lblUom As Label = TryCast(Row.Cells(0).FindControl("lblUOM"), Label)
                ' Assigned without TryCast, so a found control of another type raises
                ' InvalidCastException instead of giving Nothing.
                Dim txtUom As TextBox = Row.Cells(0).FindControl("txtUOM")
                Dim lblItemsPerUnit As Label = Row.Cells(0).FindControl("lblItemsPerUnit")
                Dim txtItemsPerUnit As TextBox = Row.Cells(0).FindControl("txtItemsPerUnit")

                ' The warehouse dropdown's value is written to wrhse and checked against warehouse
                ' control when filtering is on.
                Dim cboGvWarehouse As DropDownList = TryCast(Row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim lblWarehouse As Label = TryCast(Row.Cells(0).FindControl("lblWrhse"), Label)

                ' Per-row VAT flag. "Y", in any case, means the entered price already includes
                ' tax.
                Dim cboVATInc As DropDownList = TryCast(Row.Cells(0).FindControl("cboVATInc"), DropDownList)
                Dim lblVATInc As Label = TryCast(Row.Cells(0).FindControl("lblVATInc"), Label)

                Dim txtDiscount As TextBox = TryCast(Row.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim lblDiscount As Label = TryCast(Row.Cells(0).FindControl("lblDiscount"), Label)

                Dim txtDiscountAmount As TextBox = TryCast(Row.Cells(0).FindControl("txtDiscountAmount"), TextBox)
                Dim lblDiscountAmount As Label = TryCast(Row.Cells(0).FindControl("lblDiscountAmount"), Label)

                ' Reconciles the discount percent and the per-unit discount amount only when both
                ' and the unit price are numeric. Otherwise both are left as typed for the numeric
                ' checks further down. Values are compared as numbers, so "10" and "10.00" count
                ' as unchanged.
                If IsNumeric(txtDiscount.Text) And IsNumeric(txtDiscountAmount.Text) And IsNumeric(txtUnitPrice.Text) Then
                    ' lblDiscount must hold a number here, since CDbl on non-numeric text throws.
                    ' Example: price 200, loaded at 5 and now 10 gives an amount of 200 × 10 / 100
                    ' = 20.
                    If CDbl(txtDiscount.Text) <> CDbl(lblDiscount.Text) Then
                        ' A changed discount percent sets the amount.
                        txtDiscountAmount.Text = CDbl(txtUnitPrice.Text) * (CDbl(txtDiscount.Text) / 100)
                    ElseIf CDbl(txtDiscount.Text) > 0 Then
                        ' Percent unchanged and above 0. An amount of 0 is filled from the
                        ' percent, so 200 at 10 gives 20. Any other amount takes precedence, and
                        ' the percent is derived from it.
                        If CDbl(txtDiscountAmount.Text) = 0 Then
                            txtDiscountAmount.Text = CDbl(txtUnitPrice.Text) * (CDbl(txtDiscount.Text) / 100)
                        Else

                            ' The amount takes precedence and the percent is derived back from it.
                            ' For example, an amount of 30 on a price of 200 gives 15. The Double
                            ' result is stored as text.
                            txtDiscount.Text = (CDbl(txtDiscountAmount.Text) / CDbl(txtUnitPrice.Text)) * 100
                        End If
                    Else
                        ' Percent unchanged and 0 or below. A positive amount sets the percent, so
                        ' 25 on 200 gives 12.5. An amount of 0 leaves both fields alone.
                        If CDbl(txtDiscountAmount.Text) > 0 Then
                            txtDiscount.Text = (CDbl(txtDiscountAmount.Text) / CDbl(txtUnitPrice.Text)) * 100
                        End If
                    End If
                End If

                ' The selected free-item value is written to isFreeItem as it stands, with no
                ' conversion.
                Dim cboGvFreeItem As DropDownList = TryCast(Row.Cells(0).FindControl("cboGvFreeItem"), DropDownList)
                Dim lblFreeItem As Label = TryCast(Row.Cells(0).FindControl("lblFreeItem"), Label)

                'hidden fields
                Dim lblItemgroup As Label = TryCast(Row.Cells(15).FindControl("lblItemGroup"), Label)
                ' Cell 15 holds hidden labels for the item group (used by the warehouse check),
                ' the inventory UOM and the line's sqlid.
                Dim lblInventoryUoM As Label = TryCast(Row.Cells(15).FindControl("lblInventoryUoM"), Label)
                Dim lblSolID As Label = TryCast(Row.Cells(15).FindControl("lblSolID"), Label)
                ' The key of this row in salesquotationl. Both row UPDATE statements below use it
                ' in their WHERE clause, so a wrong value updates a different line or none.
                Dim SolId As String = lblSolID.Text
                ' Five ocrCode textboxes. Each is compared with its label to detect edits, then
                ' written trimmed and escaped into ocrCode to ocrCode5.
                Dim txtOcrCode As TextBox = TryCast(Row.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(Row.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(Row.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(Row.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(Row.Cells(0).FindControl("txtOcrCode5"), TextBox)

                Dim lblOcrCode As Label = TryCast(Row.Cells(0).FindControl("lblOcrCode"), Label)
                Dim lblOcrCode2 As Label = TryCast(Row.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim lblOcrCode3 As Label = TryCast(Row.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim lblOcrCode4 As Label = TryCast(Row.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim lblOcrCode5 As Label = TryCast(Row.Cells(0).FindControl("lblOcrCode5"), Label)

                ' Warranty text, written trimmed and escaped into WarrntTmpl.
                Dim txtWarranty As TextBox = TryCast(Row.Cells(0).FindControl("txtWarranty"), TextBox)

                ' '------------------
                '   Custom fields
                ' '------------------
                Dim customField As String = ""
                ' Built anew for each grid row: one "U_alias = 'value'," fragment per line custom
                ' field. The fragments are concatenated and spliced into the SET list of this
                ' row's UPDATE. Each fragment ends with a comma because another column assignment
                ' always follows it in the statement.
                Dim dtLineCustomFields As New DataTable
                ' CustomFields is called inside the row loop, so the definitions for
                ' g_TableNameLine are fetched once per grid row.
                dtLineCustomFields = CustomFields(g_TableNameLine)
                For Each dtRowC In dtLineCustomFields.Rows
                    ' dataType "A" takes the text as typed, trimmed with apostrophes doubled.
                    ' dataType "N" requires IsNumeric and writes the CDbl value. validationType
                    ' "N" reads textbox txtU_<aliasID>, and "V" reads dropdown cboU_<aliasID>.
                    ' Other codes add nothing.
                    Select Case dtRowC("dataType")
                        Case "A"
                            Select Case dtRowC("validationType")
                                Case "N"
                                    Dim txtCustomFieldN As TextBox = TryCast(Row.Cells(0).FindControl("txtU_" & dtRowC("aliasID")), TextBox)
                                    If Trim(customField) = "" Then
                                        ' Example: aliasID "Color" with the text " Red " gives the
                                        ' fragment "U_Color = 'Red',".
                                        customField = "U_" & dtRowC("aliasID") & " = '" & Trim(Replace(txtCustomFieldN.Text, "'", "''")) & "',"
                                    Else
                                        customField = customField & "U_" & dtRowC("aliasID") & " = '" & Trim(Replace(txtCustomFieldN.Text, "'", "''")) & "',"
                                    End If
                                Case "V"
                                    Dim cboCustomFieldV As DropDownList = TryCast(Row.Cells(0).FindControl("cboU_" & dtRowC("aliasID")), DropDownList)
                                    If Trim(customField) = "" Then
                                        ' Same fragment shape, taking the dropdown's selected
                                        ' value instead of textbox text.
                                        customField = "U_" & dtRowC("aliasID") & " = '" & Trim(Replace(cboCustomFieldV.SelectedValue, "'", "''")) & "',"
                                    Else
                                        customField = customField & "U_" & dtRowC("aliasID") & " = '" & Trim(Replace(cboCustomFieldV.SelectedValue, "'", "''")) & "',"
                                    End If
                            End Select
                        Case "N"
                            Select Case dtRowC("validationType")
                                Case "N"
                                    Dim txtCustomFieldN As TextBox = TryCast(Row.Cells(0).FindControl("txtU_" & dtRowC("aliasID")), TextBox)
                                    ' Non-numeric text stops the whole click with a popup naming
                                    ' the field's descr. Rows already processed stay updated. For
                                    ' example, " 007" passes the check and is written as '7'.
                                    If IsNumeric(txtCustomFieldN.Text) Then
                                        If Trim(customField) = "" Then
                                            customField = "U_" & dtRowC("aliasID") & " = '" & CDbl(txtCustomFieldN.Text) & "',"
                                        Else
                                            customField = customField & "U_" & dtRowC("aliasID") & " = '" & CDbl(txtCustomFieldN.Text) & "',"
                                        End If
                                    Else
                                        ' Apostrophes are stripped from descr only for the message
                                        ' text.
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dtRowC("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                                Case "V"
                                    Dim cboCustomFieldV As DropDownList = TryCast(Row.Cells(0).FindControl("cboU_" & dtRowC("aliasID")), DropDownList)
                                    If IsNumeric(cboCustomFieldV.SelectedValue) Then
                                        If Trim(customField) = "" Then
                                            ' Numeric dropdown value, written through CDbl. This
                                            ' fragment ends in ", ", which sits in the SET list
                                            ' the same way as ",".
                                            customField = "U_" & dtRowC("aliasID") & " = '" & CDbl(cboCustomFieldV.SelectedValue) & "', "
                                        Else
                                            customField = customField & "U_" & dtRowC("aliasID") & " = '" & CDbl(cboCustomFieldV.SelectedValue) & "', "
                                        End If
                                    Else
                                        ' A non-numeric selection ends the click here, before this
                                        ' row's UPDATE is built.
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(dtRowC("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                            End Select
                    End Select
                Next
                ' '------------------
                '   Custom fields
                ' '------------------

                If IsNumeric(txtQty.Text) = False Then
                    ' A quantity that is not a number defaults to 1 on Service documents, and the
                    ' 1 is written back to the textbox. On any other type it stops the click with
                    ' a popup.
                    If cboDocType.SelectedValue = "Service" Then
                        txtQty.Text = 1
                    Else
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(ItemCode, "'", ""), "Invalid quantity")
                        Exit Sub
                    End If
                End If
                Dim identifier As String = ""
                ' Rows with quantity 0 or below are skipped entirely, with no validation and no
                ' update, so their stored line is left as it was. For example, "0" and "-2" are
                ' both skipped.
                If CDbl(txtQty.Text) > 0 Then
                    ' Two paths. A bom row of class "FG" (lblBomID above 0, class compared in
                    ' upper case) also rescales its 'RM' lines. Every other row updates only
                    ' itself. lblBomID must be numeric for CDbl, and And evaluates both sides.
                    If (CDbl(lblBomID.Text) > 0) And (UCase(lblBomClass.Text) = "FG") Then

                        ' Numeric checks run before any CDbl on these fields. The first failure
                        ' shows its popup and ends the click.
                        If IsNumeric(txtQty.Text) = False Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(ItemCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        If IsNumeric(txtUnitPrice.Text) = False Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(ItemCode, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                        If IsNumeric(txtDiscount.Text) = False Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(ItemCode, "'", ""), "Invalid Discount %")
                            Exit Sub
                        End If
                        If IsNumeric(txtDiscountAmount.Text) = False Then
                            ShowPopupMessage("You have entered an invalid Discount Amount % for item code " & Replace(ItemCode, "'", ""), "Invalid Discount Amount")
                            Exit Sub
                        End If

                        ' The change test ends with CDbl(txtQty.Text) > 0, which is true for every
                        ' row that reaches this point. Each "FG" bom row with a positive quantity
                        ' is therefore rewritten whether or not another field changed.
                        If txtQty.Text <> lblQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text Or txtDiscount.Text <> lblDiscount.Text Or cboGvTaxcode.SelectedValue <> lblTaxcode.Text Or cboGvUom.SelectedValue <> lblUom.Text Or txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Or cboGvWarehouse.SelectedValue <> lblWarehouse.Text Or CDbl(txtQty.Text) > 0 Then
                            If IsNumeric(txtQty.Text) = False Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(ItemCode, "'", ""), "Invalid quantity")
                                Exit Sub
                            End If
                            If IsNumeric(txtUnitPrice.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(ItemCode, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If
                            If IsNumeric(txtDiscount.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(ItemCode, "'", ""), "Invalid Discount %")
                                Exit Sub
                            End If
                            If IsNumeric(txtDiscountAmount.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Discount Amount % for item code " & Replace(ItemCode, "'", ""), "Invalid Discount Amount")
                                Exit Sub
                            End If
                            ' Items per unit falls back to 1 on Service documents. On any other
                            ' type it must be numeric.
                            If IsNumeric(txtItemsPerUnit.Text) = False Then
                                If cboDocType.SelectedValue = "Service" Then
                                    txtItemsPerUnit.Text = 1
                                Else
                                    ShowPopupMessage("You have entered an invalid Items per Unit for item code " & Replace(ItemCode, "'", ""), "Invalid Items per Unit")
                                    Exit Sub
                                End If
                            End If

                            ' The exchange rate is normalized only when the currency is not "PHP":
                            ' a non-numeric or 0 rate becomes "1" and is written back to the
                            ' textbox. The later divisions by the rate run only in that same
                            ' non-"PHP" case.
                            Dim convertedPrice As Double = 0
                            If cboCurrency.SelectedValue = "PHP" Then
                                convertedPrice = CDbl(txtUnitPrice.Text)
                            Else
                                If IsNumeric(txtExchangeRate.Text) = False Then
                                    txtExchangeRate.Text = "1"
                                End If

                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                convertedPrice = CDbl(txtUnitPrice.Text) * CDbl(txtExchangeRate.Text)
                            End If

                            ' LineCurrency is always "PHP" and is written to currencyCode. The
                            ' lineCurrency column instead receives the currency dropdown's
                            ' selection.
                            Dim uomcd As String = ""
                            Dim InventoryUOM As String = ""
                            Dim itemperunit As Double = 1
                            Dim TaxCode As String = ""
                            Dim TaxCodeType As String = ""
                            Dim TaxAmount As Double = 0
                            Dim TaxRate As Double = 0
                            Dim LineCurrency As String = "PHP"
                            Dim lineTotalLocal As Double = 0
                            Dim lineTotalForeign As Double = 0

                            'Tax Calculation
                            Dim dtTaxCode As New DataTable
                            ' Looks up the selected tax group. The rate falls back to '0' when the
                            ' column is NULL.
                            sqlString = "select  ifnull(t.name,'') as taxName, " & _
                                      "         ifnull(t.rate,'0') as rate " & _
                                      "From TaxGroup t " & _
                                      "where t.code = '" & Replace(Trim(cboGvTaxcode.SelectedValue), "'", "''") & "' "
                            dtTaxCode = PC.GetSQLQuery(sqlString, Session("dbName"))
                            ' The body runs only when a TaxGroup row exists for the code. With no
                            ' match, TaxCode stays "", so the type becomes "E", the rate stays 0
                            ' and no tax is computed.
                            For Each dtRow In dtTaxCode.Rows
                                TaxCode = cboGvTaxcode.SelectedValue
                                TaxRate = dtRow("rate")
                                Session("taxrate") = TaxRate
                            Next

                            ' The type is "L" whenever the group is found, even with rate 0. Tax
                            ' is computed only when the rate is also above 0.
                            If Trim(TaxCode) = "" Then
                                TaxCodeType = "E"
                            Else
                                TaxCodeType = "L"
                            End If
                            ' These three overwrite the customer defaults so that the rebate lines
                            ' inserted later use this row's tax group. Every rewritten row
                            ' overwrites them again, and the last one wins.
                            newtaxgroup = TaxCode
                            newtaxcode = TaxCodeType
                            newtaxrate = TaxRate
                            'Tax Calculation End

                            If cboDocType.SelectedValue = "Service" Then
                                ' Service documents store no UOM, use 1 item per unit and skip the
                                ' warehouse check.
                                uomcd = ""
                                InventoryUOM = ""
                                itemperunit = 1
                            Else 'Document type items
                                'get the UOM Code
                                If lblUom.Text = "-1" Then
                                    uomcd = Trim(txtUom.Text) 'Temp textbox
                                Else
                                    ' Dropdown values carry the code before the first "<". For
                                    ' example, "ABC<XYZ" gives "ABC", and a value without "<" is
                                    ' used whole.
                                    Dim ucodeArray As String() = cboGvUom.SelectedValue.Split("<")
                                    uomcd = ucodeArray(0)
                                End If
                                ' Inventory UOM is copied from the hidden label unchanged.
                                InventoryUOM = lblInventoryUoM.Text

                                ' The text is converted implicitly to Double; it was checked as
                                ' numeric above.
                                itemperunit = txtItemsPerUnit.Text

                                'Warehouse Filtering 
                                If (Session("Q_FilterWHSE") = "Y") And (Session("U_FilterWHSE") = "Y") Then
                                    ' Runs only when both Session("Q_FilterWHSE") and
                                    ' Session("U_FilterWHSE") are "Y". The row passes when an
                                    ' active control header for the user has a line for the chosen
                                    ' warehouse with the row's item group or '165'. Testing
                                    ' h.isActive in WHERE drops any line without a header.
                                    Dim dtWarehouseFilter As New DataTable
                                    sqlString =
                                     "SELECT l.id " & _
                                     "FROM warehousecontroll l " & _
                                     " Left Join warehousecontrolh h on l.code=h.code " & _
                                     " Where h.isActive = 1 " & _
                                     "  and h.username = '" & Replace(Session("usernm"), "'", "''") & "' " & _
                                     "  and l.whsecode = '" & cboGvWarehouse.SelectedValue & "' " & _
                                     "  and (l.itemGroupCode = '" & lblItemgroup.Text & "'  or l.itemGroupCode = '165') "
                                    dtWarehouseFilter = PC.GetSQLQuery(sqlString, Session("dbName"))

                                    ' No match stops the click with a popup. Rows handled before
                                    ' this one are already updated.
                                    If dtWarehouseFilter.Rows.Count = 0 Then
                                        ShowPopupMessage("You are not authorized to add this itemcode " & Replace(Trim(ItemCode), "'", "") & " in warehouse " & cboGvWarehouse.SelectedValue & ".", "No Access")
                                        Exit Sub
                                    End If
                                End If
                            End If
                            ' Per-unit discount amount times quantity. For example, an amount of
                            ' 20 with quantity 3 gives 60.
                            Dim discountAmt As Double = CDbl(txtDiscountAmount.Text) * CDbl(txtQty.Text)

                            'Tax Calculation
                            If TaxRate > 0 And (TaxCodeType = "L") Then
                                ' "Y" means tax is already inside the net amount, so tax = net −
                                ' net / (1 + rate / 100). Example: price 112, quantity 1, no
                                ' discount, rate 12 gives 112 − 100 = 12.
                                If UCase(cboVATInc.SelectedValue) = "Y" Then
                                    TaxAmount = ((CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text)) - discountAmt) - (((CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text)) - discountAmt) / (1 + (TaxRate / 100)))
                                Else
                                    ' Exclusive case, where tax is added on top of net. Example:
                                    ' price 100, quantity 2, discount amount 5 (10 off in total),
                                    ' rate 12 gives (200 − 10) × 0.12 = 22.8.
                                    TaxAmount = ((CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text)) - discountAmt) * (TaxRate / 100)
                                End If

                            Else
                                ' Zero when the rate is 0 or no tax group was found.
                                TaxAmount = 0
                            End If
                            'Tax Calculation End

                            If UCase(cboVATInc.SelectedValue) = "Y" Then
                                ' Inclusive case: the total is the net amount, which already
                                ' contains the tax. In the example above it stays 112.
                                lineTotalLocal = (CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text)) - discountAmt
                            Else
                                ' Exclusive case: net plus tax. The example above gives 190 + 22.8
                                ' = 212.8.
                                lineTotalLocal = ((CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text)) - discountAmt) + TaxAmount
                            End If
                            ' Multiplied by the rate as entered. For "PHP" the rate is not
                            ' normalized, and with a rate of 1 the foreign total equals the local
                            ' one.
                            lineTotalForeign = lineTotalLocal * CDbl(txtExchangeRate.Text)
                            If cboCurrency.SelectedValue <> "PHP" Then
                                ' The shown price is converted already: the total above is the foreign one, as adding the line stores it.
                                lineTotalForeign = lineTotalLocal
                                ' Example: an entered total of 112 at rate 50 gives a foreign
                                ' total of 112, a local total of 2.24, and a tax of 12 that
                                ' becomes 0.24.
                                lineTotalLocal = lineTotalForeign / CDbl(txtExchangeRate.Text)
                                TaxAmount = TaxAmount / CDbl(txtExchangeRate.Text)
                            End If

                            'Update row

                            sqlString = "Update salesquotationl " & _
            "set " & _
            "  itemnm = '" & EscapeSqlText(Trim(txtDescription.Text)) & "', " & _
            "   unitprice = '" & (CDbl(txtUnitPrice.Text)) & "', " & _
            "   currencyCode  = '" & LineCurrency & "', " & _
            "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
            "   qty = '" & (CDbl(txtQty.Text)) & "', " & _
            "   wrhse = '" & cboGvWarehouse.SelectedValue & "', " & _
            "    UoMCode = '" & EscapeSqlText(uomcd) & "', " & _
            "   discount = '" & (CDbl(txtDiscount.Text)) & "', " & _
            "   discountamount = '" & (CDbl(txtDiscountAmount.Text)) & "', " & customField & _
            "   inventoryUOM = '" & InventoryUOM & "', " & _
            "   ItemsPerUnit = '" & itemperunit & "', " & _
            "   taxCode = '" & TaxCode & "', " & _
            "   taxAmount = '" & TaxAmount & "', " & _
            "   lineTotalLocal = '" & lineTotalLocal & "', " & _
            "   lineCurrency = '" & cboCurrency.SelectedValue & "', " & _
            "   lineTotalForeign = '" & lineTotalForeign & "', " & _
            "   vatinc = '" & cboVATInc.SelectedValue & "', " & _
            "   ocrCode = '" & Trim(EscapeSqlText(txtOcrCode.Text)) & "', " & _
            "  ocrCode2 = '" & Trim(EscapeSqlText(txtOcrCode2.Text)) & "', " & _
            "  ocrCode3 = '" & Trim(EscapeSqlText(txtOcrCode3.Text)) & "', " & _
            "  ocrCode4 = '" & Trim(EscapeSqlText(txtOcrCode4.Text)) & "', " & _
            " ocrCode5 = '" & Trim(EscapeSqlText(txtOcrCode5.Text)) & "', " & _
            "   isFreeItem = '" & cboGvFreeItem.SelectedValue & "', " & _
            "  WarrntTmpl = '" & Trim(EscapeSqlText(txtWarranty.Text)) & "'" & _
            "where sqlid = '" & SolId & "' "
                            ' Writes every recomputed value to the row with this sqlid, with the
                            ' custom field fragments placed after discountamount. Numbers are
                            ' concatenated as Double text inside quotes. The unit price is stored
                            ' as entered, not multiplied by the rate.
                            PC.RunSQL(sqlString, Session("dbName"))
                            'Update Raw Materials
                            sqlString = "Update salesquotationl ln " & _
                                          "JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode " & _
                                          " set  " & _
                                          " ln.qty = (" & CDbl(txtQty.Text) & " *" & " b.qty) " & _
                                          "where ln.transno='" & Replace(Trim(txtTransNo.Text), "'", "''") & "'" & _
                                          "        and ln.brcode='" & Session("brcode") & "' " & _
                                          "       and ln.usercd='" & Session("usercd") & "' " & _
                                          "       and ln.bomID='" & lblBomID.Text & "' " & _
                                          "       and ln.bomClass='RM' "
                            ' Then rescales the 'RM' lines of the same bomID in this transaction,
                            ' branch and user. Each line whose item appears in bomrawmaterials for
                            ' that bomID gets the row quantity times the component quantity. For
                            ' example, a row quantity of 3 and a component quantity of 2 give 6.
                            PC.RunSQL(sqlString, Session("dbName"))

                        End If

                    Else 'no bomidfor fgs


                        ' Rows with no bomID, or a bom row not of class "FG". The test again ends
                        ' with the quantity term, which is always true here.
                        If (txtQty.Text <> lblQty.Text) Or (txtUnitPrice.Text <> lblUnitPrice.Text) Or (txtDiscount.Text <> lblDiscount.Text) Or (cboGvTaxcode.SelectedValue <> lblTaxcode.Text) Or (cboGvUom.SelectedValue <> lblUom.Text) Or (cboGvWarehouse.SelectedValue <> lblWarehouse.Text) Or (txtOcrCode.Text <> lblOcrCode.Text) Or (txtOcrCode2.Text <> lblOcrCode2.Text) Or (txtOcrCode3.Text <> lblOcrCode3.Text) Or (txtOcrCode4.Text <> lblOcrCode4.Text) Or (txtOcrCode5.Text <> lblOcrCode5.Text) Or (CDbl(txtQty.Text) > 0) Then

                            ' The checks are nested. When items per unit is not numeric on a
                            ' Service document, it is set to 1 and the price and discount checks
                            ' in the Else part are not reached for that row.
                            If IsNumeric(txtQty.Text) = False Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(ItemCode, "'", ""), "Invalid quantity")
                                Exit Sub
                            Else
                                If IsNumeric(txtItemsPerUnit.Text) = False Then
                                    If cboDocType.SelectedValue = "Service" Then
                                        txtItemsPerUnit.Text = 1
                                    Else
                                        ShowPopupMessage("You have entered an invalid Items per Unit for item code " & Replace(ItemCode, "'", ""), "Invalid Items per Unit")
                                        Exit Sub
                                    End If
                                Else
                                    If IsNumeric(txtUnitPrice.Text) = False Then
                                        ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(ItemCode, "'", ""), "Invalid unit price")
                                        Exit Sub
                                    End If

                                    If IsNumeric(txtDiscount.Text) = False Then
                                        ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(ItemCode, "'", ""), "Invalid Discount %")
                                        Exit Sub
                                    End If
                                    If IsNumeric(txtDiscountAmount.Text) = False Then
                                        ShowPopupMessage("You have entered an invalid Discount Amount % for item code " & Replace(ItemCode, "'", ""), "Invalid Discount Amount")
                                        Exit Sub
                                    End If

                                End If
                            End If
                            ' Same currency handling and rate normalization as the "FG" path,
                            ' normalizing only for currencies other than "PHP".
                            Dim convertedPrice As Double = 0
                            If cboCurrency.SelectedValue = "PHP" Then
                                convertedPrice = CDbl(txtUnitPrice.Text)
                            Else
                                If IsNumeric(txtExchangeRate.Text) = False Then
                                    txtExchangeRate.Text = "1"
                                End If

                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                convertedPrice = CDbl(txtUnitPrice.Text) * CDbl(txtExchangeRate.Text)
                            End If

                            Dim uomcd As String = ""
                            Dim InventoryUOM As String = ""
                            Dim itemperunit As Double = 1
                            Dim TaxCode As String = ""
                            Dim TaxCodeType As String = ""
                            Dim TaxAmount As Double = 0
                            Dim TaxRate As Double = 0
                            Dim LineCurrency As String = "PHP"
                            Dim lineTotalLocal As Double = 0
                            Dim lineTotalForeign As Double = 0

                            'Tax Calculation
                            Dim dtTaxCode As New DataTable
                            ' Same tax group lookup as the other path. It overwrites
                            ' Session("taxrate") whenever a group is found.
                            sqlString = "select  ifnull(t.name,'') as taxName, " & _
                                      "         ifnull(t.rate,'0') as rate " & _
                                      "From TaxGroup t " & _
                                      "where t.code = '" & Replace(Trim(cboGvTaxcode.SelectedValue), "'", "''") & "' "
                            dtTaxCode = PC.GetSQLQuery(sqlString, Session("dbName"))
                            ' With no matching TaxGroup row the loop never runs, so the code stays
                            ' "" and the rate stays 0.
                            For Each dtRow In dtTaxCode.Rows
                                TaxCode = cboGvTaxcode.SelectedValue
                                TaxRate = dtRow("rate")
                                Session("taxrate") = TaxRate
                            Next

                            If Trim(TaxCode) = "" Then
                                TaxCodeType = "E"
                            Else
                                TaxCodeType = "L"
                            End If
                            ' These overwrite the customer defaults again, so the rebate lines
                            ' follow whichever row was rewritten last in grid order.
                            newtaxgroup = TaxCode
                            newtaxcode = TaxCodeType
                            newtaxrate = TaxRate
                            'Tax Calculation End
                            If cboDocType.SelectedValue = "Service" Then
                                uomcd = ""
                                InventoryUOM = ""
                                itemperunit = 1
                            Else 'Document type items
                                'get the UOM Code
                                If lblUom.Text = "-1" Then
                                    uomcd = Trim(txtUom.Text) 'Temp textbox
                                Else
                                    Dim ucodeArray As String() = cboGvUom.SelectedValue.Split("<")
                                    ' Code before the first "<" of the dropdown value, exactly as
                                    ' in the other path.
                                    uomcd = ucodeArray(0)
                                End If
                                InventoryUOM = lblInventoryUoM.Text

                                ' The items per unit text becomes a Double, which is 1 when it was
                                ' defaulted above.
                                itemperunit = txtItemsPerUnit.Text

                                'Warehouse Filtering 
                                If (Session("Q_FilterWHSE") = "Y") And (Session("U_FilterWHSE") = "Y") Then
                                    Dim dtWarehouseFilter As New DataTable
                                    ' Same warehouse rule: an active control header for the user,
                                    ' with the chosen warehouse and the row's item group or '165'.
                                    sqlString =
                                     "SELECT l.id " & _
                                     "FROM warehousecontroll l " & _
                                     " Left Join warehousecontrolh h on l.code=h.code " & _
                                     " Where h.isActive = 1 " & _
                                     "  and h.username = '" & Replace(Session("usernm"), "'", "''") & "' " & _
                                     "  and l.whsecode = '" & cboGvWarehouse.SelectedValue & "' " & _
                                     "  and (l.itemGroupCode = '" & lblItemgroup.Text & "' or l.itemGroupCode = '165')"
                                    dtWarehouseFilter = PC.GetSQLQuery(sqlString, Session("dbName"))

                                    ' An empty result ends the click. Earlier rows remain written.
                                    If dtWarehouseFilter.Rows.Count = 0 Then
                                        ShowPopupMessage("You are not authorized to add this itemcode " & Replace(Trim(ItemCode), "'", "") & " in warehouse " & cboGvWarehouse.SelectedValue & ".", "No Access")
                                        Exit Sub
                                    End If
                                End If
                            End If
                            ' Same per-unit discount times quantity. For example, an amount of 5
                            ' with quantity 4 gives 20.
                            Dim discountAmt As Double = CDbl(txtDiscountAmount.Text) * CDbl(txtQty.Text)
                            'Tax Calculation
                            If (TaxRate > 0) And (TaxCodeType = "L") Then
                                If UCase(cboVATInc.SelectedValue) = "Y" Then
                                    ' Same extraction of tax from an inclusive amount. Example:
                                    ' 224 at rate 12 gives 224 − 200 = 24.
                                    TaxAmount = ((CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text)) - discountAmt) - (((CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text)) - discountAmt) / (1 + (TaxRate / 100)))
                                Else
                                    ' Same addition on top for exclusive rows. Example: a net of
                                    ' 50 at rate 12 gives 6.
                                    TaxAmount = ((CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text)) - discountAmt) * (TaxRate / 100)
                                End If

                            Else
                                TaxAmount = 0
                            End If
                            'Tax Calculation End
                            If UCase(cboVATInc.SelectedValue) = "Y" Then
                                lineTotalLocal = (CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text)) - discountAmt
                            Else
                                lineTotalLocal = ((CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text)) - discountAmt) + TaxAmount
                            End If
                            ' Same conversion to the foreign total as in the other path.
                            lineTotalForeign = lineTotalLocal * CDbl(txtExchangeRate.Text)
                            If cboCurrency.SelectedValue <> "PHP" Then
                                ' The shown price is converted already: the total above is the foreign one, as adding the line stores it.
                                lineTotalForeign = lineTotalLocal
                                lineTotalLocal = lineTotalForeign / CDbl(txtExchangeRate.Text)
                                ' For non-"PHP" lines the tax is stored divided by the rate,
                                ' matching the local total computed just above.
                                TaxAmount = TaxAmount / CDbl(txtExchangeRate.Text)
                            End If

                            'update row
                            sqlString = "Update salesquotationl " & _
         "set " & _
         "  itemnm = '" & EscapeSqlText(Trim(txtDescription.Text)) & "', " & _
         "   unitprice = '" & (CDbl(txtUnitPrice.Text)) & "', " & _
         "   currencyCode  = '" & LineCurrency & "', " & _
         "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
         "   qty = '" & (CDbl(txtQty.Text)) & "', " & _
         "   wrhse = '" & cboGvWarehouse.SelectedValue & "', " & _
         "    UoMCode = '" & EscapeSqlText(uomcd) & "', " & _
         "   discount = '" & (CDbl(txtDiscount.Text)) & "', " & _
         "   discountamount = '" & (CDbl(txtDiscountAmount.Text)) & "', " & _
         "   inventoryUOM = '" & InventoryUOM & "', " & _
         "   ItemsPerUnit = '" & itemperunit & "', " & _
         "   taxCode = '" & TaxCode & "', " & _
         "   taxAmount = '" & TaxAmount & "', " & _
         "   lineTotalLocal = '" & lineTotalLocal & "', " & customField & _
         "   lineCurrency = '" & cboCurrency.SelectedValue & "', " & _
         "   lineTotalForeign = '" & lineTotalForeign & "', " & _
         "   vatinc = '" & cboVATInc.SelectedValue & "', " & _
         "   ocrCode = '" & Trim(EscapeSqlText(txtOcrCode.Text)) & "', " & _
         "  ocrCode2 = '" & Trim(EscapeSqlText(txtOcrCode2.Text)) & "', " & _
         "  ocrCode3 = '" & Trim(EscapeSqlText(txtOcrCode3.Text)) & "', " & _
         "  ocrCode4 = '" & Trim(EscapeSqlText(txtOcrCode4.Text)) & "', " & _
         "  ocrCode5 = '" & Trim(EscapeSqlText(txtOcrCode5.Text)) & "', " & _
         "  isFreeItem = '" & cboGvFreeItem.SelectedValue & "', " & _
         "  WarrntTmpl = '" & Trim(EscapeSqlText(txtWarranty.Text)) & "'" & _
         "where sqlid = '" & SolId & "' "
                            ' Same UPDATE keyed by sqlid, but here the custom field fragments
                            ' follow lineTotalLocal. No 'RM' rescale follows, because these rows
                            ' have no "FG" bom.
                            PC.RunSQL(sqlString, Session("dbName"))

                        End If

                    End If
                End If

            End If
        Next
        ' The rebate pass runs only for document type "Item". Service documents get the deletes
        ' and row updates but no rebate lines.
        If cboDocType.SelectedValue = "Item" Then


            Dim dtRebate As New DataTable
            ' A blank transaction number reads the draft lines: transno '' and lnstatus '' for
            ' this branch and user. A saved number reads every line of that transaction, whatever
            ' its branch or user.
            If Trim(txtTransNo.Text) = "" Then
                sqlString = "select p.serNo, " & _
                "       p.itemcd, " & _
                "       p.itemnm, " & _
                "       p.qty, " & _
                "       p.qty as openQty, " & _
                "       ifnull(p.vatinc,'N') as vatinc, " & _
                "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                "       ifnull(p.bomID,'0') as bomID, " & _
                "       ifnull(p.bomClass,'') as bomClass, " & _
                "       p.discount, " & _
                "       p.discountamount, " & _
                "       p.inventoryUoM, " & _
                "       p.ItemsPerUnit, " & _
                "       p.taxCode, " & _
                "       ifnull(p.taxAmount,0) as taxAmount, " & _
                "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                "       p.lineCurrency, " & _
                "       p.currencyCode, " & _
                "       p.wrhse, " & _
                "       p.sqlid as id, " & _
                "       p.ocrCode, " & _
                "       p.ocrCode2, " & _
                "       p.ocrCode3 " & _
                "From salesquotationl p " & _
                "Left Join Item I " & _
                "  on p.itemcd = I.itmcode " & _
                "where p.qty> 0 and p.transno='" & "" & "' " & _
                "       and p.lnstatus='" & "" & "'" & _
                "        and p.brcode='" & Session("brcode") & "'" & _
                "       and p.usercd='" & Session("usercd") & "' " & _
                "       and ( " & _
                "                (ifnull(p.bomID,'0') = 0) " & _
                "                or " & _
                "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                "           ) " & _
                "Order by p.ocrCode, p.ocrCode2, p.ocrCode3 "

            Else
                ' Both queries keep lines with a positive quantity that have no bomID or are bom
                ' "FG". 'RM' lines and generated rebate lines (quantity -1) therefore never feed
                ' the rebate basis. Ordering by the three ocrCodes brings equal combinations
                ' together, which the grouping loop relies on.
                sqlString = "select p.serNo, " & _
                "       p.itemcd, " & _
                "       p.itemnm, " & _
                "       p.qty, " & _
                "       p.qty as openQty, " & _
                "       ifnull(p.vatinc,'N') as vatinc, " & _
                "       ifNull(i.itmsgrpcod,0) as itmsgrpcod, " & _
                "       ifnull(p.UoMCode,'') as UoMCode, " & _
                "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                "       ifnull(p.bomID,'0') as bomID, " & _
                "       ifnull(p.bomClass,'') as bomClass, " & _
                "       p.discount, " & _
                "       p.discountamount, " & _
                "       p.inventoryUoM, " & _
                "       p.ItemsPerUnit, " & _
                "       p.taxCode, " & _
                "       ifnull(p.taxAmount,0) as taxAmount, " & _
                "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                "       p.lineCurrency, " & _
                "       p.currencyCode, " & _
                "       p.wrhse, " & _
                "       p.sqlid as id, " & _
                "       p.ocrCode, " & _
                "       p.ocrCode2, " & _
                "       p.ocrCode3 " & _
                "From salesquotationl p " & _
                "Left Join Item I " & _
                "  on p.itemcd = I.itmcode " & _
                "where p.qty> 0 and p.transno='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
                "        and ( " & _
                "                (ifnull(p.bomID,'0') = 0) " & _
                "                or " & _
                "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                "           ) " & _
                "Order by p.ocrCode, p.ocrCode2, p.ocrCode3 "
            End If
            ' The lineTotal column takes lineTotalLocal for "PHP" lines and lineTotalForeign
            ' otherwise, formatted to two decimals by format().
            dtRebate = PC.GetSQLQuery(sqlString, Session("dbName"))
            ' Hold the ocrCode combination of the group now being accumulated. tempocrCodeFirst
            ' stays True until the first row is read.
            Dim tempocrCode As String = ""
            Dim tempocrCode2 As String = ""
            Dim tempocrCode3 As String = ""
            Dim tempocrCodeFirst As Boolean = True
            For Each dtRow In dtRebate.Rows
                Dim DPrice As Double = CDbl(dtRow("uprice"))
                Dim unitPrice As Double = CDbl(dtRow("uprice"))
                Dim qty As Double = CDbl(dtRow("qty"))
                Dim priceDiscount As Double = 0
                Dim lineTotal As Double = 0
                ' The rebate basis is the line total less its tax. For example, a lineTotal of 112
                ' with tax 12 gives 100. unitPrice starts at this basis and is reduced by each
                ' applied tier.
                lineTotal = CDbl(dtRow("lineTotal")) - CDbl(dtRow("taxAmount"))
                unitPrice = lineTotal

                ' The first row only records its group. Nothing has been accumulated yet, so there
                ' is nothing to write.
                If tempocrCodeFirst Then
                    tempocrCodeFirst = False
                    tempocrCode = dtRow("ocrCode")
                    tempocrCode2 = dtRow("ocrCode2")
                    tempocrCode3 = dtRow("ocrCode3")
                Else
                    ' The group key is compared after Trim. A difference in any of the three ends
                    ' the previous group. Slots with a non-blank name and a positive total are
                    ' inserted under the previous group's codes, the totals reset, and the new
                    ' group is adopted. The current row's discounts then count toward the new
                    ' group.
                    If Trim(tempocrCode) <> Trim(dtRow("ocrCode")) Or Trim(tempocrCode2) <> Trim(dtRow("ocrCode2")) Or Trim(tempocrCode3) <> Trim(dtRow("ocrCode3")) Then
                        'new grp
                        If Trim(item1) <> "" And item1amt > 0 Then
                            ' Inserts one rebate line for slot 1 through INSERT ... SELECT from
                            ' ITEM, using the earliest-added item with that name. If no item
                            ' matches, nothing is inserted. serno and itemcd both receive itmcode.
                            sqlString = "Insert Into salesquotationl ( " & _
              "transno, " & _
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
              " taxCode, taxAmount )   " & _
              " SELECT  " & _
              "       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
              "       '" & Session("brcode") & "', " & _
              "       '" & Session("usercd") & "', " & _
              "       itmcode, " & _
              "       itmcode, " & _
              "       '" & Replace(Trim(item1), "'", "''") & "', " & _
              "       '" & item1amt & "', " & _
              "       '-1', " & _
              "       '', " & _
              "       '', " & _
              "       '" & cboWarehouse.SelectedValue & "', " & _
              "       now(), " & _
              "       '0', " & _
              "       'FG', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item1amt * -1, (item1amt * -1) + (item1amt * (((newtaxrate * -1) / 100)))) & "', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item1amt * -1, (item1amt * -1) + (item1amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
              "       '" & tempocrCode & "', " & _
              "       '" & tempocrCode2 & "', " & _
              "       '" & tempocrCode3 & "'," & _
              "       '" & newtaxgroup & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item1amt * (((newtaxrate * -1) / 100)))) & "' " & _
              "   From ITEM  " & _
              "   Where itmnme = '" & Replace(Trim(item1), "'", "''") & "' order by dtadded limit 1 " & _
              "  "
                            ' unitprice is the accumulated amount, with qty '-1', bomID '0',
                            ' bomClass 'FG', lnstatus '' and the header warehouse. lineTotalLocal
                            ' is −amount, minus amount × rate / 100 unless the rate is 0 or the
                            ' code is "E". Example: 10 at 12 gives −11.2, tax −1.2, and a foreign
                            ' total of −11.2 × rate.
                            PC.RunSQL(sqlString, Session("dbName"))
                        End If

                        ' Slot 2 flush, with the same columns and values. It runs only with a
                        ' non-blank name and a positive total.
                        If Trim(item2) <> "" And item2amt > 0 Then
                            sqlString = "Insert Into salesquotationl ( " & _
              "transno, " & _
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
              " taxCode, taxAmount  )   " & _
              " SELECT  " & _
              "       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
              "       '" & Session("brcode") & "', " & _
              "       '" & Session("usercd") & "', " & _
              "       itmcode, " & _
              "       itmcode, " & _
              "       '" & Replace(Trim(item2), "'", "''") & "', " & _
              "       '" & item2amt & "', " & _
              "       '-1', " & _
              "       '', " & _
              "       '', " & _
              "       '" & cboWarehouse.SelectedValue & "', " & _
              "       now(), " & _
              "       '0', " & _
              "       'FG', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item2amt * -1, (item2amt * -1) + (item2amt * (((newtaxrate * -1) / 100)))) & "', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item2amt * -1, (item2amt * -1) + (item2amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
              "       '" & tempocrCode & "', " & _
              "       '" & tempocrCode2 & "', " & _
              "       '" & tempocrCode3 & "'," & _
              "       '" & newtaxgroup & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item2amt * (((newtaxrate * -1) / 100)))) & "' " & _
              "   From ITEM  " & _
              "   Where itmnme = '" & Replace(Trim(item2), "'", "''") & "' order by dtadded limit 1 " & _
              "  "
                            PC.RunSQL(sqlString, Session("dbName"))
                        End If

                        ' Slot 3 flush for the group that just ended.
                        If Trim(item3) <> "" And item3amt > 0 Then
                            sqlString = "Insert Into salesquotationl ( " & _
              "transno, " & _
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
              " taxCode, taxAmount  )   " & _
              " SELECT  " & _
              "       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
              "       '" & Session("brcode") & "', " & _
              "       '" & Session("usercd") & "', " & _
              "       itmcode, " & _
              "       itmcode, " & _
              "       '" & Replace(Trim(item3), "'", "''") & "', " & _
              "       '" & item3amt & "', " & _
              "       '-1', " & _
              "       '', " & _
              "       '', " & _
              "       '" & cboWarehouse.SelectedValue & "', " & _
              "       now(), " & _
              "       '0', " & _
              "       'FG', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item3amt * -1, (item3amt * -1) + (item3amt * (((newtaxrate * -1) / 100)))) & "', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item3amt * -1, (item3amt * -1) + (item3amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
              "       '" & tempocrCode & "', " & _
              "       '" & tempocrCode2 & "', " & _
              "       '" & tempocrCode3 & "'," & _
              "       '" & newtaxgroup & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item3amt * (((newtaxrate * -1) / 100)))) & "' " & _
              "   From ITEM  " & _
              "   Where itmnme = '" & Replace(Trim(item3), "'", "''") & "' order by dtadded limit 1 " & _
              "  "
                            PC.RunSQL(sqlString, Session("dbName"))
                        End If

                        ' Slot 4 flush. It uses the tempocrCode values, which still hold the
                        ' previous group here.
                        If Trim(item4) <> "" And item4amt > 0 Then
                            sqlString = "Insert Into salesquotationl ( " & _
              "transno, " & _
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
              " taxCode, taxAmount  )   " & _
              " SELECT  " & _
              "       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
              "       '" & Session("brcode") & "', " & _
              "       '" & Session("usercd") & "', " & _
              "       itmcode, " & _
              "       itmcode, " & _
              "       '" & Replace(Trim(item4), "'", "''") & "', " & _
              "       '" & item4amt & "', " & _
              "       '-1', " & _
              "       '', " & _
              "       '', " & _
              "       '" & cboWarehouse.SelectedValue & "', " & _
              "       now(), " & _
              "       '0', " & _
              "       'FG', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item4amt * -1, (item4amt * -1) + (item4amt * (((newtaxrate * -1) / 100)))) & "', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item4amt * -1, (item4amt * -1) + (item4amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
              "       '" & tempocrCode & "', " & _
              "       '" & tempocrCode2 & "', " & _
              "       '" & tempocrCode3 & "'," & _
              "       '" & newtaxgroup & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item4amt * (((newtaxrate * -1) / 100)))) & "' " & _
              "   From ITEM  " & _
              "   Where itmnme = '" & Replace(Trim(item4), "'", "''") & "' order by dtadded limit 1 " & _
              "  "
                            PC.RunSQL(sqlString, Session("dbName"))
                        End If

                        ' Slot 5 flush, with the tax from newtaxgroup, newtaxcode and newtaxrate.
                        If Trim(item5) <> "" And item5amt > 0 Then
                            sqlString = "Insert Into salesquotationl ( " & _
              "transno, " & _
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
              " taxCode, taxAmount  )   " & _
              " SELECT  " & _
              "       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
              "       '" & Session("brcode") & "', " & _
              "       '" & Session("usercd") & "', " & _
              "       itmcode, " & _
              "       itmcode, " & _
              "       '" & Replace(Trim(item5), "'", "''") & "', " & _
              "       '" & item5amt & "', " & _
              "       '-1', " & _
              "       '', " & _
              "       '', " & _
              "       '" & cboWarehouse.SelectedValue & "', " & _
              "       now(), " & _
              "       '0', " & _
              "       'FG', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item5amt * -1, (item5amt * -1) + (item5amt * (((newtaxrate * -1) / 100)))) & "', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item5amt * -1, (item5amt * -1) + (item5amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
              "       '" & tempocrCode & "', " & _
              "       '" & tempocrCode2 & "', " & _
              "       '" & tempocrCode3 & "'," & _
              "       '" & newtaxgroup & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item5amt * (((newtaxrate * -1) / 100)))) & "' " & _
              "   From ITEM  " & _
              "   Where itmnme = '" & Replace(Trim(item5), "'", "''") & "' order by dtadded limit 1 " & _
              "  "
                            PC.RunSQL(sqlString, Session("dbName"))
                        End If

                        ' Slot 6 flush for the group that just ended.
                        If Trim(item6) <> "" And item6amt > 0 Then
                            sqlString = "Insert Into salesquotationl ( " & _
              "transno, " & _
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
              " taxCode, taxAmount  )   " & _
              " SELECT  " & _
              "       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
              "       '" & Session("brcode") & "', " & _
              "       '" & Session("usercd") & "', " & _
              "       itmcode, " & _
              "       itmcode, " & _
              "       '" & Replace(Trim(item6), "'", "''") & "', " & _
              "       '" & item6amt & "', " & _
              "       '-1', " & _
              "       '', " & _
              "       '', " & _
              "       '" & cboWarehouse.SelectedValue & "', " & _
              "       now(), " & _
              "       '0', " & _
              "       'FG', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item6amt * -1, (item6amt * -1) + (item6amt * (((newtaxrate * -1) / 100)))) & "', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item6amt * -1, (item6amt * -1) + (item6amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
              "       '" & tempocrCode & "', " & _
              "       '" & tempocrCode2 & "', " & _
              "       '" & tempocrCode3 & "'," & _
              "       '" & newtaxgroup & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item6amt * (((newtaxrate * -1) / 100)))) & "' " & _
              "   From ITEM  " & _
              "   Where itmnme = '" & Replace(Trim(item6), "'", "''") & "' order by dtadded limit 1 " & _
              "  "
                            PC.RunSQL(sqlString, Session("dbName"))
                        End If

                        ' Slot 7 flush for the group that just ended.
                        If Trim(item7) <> "" And item7amt > 0 Then
                            sqlString = "Insert Into salesquotationl ( " & _
              "transno, " & _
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
              " taxCode, taxAmount  )   " & _
              " SELECT  " & _
              "       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
              "       '" & Session("brcode") & "', " & _
              "       '" & Session("usercd") & "', " & _
              "       itmcode, " & _
              "       itmcode, " & _
              "       '" & Replace(Trim(item7), "'", "''") & "', " & _
              "       '" & item7amt & "', " & _
              "       '-1', " & _
              "       '', " & _
              "       '', " & _
              "       '" & cboWarehouse.SelectedValue & "', " & _
              "       now(), " & _
              "       '0', " & _
              "       'FG', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item7amt * -1, (item7amt * -1) + (item7amt * (((newtaxrate * -1) / 100)))) & "', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item7amt * -1, (item7amt * -1) + (item7amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
              "       '" & tempocrCode & "', " & _
              "       '" & tempocrCode2 & "', " & _
              "       '" & tempocrCode3 & "'," & _
              "       '" & newtaxgroup & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item7amt * (((newtaxrate * -1) / 100)))) & "' " & _
              "   From ITEM  " & _
              "   Where itmnme = '" & Replace(Trim(item7), "'", "''") & "' order by dtadded limit 1 " & _
              "  "
                            PC.RunSQL(sqlString, Session("dbName"))
                        End If

                        ' Slot 8 flush, the last one before the totals reset.
                        If Trim(item8) <> "" And item8amt > 0 Then
                            sqlString = "Insert Into salesquotationl ( " & _
              "transno, " & _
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
              " taxCode, taxAmount  )   " & _
              " SELECT  " & _
              "       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
              "       '" & Session("brcode") & "', " & _
              "       '" & Session("usercd") & "', " & _
              "       itmcode, " & _
              "       itmcode, " & _
              "       '" & Replace(Trim(item8), "'", "''") & "', " & _
              "       '" & item8amt & "', " & _
              "       '-1', " & _
              "       '', " & _
              "       '', " & _
              "       '" & cboWarehouse.SelectedValue & "', " & _
              "       now(), " & _
              "       '0', " & _
              "       'FG', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item8amt * -1, (item8amt * -1) + (item8amt * (((newtaxrate * -1) / 100)))) & "', " & _
              "       '" & cboCurrency.SelectedValue & "', " & _
              "       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item8amt * -1, (item8amt * -1) + (item8amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
              "       '" & tempocrCode & "', " & _
              "       '" & tempocrCode2 & "', " & _
              "       '" & tempocrCode3 & "'," & _
              "       '" & newtaxgroup & "', " & _
              "       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item8amt * (((newtaxrate * -1) / 100)))) & "' " & _
              "   From ITEM  " & _
              "   Where itmnme = '" & Replace(Trim(item8), "'", "''") & "' order by dtadded limit 1 " & _
              "  "
                            PC.RunSQL(sqlString, Session("dbName"))
                        End If
                        ' Reset after the flush so the next group starts from 0.
                        item1amt = 0
                        item2amt = 0
                        item3amt = 0
                        item4amt = 0
                        item5amt = 0
                        item6amt = 0
                        item7amt = 0
                        item8amt = 0
                        ' Adopt the new group's codes. The current row's tiers below then add to
                        ' the fresh totals.
                        tempocrCode = dtRow("ocrCode")
                        tempocrCode2 = dtRow("ocrCode2")
                        tempocrCode3 = dtRow("ocrCode3")
                    End If

                End If
                ' The query already restricts to positive quantities, so this passes for every
                ' returned row.
                If qty > 0 Then
                    ' Tier 1 adds to the first non-blank slot from item1 on, tier 2 from item2,
                    ' tier 3 from item3 and tier 4 from item4. For example, with item1 blank and
                    ' item2 "X", tiers 1 and 2 both add to item2amt. With no non-blank slot from
                    ' that point, the amount is only subtracted.
                    If Disc1 > 0 Then
                        Dim rebdisc As String = UCase(Trim(Discbase1))
                        ' There is no Case Else here, but priceDiscount starts at 0 for each row,
                        ' so an unrecognized base gives 0 for tier 1.
                        Select Case rebdisc
                            Case "GROSS"
                                ' "GROSS" always takes the percent of the row's full basis, while
                                ' "NET" takes it of the running price left after the earlier
                                ' tiers.
                                priceDiscount = (lineTotal) * (Disc1 / 100)
                            Case "NET"
                                priceDiscount = (unitPrice) * (Disc1 / 100)

                        End Select
                        ' Subtracted so that later "NET" tiers see the reduced price.
                        unitPrice = unitPrice - priceDiscount
                        If Trim(item1) <> "" Then
                            item1amt = item1amt + priceDiscount
                        ElseIf Trim(item2) <> "" Then
                            item2amt = item2amt + priceDiscount
                        ElseIf Trim(item3) <> "" Then
                            item3amt = item3amt + priceDiscount
                        ElseIf Trim(item4) <> "" Then
                            item4amt = item4amt + priceDiscount
                        ElseIf Trim(item5) <> "" Then
                            item5amt = item5amt + priceDiscount
                        ElseIf Trim(item6) <> "" Then
                            item6amt = item6amt + priceDiscount
                        ElseIf Trim(item7) <> "" Then
                            item7amt = item7amt + priceDiscount
                        ElseIf Trim(item8) <> "" Then
                            item8amt = item8amt + priceDiscount

                        End If
                    End If

                    ' Example with a basis of 100: tier 1 "NET" 10 gives 10 and leaves 90. Tier 2
                    ' "NET" 5 then gives 4.5 and leaves 85.5. With "GROSS" 5 instead, tier 2 gives
                    ' 5.
                    If Disc2 > 0 Then
                        Dim rebdisc As String = UCase(Trim(Discbase2))
                        Select Case rebdisc
                            Case "GROSS"
                                priceDiscount = (lineTotal) * (Disc2 / 100)
                            Case "NET"
                                priceDiscount = (unitPrice) * (Disc2 / 100)
                            ' Resets to 0 so that tier 1's amount is not added a second time.
                            Case Else
                                priceDiscount = 0

                        End Select
                        unitPrice = unitPrice - priceDiscount
                        If Trim(item2) <> "" Then
                            item2amt = item2amt + priceDiscount
                        ElseIf Trim(item3) <> "" Then
                            item3amt = item3amt + priceDiscount
                        ElseIf Trim(item4) <> "" Then
                            item4amt = item4amt + priceDiscount
                        ElseIf Trim(item5) <> "" Then
                            item5amt = item5amt + priceDiscount
                        ElseIf Trim(item6) <> "" Then
                            item6amt = item6amt + priceDiscount
                        ElseIf Trim(item7) <> "" Then
                            item7amt = item7amt + priceDiscount
                        ElseIf Trim(item8) <> "" Then
                            item8amt = item8amt + priceDiscount

                        End If
                    End If
                    ' Tier 3 follows the same rules, with "NET" taking the price after tiers 1 and
                    ' 2.
                    If Disc3 > 0 Then
                        Dim rebdisc As String = UCase(Trim(Discbase3))
                        Select Case rebdisc
                            Case "GROSS"
                                priceDiscount = (lineTotal) * (Disc3 / 100)
                            Case "NET"
                                priceDiscount = (unitPrice) * (Disc3 / 100)
                            Case Else
                                priceDiscount = 0

                        End Select
                        unitPrice = unitPrice - priceDiscount
                        If Trim(item3) <> "" Then
                            item3amt = item3amt + priceDiscount
                        ElseIf Trim(item4) <> "" Then
                            item4amt = item4amt + priceDiscount
                        ElseIf Trim(item5) <> "" Then
                            item5amt = item5amt + priceDiscount
                        ElseIf Trim(item6) <> "" Then
                            item6amt = item6amt + priceDiscount
                        ElseIf Trim(item7) <> "" Then
                            item7amt = item7amt + priceDiscount
                        ElseIf Trim(item8) <> "" Then
                            item8amt = item8amt + priceDiscount

                        End If
                    End If

                    ' Tier 4, the last one. "NET" takes the price left after all three earlier
                    ' tiers.
                    If Disc4 > 0 Then
                        Dim rebdisc As String = UCase(Trim(Discbase4))

                        Select Case rebdisc
                            Case "GROSS"
                                priceDiscount = (lineTotal) * (Disc4 / 100)
                            Case "NET"
                                priceDiscount = (unitPrice) * (Disc4 / 100)
                            Case Else
                                priceDiscount = 0

                        End Select
                        unitPrice = unitPrice - priceDiscount
                        If Trim(item4) <> "" Then
                            item4amt = item4amt + priceDiscount
                        ElseIf Trim(item5) <> "" Then
                            item5amt = item5amt + priceDiscount
                        ElseIf Trim(item6) <> "" Then
                            item6amt = item6amt + priceDiscount
                        ElseIf Trim(item7) <> "" Then
                            item7amt = item7amt + priceDiscount
                        ElseIf Trim(item8) <> "" Then
                            item8amt = item8amt + priceDiscount

                        End If
                    End If


                End If

            Next

            ' After the last row, the final group is flushed with its own codes. An empty result
            ' leaves every total at 0, so nothing is inserted.
            If Trim(item1) <> "" And item1amt > 0 Then
                sqlString = "Insert Into salesquotationl ( " & _
"transno, " & _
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
" taxCode, taxAmount  )   " & _
" SELECT  " & _
"       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
"       '" & Session("brcode") & "', " & _
"       '" & Session("usercd") & "', " & _
"       itmcode, " & _
"       itmcode, " & _
"       '" & Replace(Trim(item1), "'", "''") & "', " & _
"       '" & item1amt & "', " & _
"       '-1', " & _
"       '', " & _
"       '', " & _
"       '" & cboWarehouse.SelectedValue & "', " & _
"       now(), " & _
"       '0', " & _
"       'FG', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & CDbl(txtExchangeRate.Text) & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item1amt * -1, (item1amt * -1) + (item1amt * (((newtaxrate * -1) / 100)))) & "', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item1amt * -1, (item1amt * -1) + (item1amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
"       '" & tempocrCode & "', " & _
"       '" & tempocrCode2 & "', " & _
"       '" & tempocrCode3 & "'," & _
"       '" & newtaxgroup & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item1amt * (((newtaxrate * -1) / 100)))) & "' " & _
"   From ITEM  " & _
"   Where itmnme = '" & Replace(Trim(item1), "'", "''") & "' order by dtadded limit 1 " & _
"  "
                PC.RunSQL(sqlString, Session("dbName"))
            End If

            ' Final flush for slot 2.
            If Trim(item2) <> "" And item2amt > 0 Then
                sqlString = "Insert Into salesquotationl ( " & _
"transno, " & _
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
" taxCode, taxAmount  )   " & _
" SELECT  " & _
"       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
"       '" & Session("brcode") & "', " & _
"       '" & Session("usercd") & "', " & _
"       itmcode, " & _
"       itmcode, " & _
"       '" & Replace(Trim(item2), "'", "''") & "', " & _
"       '" & item2amt & "', " & _
"       '-1', " & _
"       '', " & _
"       '', " & _
"       '" & cboWarehouse.SelectedValue & "', " & _
"       now(), " & _
"       '0', " & _
"       'FG', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & CDbl(txtExchangeRate.Text) & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item2amt * -1, (item2amt * -1) + (item2amt * (((newtaxrate * -1) / 100)))) & "', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item2amt * -1, (item2amt * -1) + (item2amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
"       '" & tempocrCode & "', " & _
"       '" & tempocrCode2 & "', " & _
"       '" & tempocrCode3 & "'," & _
"       '" & newtaxgroup & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item2amt * (((newtaxrate * -1) / 100)))) & "' " & _
"   From ITEM  " & _
"   Where itmnme = '" & Replace(Trim(item2), "'", "''") & "' order by dtadded limit 1 " & _
"  "
                PC.RunSQL(sqlString, Session("dbName"))
            End If

            ' Final flush for slot 3.
            If Trim(item3) <> "" And item3amt > 0 Then
                sqlString = "Insert Into salesquotationl ( " & _
"transno, " & _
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
" taxCode, taxAmount  )   " & _
" SELECT  " & _
"       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
"       '" & Session("brcode") & "', " & _
"       '" & Session("usercd") & "', " & _
"       itmcode, " & _
"       itmcode, " & _
"       '" & Replace(Trim(item3), "'", "''") & "', " & _
"       '" & item3amt & "', " & _
"       '-1', " & _
"       '', " & _
"       '', " & _
"       '" & cboWarehouse.SelectedValue & "', " & _
"       now(), " & _
"       '0', " & _
"       'FG', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & CDbl(txtExchangeRate.Text) & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item3amt * -1, (item3amt * -1) + (item3amt * (((newtaxrate * -1) / 100)))) & "', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item3amt * -1, (item3amt * -1) + (item3amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
"       '" & tempocrCode & "', " & _
"       '" & tempocrCode2 & "', " & _
"       '" & tempocrCode3 & "'," & _
"       '" & newtaxgroup & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item3amt * (((newtaxrate * -1) / 100)))) & "' " & _
"   From ITEM  " & _
"   Where itmnme = '" & Replace(Trim(item3), "'", "''") & "' order by dtadded limit 1 " & _
"  "
                PC.RunSQL(sqlString, Session("dbName"))
            End If

            ' Final flush for slot 4.
            If Trim(item4) <> "" And item4amt > 0 Then
                sqlString = "Insert Into salesquotationl ( " & _
"transno, " & _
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
" taxCode, taxAmount  )   " & _
" SELECT  " & _
"       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
"       '" & Session("brcode") & "', " & _
"       '" & Session("usercd") & "', " & _
"       itmcode, " & _
"       itmcode, " & _
"       '" & Replace(Trim(item4), "'", "''") & "', " & _
"       '" & item4amt & "', " & _
"       '-1', " & _
"       '', " & _
"       '', " & _
"       '" & cboWarehouse.SelectedValue & "', " & _
"       now(), " & _
"       '0', " & _
"       'FG', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & CDbl(txtExchangeRate.Text) & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item4amt * -1, (item4amt * -1) + (item4amt * (((newtaxrate * -1) / 100)))) & "', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item4amt * -1, (item4amt * -1) + (item4amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
"       '" & tempocrCode & "', " & _
"       '" & tempocrCode2 & "', " & _
"       '" & tempocrCode3 & "'," & _
"       '" & newtaxgroup & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item4amt * (((newtaxrate * -1) / 100)))) & "' " & _
"   From ITEM  " & _
"   Where itmnme = '" & Replace(Trim(item4), "'", "''") & "' order by dtadded limit 1 " & _
"  "
                PC.RunSQL(sqlString, Session("dbName"))
            End If

            ' Final flush for slot 5.
            If Trim(item5) <> "" And item5amt > 0 Then
                sqlString = "Insert Into salesquotationl ( " & _
"transno, " & _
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
" taxCode, taxAmount  )   " & _
" SELECT  " & _
"       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
"       '" & Session("brcode") & "', " & _
"       '" & Session("usercd") & "', " & _
"       itmcode, " & _
"       itmcode, " & _
"       '" & Replace(Trim(item5), "'", "''") & "', " & _
"       '" & item5amt & "', " & _
"       '-1', " & _
"       '', " & _
"       '', " & _
"       '" & cboWarehouse.SelectedValue & "', " & _
"       now(), " & _
"       '0', " & _
"       'FG', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & CDbl(txtExchangeRate.Text) & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item5amt * -1, (item5amt * -1) + (item5amt * (((newtaxrate * -1) / 100)))) & "', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item5amt * -1, (item5amt * -1) + (item5amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
"       '" & tempocrCode & "', " & _
"       '" & tempocrCode2 & "', " & _
"       '" & tempocrCode3 & "'," & _
"       '" & newtaxgroup & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item5amt * (((newtaxrate * -1) / 100)))) & "' " & _
"   From ITEM  " & _
"   Where itmnme = '" & Replace(Trim(item5), "'", "''") & "' order by dtadded limit 1 " & _
"  "
                PC.RunSQL(sqlString, Session("dbName"))
            End If

            ' Final flush for slot 6.
            If Trim(item6) <> "" And item6amt > 0 Then
                sqlString = "Insert Into salesquotationl ( " & _
"transno, " & _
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
" taxCode, taxAmount  )   " & _
" SELECT  " & _
"       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
"       '" & Session("brcode") & "', " & _
"       '" & Session("usercd") & "', " & _
"       itmcode, " & _
"       itmcode, " & _
"       '" & Replace(Trim(item6), "'", "''") & "', " & _
"       '" & item6amt & "', " & _
"       '-1', " & _
"       '', " & _
"       '', " & _
"       '" & cboWarehouse.SelectedValue & "', " & _
"       now(), " & _
"       '0', " & _
"       'FG', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & CDbl(txtExchangeRate.Text) & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item6amt * -1, (item6amt * -1) + (item6amt * (((newtaxrate * -1) / 100)))) & "', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item6amt * -1, (item6amt * -1) + (item6amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
"       '" & tempocrCode & "', " & _
"       '" & tempocrCode2 & "', " & _
"       '" & tempocrCode3 & "'," & _
"       '" & newtaxgroup & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item6amt * (((newtaxrate * -1) / 100)))) & "' " & _
"   From ITEM  " & _
"   Where itmnme = '" & Replace(Trim(item6), "'", "''") & "' order by dtadded limit 1 " & _
"  "
                PC.RunSQL(sqlString, Session("dbName"))
            End If

            ' Final flush for slot 7.
            If Trim(item7) <> "" And item7amt > 0 Then
                sqlString = "Insert Into salesquotationl ( " & _
"transno, " & _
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
" taxCode, taxAmount  )   " & _
" SELECT  " & _
"       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
"       '" & Session("brcode") & "', " & _
"       '" & Session("usercd") & "', " & _
"       itmcode, " & _
"       itmcode, " & _
"       '" & Replace(Trim(item7), "'", "''") & "', " & _
"       '" & item7amt & "', " & _
"       '-1', " & _
"       '', " & _
"       '', " & _
"       '" & cboWarehouse.SelectedValue & "', " & _
"       now(), " & _
"       '0', " & _
"       'FG', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & CDbl(txtExchangeRate.Text) & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item7amt * -1, (item7amt * -1) + (item7amt * (((newtaxrate * -1) / 100)))) & "', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item7amt * -1, (item7amt * -1) + (item7amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
"       '" & tempocrCode & "', " & _
"       '" & tempocrCode2 & "', " & _
"       '" & tempocrCode3 & "'," & _
"       '" & newtaxgroup & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item7amt * (((newtaxrate * -1) / 100)))) & "' " & _
"   From ITEM  " & _
"   Where itmnme = '" & Replace(Trim(item7), "'", "''") & "' order by dtadded limit 1 " & _
"  "
                PC.RunSQL(sqlString, Session("dbName"))
            End If

            ' Final flush for slot 8, the last insert of the handler.
            If Trim(item8) <> "" And item8amt > 0 Then
                sqlString = "Insert Into salesquotationl ( " & _
"transno, " & _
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
" taxCode, taxAmount  )   " & _
" SELECT  " & _
"       '" & Replace(Trim(txtTransNo.Text), "'", "''") & "', " & _
"       '" & Session("brcode") & "', " & _
"       '" & Session("usercd") & "', " & _
"       itmcode, " & _
"       itmcode, " & _
"       '" & Replace(Trim(item8), "'", "''") & "', " & _
"       '" & item8amt & "', " & _
"       '-1', " & _
"       '', " & _
"       '', " & _
"       '" & cboWarehouse.SelectedValue & "', " & _
"       now(), " & _
"       '0', " & _
"       'FG', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & CDbl(txtExchangeRate.Text) & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", item8amt * -1, (item8amt * -1) + (item8amt * (((newtaxrate * -1) / 100)))) & "', " & _
"       '" & cboCurrency.SelectedValue & "', " & _
"       '" & ((IIf(newtaxrate = 0 Or newtaxcode = "E", item8amt * -1, (item8amt * -1) + (item8amt * (((newtaxrate * -1) / 100))))) * CDbl(txtExchangeRate.Text)) & "', " & _
"       '" & tempocrCode & "', " & _
"       '" & tempocrCode2 & "', " & _
"       '" & tempocrCode3 & "'," & _
"       '" & newtaxgroup & "', " & _
"       '" & IIf(newtaxrate = 0 Or newtaxcode = "E", 0, (item8amt * (((newtaxrate * -1) / 100)))) & "' " & _
"   From ITEM  " & _
"   Where itmnme = '" & Replace(Trim(item8), "'", "''") & "' order by dtadded limit 1 " & _
"  "
                PC.RunSQL(sqlString, Session("dbName"))
            End If
        End If

        ' Called only after every delete, update and insert above has run.
        PopulateItems(Nothing)
        EnableDisableGvList(False)
        ' Reached only when no check exited early, so after a popup both buttons keep their
        ' previous state.
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False

        ' Also disabled only on success. Any rate normalized to "1" above remains in the textbox.
        txtExchangeRate.Enabled = False


    End Sub

End Class
