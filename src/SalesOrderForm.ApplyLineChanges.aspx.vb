Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class SalesOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Applies the edited grid rows to the stored sales order lines, then regenerates the
    ''' customer's group-discount lines. The steps run in a fixed order: header checks, reading the
    ''' customer's discount settings, deleting every existing discount line, recalculating and
    ''' updating each row, and, for "Item" documents, rebuilding the discount lines from the updated
    ''' rows. Each statement runs separately through objDB, with no transaction in this method, so
    ''' an early exit leaves the earlier deletes and updates in place.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        ' strSQL is reused for every statement in the handler. Each statement is built and then
        ' run or queried before the next assignment, so no earlier SQL text is kept.
        Dim strSQL As String = ""
        ' objDB is a separate BasePage instance, used here only through GetSQLQuery, whose result
        ' is assigned to a DataTable, and RunSQL, which executes a statement. Every call passes
        ' Session dbName, so that session value must be set before this handler runs.
        Dim objDB As New BasePage

        ' Each row's tax lookup overwrites this value. Afterwards it holds the rate of the last
        ' row whose code matched a TaxGroup row, or 0 when none matched or the handler stopped
        ' first.
        Session.Item("taxrate") = 0

        ' An empty grid stops here, before any delete or update touches the database.
        If gvList.Rows.Count = 0 Then
            ' The first argument is the message and the second is the popup title, the same order
            ' as every ShowPopupMessage call in this handler. At this point only the session tax
            ' rate has been reset.
            ShowPopupMessage("Kindly add an item before applying any changes.", "No Items in the list")
            Exit Sub
        End If

        ' A default VAT-inclusive choice is required, even though the calculations below read each
        ' row's own cboVATInc.
        If cboDefVatInc.SelectedValue = "" Then
            ' Like the empty-grid check, this returns before any database statement, so a rejected
            ' click leaves everything stored unchanged.
            ShowPopupMessage("Please select default vat inc.", "No default vat inc")
            Exit Sub
        End If

        ' The outer customer query uses this untrimmed text, while the sales-employee subquery
        ' trims the same box. A code with surrounding spaces can therefore match in the subquery
        ' but not in the outer WHERE, which leaves dtDiscRates empty.
        Dim lCardCode As String = txtCustomerCode.Text
        ' The eight group names are item names. A non-empty name makes that group's generated line
        ' get deleted, lets rate amounts be booked to the group, and drives the ITEM lookup in its
        ' insert. An empty name means the group is not in use.
        Dim lDisc1ApplicableItems As String = ""
        Dim lDisc2ApplicableItems As String = ""
        Dim lDisc3ApplicableItems As String = ""
        Dim lDisc4ApplicableItems As String = ""
        Dim lDisc5ApplicableItems As String = ""
        Dim lDisc6ApplicableItems As String = ""
        Dim lDisc7ApplicableItems As String = ""
        Dim lDisc8ApplicableItems As String = ""
        ' The four rates are percentages and are divided by 100 where applied, so 10 means 10%. A
        ' rate is applied only when it is greater than 0, so zero and negative rates both
        ' contribute nothing.
        Dim lDisc1Rate As Double = 0
        Dim lDisc2Rate As Double = 0
        Dim lDisc3Rate As Double = 0
        Dim lDisc4Rate As Double = 0
        ' Each basis is compared after Trim and UCase against GROSS and NET. Any other text,
        ' including an empty one, produces no amount for that rate.
        Dim lDisc1BasedOn As String = ""
        Dim lDisc2BasedOn As String = ""
        Dim lDisc3BasedOn As String = ""
        Dim lDisc4BasedOn As String = ""
        ' Filled by the customer query. Only its first row is read.
        Dim dtDiscRates As New DataTable
        ' These eight values are the running discount sums of the cost-center group that is
        ' currently open in the rebuild loop, one sum per discount group. They stay 0 until that
        ' loop runs and are cleared each time a group is closed.
        Dim lLine1Disc As Double = 0
        Dim lLine2Disc As Double = 0
        Dim lLine3Disc As Double = 0
        Dim lLine4Disc As Double = 0
        Dim lLine5Disc As Double = 0
        Dim lLine6Disc As Double = 0
        Dim lLine7Disc As Double = 0
        Dim lLine8Disc As Double = 0
        Dim lLine1CostCenter As String = ""
        Dim lLine1SalesEmp As String = ""
        Dim lLine1Brand As String = ""
        ' lVatGroup, lTaxRate and lVat_Exclude start with the customer's values, and each
        ' recalculated grid row overwrites them. Their final values are what the discount-line
        ' inserts write as taxCode and use to compute taxAmount.
        Dim lVatGroup As String = ""
        ' A percentage, like the row tax rates: 12 means 12%.
        Dim lTaxRate As Double = 0
        ' "E" means no VAT group applies, and "L" means one does. The discount-line inserts add
        ' tax only under "L" with a non-zero rate.
        Dim lVat_Exclude As String = "E"

        ' Reads the customer's eight discount group names, four rates with their bases, the VAT
        ' group with its rate, and the sales employee code. Only the rates, the tax rate and the
        ' sales employee code are defaulted through IFNULL.
        strSQL = "SELECT c.BPGroup1," & _
                 "       c.BPGroup2," & _
                 "       c.BPGroup3," & _
                 "       c.BPGroup4," & _
                 "       c.BPGroup5," & _
                 "       c.BPGroup6," & _
                 "       c.BPGroup7," & _
                 "       c.BPGroup8," & _
                 "       IFNULL(c.U_Disc1, 0) AS U_Disc1," & _
                 "       IFNULL(c.U_Disc2, 0) AS U_Disc2," & _
                 "       IFNULL(c.U_Disc3, 0) AS U_Disc3," & _
                 "       IFNULL(c.U_Disc4, 0) AS U_Disc4," & _
                 "       c.U_Discbase1," & _
                 "       c.U_Discbase2," & _
                 "       c.U_Discbase3," & _
                 "       c.U_Discbase4," & _
                 "       c.u_cost_center," & _
                 "       c.ECVatGroup, " & _
                 "       ifnull((select rate from taxgroup where code=c.ECVatGroup) ,0) as taxrate," & _
                 "       IFNULL((select s.U_SalesEmpCode from salesemp s join customer ct on ct.slpcode=s.sempcd where ct.code = '" & SqlText(Trim(txtCustomerCode.Text)) & "' AND ct.isActive = '1'),'') as U_SalesEmpCode," & _
                 "       'ALL' as u_brand " & _
                 "From customer c Where c.code = '" & SqlText(lCardCode) & "'"

        ' When no customer matches, no row comes back. Every group name then stays empty and every
        ' rate stays 0, so no discount line is deleted or created.
        dtDiscRates = objDB.GetSQLQuery(strSQL, Session.Item("dbName"))
        ' Because of the Exit For at the end of the body, only the first returned row is used.
        ' With no row, the body never runs and all the defaults above stand.
        For Each row In dtDiscRates.Rows
            ' Group names, bases, cost center and VAT group are not wrapped in IFNULL, so they
            ' must be non-null for this customer; converting DBNull to String fails.
            lDisc1ApplicableItems = row("BPGroup1")
            lDisc2ApplicableItems = row("BPGroup2")
            lDisc3ApplicableItems = row("BPGroup3")
            lDisc4ApplicableItems = row("BPGroup4")
            lDisc5ApplicableItems = row("BPGroup5")
            lDisc6ApplicableItems = row("BPGroup6")
            lDisc7ApplicableItems = row("BPGroup7")
            lDisc8ApplicableItems = row("BPGroup8")
            ' A rate of 0, including a stored null turned into 0 by the query, skips that step in
            ' the discount rebuild.
            lDisc1Rate = row("U_Disc1")
            lDisc2Rate = row("U_Disc2")
            lDisc3Rate = row("U_Disc3")
            lDisc4Rate = row("U_Disc4")
            lDisc1BasedOn = row("U_Discbase1")
            lDisc2BasedOn = row("U_Discbase2")
            lDisc3BasedOn = row("U_Discbase3")
            lDisc4BasedOn = row("U_Discbase4")
            lLine1CostCenter = row("u_cost_center")
            ' The sales-employee value comes from a scalar subquery, which must return at most one
            ' row. IFNULL turns it into an empty string when the customer is inactive or has no
            ' linked employee.
            lLine1SalesEmp = row("U_SalesEmpCode")
            ' u_brand is the literal 'ALL' produced by the query, so this is that text for any
            ' matching customer.
            lLine1Brand = row("u_brand")
            lVatGroup = row("ECVatGroup")
            ' taxrate comes from the TaxGroup row whose code equals the customer's ECVatGroup, or
            ' 0 when there is none. It is a percentage.
            lTaxRate = row("taxrate")

            ' These customer-level values survive only when no row reaches the recalculation.
            ' Otherwise each processed row replaces them with its own tax data.
            If lVatGroup = "" Then
                lVat_Exclude = "E"
            Else
                lVat_Exclude = "L"
            End If

            Exit For
        Next

        'remove discount 1
        If Trim(lDisc1ApplicableItems) <> "" Then
            ' Removes the previously generated line for the first discount group, so re-applying
            ' never stacks a second copy. Lines are matched by transaction, branch and user, and
            ' an unsaved draft has an empty transNo. One delete removes that group's line for
            ' every cost-center combination. If no item carries the group name, the subquery
            ' yields NULL, "itemcd = NULL" matches nothing, and nothing is removed.
            strSQL = "Delete from salesorderl " & _
                        "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(lDisc1ApplicableItems, "'", "''") & "' order by dtadded limit 1) "
            ' The delete runs whether or not the group was used on this order. When no line
            ' matches, it simply affects no rows. It uses the same oldest-item-by-name lookup as
            ' the inserts, so a generated line is found again as long as that item keeps its code.
            objDB.RunSQL(strSQL, Session.Item("dbName"))
        End If

        'remove discount 2
        If Trim(lDisc2ApplicableItems) <> "" Then
            ' All eight deletes run before the rebuild, because amounts can cascade into any
            ' higher-numbered group's line.
            strSQL = "Delete from salesorderl " & _
                        "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(lDisc2ApplicableItems, "'", "''") & "' order by dtadded limit 1) "
            ' Same delete for group 2. It and each delete below differ only in the group name used
            ' in the item lookup.
            objDB.RunSQL(strSQL, Session.Item("dbName"))
        End If

        'remove discount 3
        If Trim(lDisc3ApplicableItems) <> "" Then
            ' Groups 3 to 8 are removed the same way. A group whose name is now empty is skipped,
            ' so a line created earlier under a name that has since been cleared on the customer
            ' is not removed here.
            strSQL = "Delete from salesorderl " & _
                        "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(lDisc3ApplicableItems, "'", "''") & "' order by dtadded limit 1) "
            objDB.RunSQL(strSQL, Session.Item("dbName"))
        End If

        'remove discount 4
        If Trim(lDisc4ApplicableItems) <> "" Then
            ' Deleting every named group's line up front means the rebuild never updates an
            ' existing discount line. It only inserts new ones.
            strSQL = "Delete from salesorderl " & _
                        "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(lDisc4ApplicableItems, "'", "''") & "' order by dtadded limit 1) "
            objDB.RunSQL(strSQL, Session.Item("dbName"))
        End If

        'remove discount 5
        If Trim(lDisc5ApplicableItems) <> "" Then
            ' Groups 5 to 8 have no rate of their own, yet their lines are still deleted, because
            ' the rebuild can book amounts from lower-numbered rates to them.
            strSQL = "Delete from salesorderl " & _
                        "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(lDisc5ApplicableItems, "'", "''") & "' order by dtadded limit 1) "
            objDB.RunSQL(strSQL, Session.Item("dbName"))
        End If

        'remove discount 6
        If Trim(lDisc6ApplicableItems) <> "" Then
            strSQL = "Delete from salesorderl " & _
                        "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(lDisc6ApplicableItems, "'", "''") & "' order by dtadded limit 1) "
            objDB.RunSQL(strSQL, Session.Item("dbName"))
        End If

        'remove discount 7
        If Trim(lDisc7ApplicableItems) <> "" Then
            strSQL = "Delete from salesorderl " & _
                        "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(lDisc7ApplicableItems, "'", "''") & "' order by dtadded limit 1) "
            objDB.RunSQL(strSQL, Session.Item("dbName"))
        End If

        'remove discount 8
        If Trim(lDisc8ApplicableItems) <> "" Then
            ' After this last delete, no generated line for any named group remains for this
            ' transaction, branch and user, whatever happens in the row loop below.
            strSQL = "Delete from salesorderl " & _
                        "Where transNo='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(lDisc8ApplicableItems, "'", "''") & "' order by dtadded limit 1) "
            objDB.RunSQL(strSQL, Session.Item("dbName"))
        End If

        ' Rows are processed in grid order, and each row is written as soon as it passes. The
        ' first invalid row ends the handler. Rows before it stay updated, while the discount
        ' lines deleted above are not rebuilt until a later apply completes.
        For Each myRow As GridViewRow In gvList.Rows
            If myRow.RowType = DataControlRowType.DataRow Then
                ' The item code is used only in messages. The description cell is HTML-decoded
                ' because the grid renders its text encoded, so "A &amp; B" becomes "A & B".
                Dim item As String = myRow.Cells(1).Text
                ' GridView renders an empty bound cell as the non-breaking-space entity, and
                ' HtmlDecode turns that into a non-breaking space character rather than an empty
                ' string.
                Dim description As String = HttpUtility.HtmlDecode(myRow.Cells(2).Text)

                ' TryCast gives Nothing when a control is missing or of another type. The code
                ' then uses these results without a Nothing check, so every control looked up this
                ' way must exist in the row template with the expected type.
                Dim txtDescription As TextBox = TryCast(myRow.Cells(0).FindControl("txtDescription"), TextBox)

                Dim lbldescription As Label = TryCast(myRow.Cells(0).FindControl("lblDescription"), Label)

                ' For every document type except "Service", the description box is reset to the
                ' grid's description, so only Service lines keep an edited description.
                If cboDocType.SelectedValue <> "Service" Then
                    ' Writing the box here means the itemnm saved for non-Service documents is the
                    ' decoded grid description. For Service documents it is whatever the user
                    ' typed.
                    txtDescription.Text = description
                End If

                ' Each editable control is paired with a label that holds the value as last bound.
                ' The change tests further down compare each pair, and lblDisc is also read by the
                ' discount-sync step below.
                Dim txtUnitPrice As TextBox = TryCast(myRow.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblUnitPrice As Label = TryCast(myRow.Cells(0).FindControl("lblUnitPrice"), Label)

                Dim txtQty As TextBox = TryCast(myRow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblQty As Label = TryCast(myRow.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblBomClass As Label = TryCast(myRow.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(myRow.Cells(0).FindControl("lblBomID"), Label)

                ' The SelectedValue of cboGvTaxCode is the code looked up in TaxGroup for every
                ' recalculated row and compared with lblTaxCode in the change tests.
                Dim cboTaxCode As DropDownList = TryCast(myRow.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim lblTaxCode As Label = TryCast(myRow.Cells(0).FindControl("lblTaxCode"), Label)

                ' The dropdown is compared with lblUOM in the change tests. lblUOM also carries
                ' the "-1" marker that switches the row to the free-text unit in txtUOM.
                Dim cboUOM As DropDownList = TryCast(myRow.Cells(0).FindControl("cboGvUom"), DropDownList)
                Dim lblUOM As Label = TryCast(myRow.Cells(0).FindControl("lblUOM"), Label)

                ' DirectCast passes Nothing through when the control is missing but throws
                ' InvalidCastException when it has another type. These three lookups therefore
                ' fail on a wrong type, where the TryCast lookups give Nothing.
                Dim txtUOM As TextBox = DirectCast(myRow.Cells(0).FindControl("txtUOM"), TextBox)
                Dim lblItemsPerUnit As Label = DirectCast(myRow.Cells(0).FindControl("lblItemsPerUnit"), Label)
                ' txtItemsPerUnit is converted with CDbl in several places. For non-Service rows
                ' it must hold a number, because the finished-good branch tests it with CDbl
                ' without any IsNumeric check.
                Dim txtItemsPerUnit As TextBox = DirectCast(myRow.Cells(0).FindControl("txtItemsPerUnit"), TextBox)

                ' cboGvWarehouse is saved as wrhse and used in the warehouse permission query. The
                ' generated discount lines take the header cboWarehouse instead.
                Dim cboWrhse As DropDownList = TryCast(myRow.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim lblWrhse As Label = TryCast(myRow.Cells(0).FindControl("lblWrhse"), Label)

                ' cboVATInc decides, per row, whether VAT is extracted from the line or added to
                ' it. Its raw SelectedValue is also saved as vatinc.
                Dim cboVATInc As DropDownList = TryCast(myRow.Cells(0).FindControl("cboVATInc"), DropDownList)
                Dim lblVATInc As Label = TryCast(myRow.Cells(0).FindControl("lblVATInc"), Label)

                ' txtDiscount holds a percent and txtDiscountAmount a per-unit amount. The sync
                ' block below may rewrite either one before any total is computed.
                Dim txtDisc As TextBox = TryCast(myRow.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim lblDisc As Label = TryCast(myRow.Cells(0).FindControl("lblDiscount"), Label)

                Dim txtDiscAmount As TextBox = TryCast(myRow.Cells(0).FindControl("txtDiscountAmount"), TextBox)
                Dim lblDiscAmount As Label = TryCast(myRow.Cells(0).FindControl("lblDiscountAmount"), Label)

                ' Keeps the discount percent and the per-unit discount amount consistent before
                ' any total is computed. With a unit price of 200: a changed percent of 15 gives
                ' an amount of 30. Otherwise 10% with amount 0 gives an amount of 20, amount 30
                ' with a positive percent recomputes the percent to 15, and percent 0 with amount
                ' 25 gives 12.5%. A non-numeric price, percent or amount is left to the IsNumeric
                ' checks further down.
                If IsNumeric(txtDisc.Text) And IsNumeric(txtDiscAmount.Text) And IsNumeric(txtUnitPrice.Text) Then
                    ' The entered percent is compared with lblDisc, the bound percent, so lblDisc
                    ' must hold a number. A changed percent always wins and recomputes the amount,
                    ' even when the amount was also edited.
                    If CDbl(txtDisc.Text) <> CDbl(lblDisc.Text) Then
                        ' The Double result is assigned to Text in the current culture's number
                        ' format, so later CDbl calls read it back in that same culture. For
                        ' example, price 80 and percent 12.5 write 10.
                        txtDiscAmount.Text = CDbl(txtUnitPrice.Text) * (CDbl(txtDisc.Text) / 100)
                    ElseIf CDbl(txtDisc.Text) > 0 Then
                        If CDbl(txtDiscAmount.Text) = 0 Then
                            ' Reached when the percent is unchanged and positive but no amount has
                            ' been stored yet, so the amount is filled in from the percent.
                            txtDiscAmount.Text = CDbl(txtUnitPrice.Text) * (CDbl(txtDisc.Text) / 100)
                        Else
                            ' Reached when the percent is unchanged and an amount is present. The
                            ' amount is then treated as the source and the percent follows it,
                            ' which needs a non-zero unit price to give a finite percent.
                            txtDisc.Text = CDbl(txtDiscAmount.Text) / CDbl(txtUnitPrice.Text) * 100
                        End If
                    Else
                        ' With percent 0 and amount 0, both boxes are left as they are, and the
                        ' row gets no discount.
                        If CDbl(txtDiscAmount.Text) > 0 Then
                            txtDisc.Text = CDbl(txtDiscAmount.Text) / CDbl(txtUnitPrice.Text) * 100
                        End If
                    End If
                End If


                ' FindControl called on any cell searches the whole row, because a table cell is
                ' not a naming container. Cells(15) here and Cells(0) elsewhere therefore reach
                ' the same controls.
                Dim lblItemGroup As Label = TryCast(myRow.Cells(15).FindControl("lblItemGroup"), Label)
                ' lblInventoryUoM supplies the inventoryUOM saved for non-Service rows. Service
                ' rows save an empty inventory unit.
                Dim lblInvUOM As Label = TryCast(myRow.Cells(15).FindControl("lblInventoryUoM"), Label)
                Dim lblSolID As Label = TryCast(myRow.Cells(15).FindControl("lblSolID"), Label)

                ' solID identifies the stored line, and the update below matches on it alone.
                Dim dim_id As String = lblSolID.Text

                ' The five cost-center boxes are saved trimmed as ocrCode to ocrCode5 and compared
                ' with their labels in the change tests. Only the first three take part in
                ' grouping the discount lines later.
                Dim txtOcrCode As TextBox = TryCast(myRow.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(myRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(myRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(myRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(myRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

                Dim lblOcrCode As Label = TryCast(myRow.Cells(0).FindControl("lblOcrCode"), Label)
                Dim lblOcrCode2 As Label = TryCast(myRow.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim lblOcrCode3 As Label = TryCast(myRow.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim lblOcrCode4 As Label = TryCast(myRow.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim lblOcrCode5 As Label = TryCast(myRow.Cells(0).FindControl("lblOcrCode5"), Label)

                ' The warranty text is saved trimmed as WarrntTmpl. It takes no part in either
                ' change test.
                Dim txtWarranty As TextBox = TryCast(myRow.Cells(0).FindControl("txtWarranty"), TextBox)

                'for user-defined fields
                Dim strUDF As String = ""
                ' CustomFields is called inside the row loop, so the field list is read again for
                ' every grid row, not once per click.
                Dim dtUDFList As New DataTable
                dtUDFList = CustomFields(g_TableNameLine)

                ' Builds "U_alias = 'value'," fragments for the line table's user-defined fields.
                ' dataType "A" is stored as quoted text and "N" as a converted number.
                ' validationType "N" reads the txtU_ text box and "V" reads the cboU_ dropdown.
                ' With no fields, strUDF stays empty and the update still forms correctly.
                For Each r In dtUDFList.Rows
                    ' A field whose dataType is neither "A" nor "N", or whose validationType is
                    ' neither "N" nor "V", adds nothing to strUDF.
                    If r("dataType") = "A" Then
                        Select Case r("validationType")
                            Case "N"
                                ' The control name is "txtU_" followed by the aliasID. If no such
                                ' text box exists, TryCast returns Nothing and reading Text
                                ' throws.
                                Dim txtTemp As TextBox = TryCast(myRow.Cells(0).FindControl("txtU_" & r("aliasID")), TextBox)
                                If Trim(strUDF) = "" Then
                                    ' Both branches build the same fragment: the first field
                                    ' starts strUDF and later fields append to it. Each text value
                                    ' is trimmed with its single quotes doubled, so aliasID "Size"
                                    ' with text A'B gives U_Size = 'A''B',.
                                    strUDF = "U_" & r("aliasID") & " = '" & Trim(Replace(txtTemp.Text, "'", "''")) & "',"
                                Else
                                    strUDF = strUDF & "U_" & r("aliasID") & " = '" & Trim(Replace(txtTemp.Text, "'", "''")) & "',"
                                End If
                            Case "V"
                                Dim cboTemp As DropDownList = TryCast(myRow.Cells(0).FindControl("cboU_" & r("aliasID")), DropDownList)
                                If Trim(strUDF) = "" Then
                                    ' Dropdown fields store the SelectedValue, not the displayed
                                    ' text, trimmed and with quotes doubled.
                                    strUDF = "U_" & r("aliasID") & " = '" & Trim(Replace(cboTemp.SelectedValue, "'", "''")) & "',"
                                Else
                                    strUDF = strUDF & "U_" & r("aliasID") & " = '" & Trim(Replace(cboTemp.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf r("dataType") = "N" Then
                        Select Case r("validationType")
                            Case "N"
                                Dim txtTemp As TextBox = TryCast(myRow.Cells(0).FindControl("txtU_" & r("aliasID")), TextBox)
                                ' IsNumeric gates the conversion, so CDbl cannot throw here. The
                                ' number is still written between quotes, so MySQL receives it as
                                ' a string to convert.
                                If IsNumeric(txtTemp.Text) Then
                                    If Trim(strUDF) = "" Then
                                        ' CDbl followed by concatenation re-formats the number in
                                        ' the current culture, so an entry of 2.50 is written as
                                        ' 2.5.
                                        strUDF = "U_" & r("aliasID") & " = '" & CDbl(txtTemp.Text) & "',"
                                    Else
                                        strUDF = strUDF & "U_" & r("aliasID") & " = '" & CDbl(txtTemp.Text) & "',"
                                    End If
                                Else
                                    ' A non-numeric value only shows a message. The field is left
                                    ' out of the update, and the row is still saved.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr"), "'", ""), "Invalid entry")
                                End If
                            Case "V"
                                Dim cboTemp As DropDownList = TryCast(myRow.Cells(0).FindControl("cboU_" & r("aliasID")), DropDownList)
                                If IsNumeric(cboTemp.SelectedValue) Then
                                    If Trim(strUDF) = "" Then
                                        ' These dropdown fragments end with a comma and a space,
                                        ' and the text-box ones with a bare comma. Both forms join
                                        ' cleanly with the ocrCode assignment that follows them in
                                        ' the UPDATE.
                                        strUDF = "U_" & r("aliasID") & " = '" & CDbl(cboTemp.SelectedValue) & "', "
                                    Else
                                        strUDF = strUDF & "U_" & r("aliasID") & " = '" & CDbl(cboTemp.SelectedValue) & "', "
                                    End If
                                Else
                                    ' Same handling for a dropdown value that is not numeric.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(r("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next

                ' A non-numeric quantity becomes 1 on Service documents. On other documents the
                ' handler stops at this row.
                If Not IsNumeric(txtQty.Text) Then
                    If cboDocType.SelectedValue = "Service" Then
                        ' Assigning the integer 1 stores the text "1", which every later check
                        ' accepts, so a Service row with a bad quantity is saved with quantity 1.
                        txtQty.Text = 1
                    Else
                        ' Single quotes are stripped from the item code before it goes into the
                        ' message, as in every message here that names the code.
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(item, "'", ""), "Invalid quantity")
                        Exit Sub
                    End If
                End If

                ' Passed to ValidateDimension together with the row and the grid, and read only
                ' when that call returns False.
                Dim lUOMList As String = ""

                ' lUOMList becomes the popup text when the dimension check fails, and the handler
                ' stops.
                If Not ValidateDimension(myRow, gvList, lUOMList) Then
                    ' The title is "No Entry", and the body is whatever text ValidateDimension
                    ' left in lUOMList.
                    ShowPopupMessage(lUOMList, "No Entry")
                    Exit Sub
                End If

                ' Rows with a quantity of zero or less are neither validated further nor updated,
                ' so their stored values stay as they were. Generated discount lines carry
                ' quantity -1 and are skipped here.
                If CDbl(txtQty.Text) > 0 Then
                    ' Finished-good BOM rows take the first branch, which also rescales their
                    ' raw-material lines. And evaluates both sides, so lblBomID must hold a number
                    ' on every row, not only on BOM rows.
                    If CDbl(lblBomID.Text) > 0 And UCase(lblBomClass.Text) = "FG" Then
                        If Not IsNumeric(txtQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(item, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If

                        ' In this branch, price, percent and amount are each checked before any
                        ' CDbl uses them. The first failing field ends the handler with a message
                        ' that names the item code.
                        If Not IsNumeric(txtUnitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(item, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If

                        If Not IsNumeric(txtDisc.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(item, "'", ""), "Invalid Discount %")
                            Exit Sub
                        End If

                        If Not IsNumeric(txtDiscAmount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount Amount % for item code " & Replace(item, "'", ""), "Invalid Discount Amount")
                            Exit Sub
                        End If

                        ' Items per unit must be positive. It is converted without an IsNumeric
                        ' check, so it must also be numeric.
                        If CDbl(txtItemsPerUnit.Text) <= 0 Then
                            ShowPopupMessage("You have entered an invalid Items Per Unit for item code " & Replace(item, "'", ""), "Invalid Items Per Unit")
                            Exit Sub
                        End If

                        ' The last term, quantity > 0, is always true inside this branch. Every
                        ' positive-quantity finished-good row is therefore recalculated and
                        ' written, whether or not any field changed. Or does not short-circuit, so
                        ' every control named in this condition must exist in the row template.
                        If txtQty.Text <> lblQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text Or txtDisc.Text <> lblDisc.Text Or cboTaxCode.SelectedValue <> lblTaxCode.Text Or cboUOM.SelectedValue <> lblUOM.Text Or txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Or cboWrhse.SelectedValue <> lblWrhse.Text Or CDbl(txtQty.Text) > 0 Then 'for multiplication

                            If Not IsNumeric(txtQty.Text) Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(item, "'", ""), "Invalid quantity")
                                Exit Sub
                            End If

                            If Not IsNumeric(txtUnitPrice.Text) Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(item, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If

                            If Not IsNumeric(txtDisc.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(item, "'", ""), "Invalid Discount %")
                                Exit Sub
                            End If

                            If Not IsNumeric(txtDiscAmount.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount Amount % for item code " & Replace(item, "'", ""), "Invalid Discount Amount")
                                Exit Sub
                            End If

                            If CDbl(txtItemsPerUnit.Text) <= 0 Then
                                ShowPopupMessage("You have entered an invalid Items Per Unit for item code " & Replace(item, "'", ""), "Invalid Items Per Unit")
                                Exit Sub
                            End If

                            Dim lPrice As Double = 0
                            ' For any currency other than "PHP", a non-numeric or zero exchange
                            ' rate is replaced by 1 in the text box itself, and that value is used
                            ' in the totals and saved. For "PHP" the box is left untouched, so it
                            ' must already hold a number for the conversions below.
                            If cboCurrency.SelectedValue = "PHP" Then
                                lPrice = CDbl(txtUnitPrice.Text)
                            Else
                                If Not IsNumeric(txtExchangeRate.Text) Then
                                    ' Writing "1" back into the shared header box means the
                                    ' corrected rate is also what every later row and every
                                    ' discount-line insert reads.
                                    txtExchangeRate.Text = "1"
                                End If
                                ' A rate of exactly 0 is replaced as well. Negative rates pass
                                ' through unchanged.
                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                lPrice = CDbl(txtUnitPrice.Text) * CDbl(txtExchangeRate.Text)
                            End If

                            ' These per-row values are declared inside the branch, so each
                            ' recalculated row starts from 1 item per unit, empty unit and tax
                            ' code, and zero discounts and totals.
                            Dim lItemsPerUnit As Double = 1
                            Dim lUom As String = ""
                            Dim lInventoryUom As String = ""
                            Dim lUnitDisc As Double = 0
                            Dim lUnitLineDisc As Double = 0
                            Dim lVatValue As String = ""
                            Dim lVatExclude As String = ""
                            Dim lVat As Double = 0
                            Dim lVatAmount As Double = 0
                            Dim lNewCurrency As String = "PHP"
                            Dim lLineTotal As Double = 0
                            Dim lLocalTotal As Double = 0
                            Dim dtVatDetails As New DataTable
                            ' When the selected code has no TaxGroup row, the loop body never
                            ' runs. The saved tax code then becomes empty, the rate becomes 0, and
                            ' the row is treated as "E", even though the dropdown showed a code.
                            strSQL = "select  ifnull(t.name,'') as taxName, " & _
                                    "         ifnull(t.rate,'0') as rate " & _
                                    "From TaxGroup t where t.code = '" & Replace(Trim(cboTaxCode.SelectedValue), "'", "''") & "' "
                            ' One query runs per recalculated row, keyed by the row's selected tax
                            ' code, trimmed and with its quotes doubled.
                            dtVatDetails = objDB.GetSQLQuery(strSQL, Session.Item("dbName"))
                            ' If several TaxGroup rows share the code, each iteration overwrites
                            ' the values, so the rate of the last returned row is kept.
                            For Each lVatTable In dtVatDetails.Rows
                                ' lVatValue takes the untrimmed dropdown value, not a value from
                                ' the query result.
                                lVatValue = cboTaxCode.SelectedValue
                                ' The rate column is converted to a Double. A null rate arrives as
                                ' '0' through IFNULL and converts to 0.
                                lVat = lVatTable("rate")
                                Session.Item("taxrate") = lVat
                            Next

                            ' A found code makes the row "L". The rate can still be 0, and then no
                            ' VAT is computed below.
                            If Trim(lVatValue) = "" Then lVatExclude = "E" Else lVatExclude = "L"
                            ' These overwrite the customer-level VAT group, exclusion flag and
                            ' rate with this row's values. As a result, the discount lines built
                            ' later carry the tax code and rate of the last row that reached this
                            ' point, not the customer's ECVatGroup.
                            lVatGroup = lVatValue
                            lVat_Exclude = lVatExclude
                            lTaxRate = lVat
                            ' Service rows carry no unit of measure and count 1 item per unit.
                            ' They also skip the warehouse permission check, because that check
                            ' sits in the Else branch.
                            If cboDocType.SelectedValue = "Service" Then
                                lUom = ""
                                lInventoryUom = ""
                                lItemsPerUnit = 1
                            Else
                                ' A UOM label of "-1" means a free-text unit taken from txtUOM.
                                ' Otherwise the dropdown value holds the unit and its base
                                ' quantity joined by "<", so "BOX<12" saves "BOX".
                                If lblUOM.Text = "-1" Then
                                    ' A free-text unit is trimmed. An empty box saves an empty
                                    ' UoMCode.
                                    lUom = Trim(txtUOM.Text)
                                Else
                                    ' When the value has no "<", Split returns the whole value as
                                    ' element 0, so a plain "PCS" saves "PCS".
                                    Dim lEUomDetails As String() = cboUOM.SelectedValue.Split(New Char() {"<"c}) 'passing uom and base qty
                                    lUom = lEUomDetails(0)
                                End If

                                lInventoryUom = lblInvUOM.Text
                                ' This value has already passed the positive test in this branch,
                                ' so non-Service finished-good rows always save an ItemsPerUnit
                                ' greater than 0.
                                lItemsPerUnit = CDbl(txtItemsPerUnit.Text)

                                ' The check runs only when both session flags are "Y", and a
                                ' missing flag compares as not "Y". The user needs an active
                                ' control header with a line for this warehouse whose item group
                                ' equals the row's group or the literal code '165'. If no such
                                ' line exists the handler stops, and earlier rows stay updated.
                                If Session.Item("Q_FilterWHSE") = "Y" And Session.Item("U_FilterWHSE") = "Y" Then
                                    Dim dtWarehouseCntrl As New DataTable
                                    strSQL = "SELECT l.id " & _
                                    "FROM warehousecontroll l  " & _
                                    "Left Join warehousecontrolh h on l.code=h.code  " & _
                                    "Where h.isActive = 1   " & _
                                    "and h.username = '" & Replace(Session.Item("usernm"), "'", "''") & "'   " & _
                                    "and l.whsecode = '" & Replace(cboWrhse.SelectedValue, "'", "''") & "'   " & _
                                    "and (l.itemGroupCode = '" & Replace(lblItemGroup.Text, "'", "''") & "'  " & _
                                    "or l.itemGroupCode = '165') "

                                    ' The header filter uses Session usernm, while the order lines
                                    ' are filtered elsewhere by brcode and usercd, so this
                                    ' permission follows the login name.
                                    dtWarehouseCntrl = objDB.GetSQLQuery(strSQL, Session.Item("dbName"))
                                    ' Any number of matching control lines lets the row through.
                                    ' Only an empty result blocks it.
                                    If dtWarehouseCntrl.Rows.Count = 0 Then
                                        ' The warehouse code appears in the message exactly as
                                        ' selected, while the item code is trimmed and stripped of
                                        ' quotes.
                                        ShowPopupMessage("You are not authorized to add this itemcode " & Replace(Trim(item), "'", "") & " in warehouse " & cboWrhse.SelectedValue & ".", "No Access")
                                        Exit Sub
                                    End If
                                End If
                            End If

                            ' A positive percent takes priority. Otherwise the per-unit amount is
                            ' multiplied by the quantity. For a price of 100 and quantity 3: 10%
                            ' gives 30, and percent 0 with amount 5 gives 15. The result is the
                            ' discount for the whole line.
                            If CDbl(txtDisc.Text) > 0 And txtDisc.Text <> "" Then
                                ' And evaluates both sides, so CDbl runs on txtDisc before the
                                ' empty-string test. In this branch the IsNumeric checks above
                                ' have already made it numeric.
                                lUnitDisc = CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text) * (CDbl(txtDisc.Text) / 100)
                            ElseIf CDbl(txtDiscAmount.Text) > 0 And txtDiscAmount.Text <> "" Then
                                ' When the percent is positive this branch is skipped, even if an
                                ' amount is also set. The sync step at the top of the row normally
                                ' makes the two agree anyway.
                                lUnitLineDisc = CDbl(txtQty.Text) * CDbl(txtDiscAmount.Text)
                            End If

                            ' At most one of the two terms is non-zero, so the sum is simply the
                            ' whole discount for the line.
                            lUnitDisc = lUnitDisc + lUnitLineDisc

                            ' VAT is computed only for a found tax code with a positive rate.
                            ' VAT-inclusive rows extract it from the discounted total, and
                            ' exclusive rows add it on top. At 12%, an inclusive price of 112 with
                            ' quantity 1 gives 112 − 112/1.12 = 12, and an exclusive price of 100
                            ' gives 100 × 0.12 = 12.
                            If lVat > 0 And lVatExclude = "L" Then
                                If UCase(cboVATInc.SelectedValue) = "Y" Then
                                    lVatAmount = (CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text) - lUnitDisc) - ((CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text) - lUnitDisc) / (1 + (lVat / 100)))
                                Else
                                    lVatAmount = (CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text) - lUnitDisc) * (lVat / 100)
                                End If
                            Else
                                lVatAmount = 0
                            End If

                            ' Inclusive rows keep the discounted total, and exclusive rows add
                            ' VAT, so both examples above total 112. Any cboVATInc value other
                            ' than "Y", compared case-insensitively, counts as exclusive.
                            If UCase(cboVATInc.SelectedValue) = "Y" Then
                                lLineTotal = CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text) - lUnitDisc
                            Else
                                lLineTotal = (CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text) - lUnitDisc) + lVatAmount
                            End If

                            ' The UPDATE stores lLineTotal in lineTotalLocal and this product in
                            ' lineTotalForeign. A total of 100 at an exchange rate of 50 gives
                            ' 5000. The line query further down reads lineTotalLocal only when
                            ' lineCurrency is 'PHP'.
                            lLocalTotal = lLineTotal * CDbl(txtExchangeRate.Text)

                            ' The update is keyed on solID alone. openqty is reset to the quantity
                            ' on every apply. strUDF sits between vatinc and ocrCode, which is why
                            ' each of its fragments ends in a comma. Numbers are written as text
                            ' in the current culture's format, so that culture must use '.' as the
                            ' decimal separator for MySQL to read them.
                            strSQL = "Update SalesOrderl set " & _
                                      "  itemnm = '" & SqlText(Trim(txtDescription.Text)) & "', " & _
                                      "  unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                                      "  currencyCode  = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                      "  exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                      "  qty = '" & CDbl(txtQty.Text) & "', " & _
                                      "  openqty = '" & CDbl(txtQty.Text) & "', " & _
                                      "  wrhse = '" & Replace(cboWrhse.SelectedValue, "'", "''") & "', " & _
                                      "   UoMCode = '" & SqlText(lUom) & "', " & _
                                      "  discount = '" & CDbl(txtDisc.Text) & "', " & _
                                      "  discountamount = '" & CDbl(txtDiscAmount.Text) & "', " & _
                                      "  inventoryUOM = '" & Replace(lInventoryUom, "'", "''") & "', " & _
                                      "  ItemsPerUnit = '" & lItemsPerUnit & "', " & _
                                      "  taxCode = '" & Replace(lVatValue, "'", "''") & "', " & _
                                      "  taxAmount = '" & lVatAmount & "', " & _
                                      "  lineTotalLocal = '" & lLineTotal & "', " & _
                                      "  lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                      "  lineTotalForeign = '" & lLocalTotal & "', " & _
                                      "  vatinc = '" & Replace(cboVATInc.SelectedValue, "'", "''") & "', " & _
                                      "" & strUDF & "" & _
                                      "  ocrCode = '" & Trim(SqlText(txtOcrCode.Text)) & "', " & _
                                      "  ocrCode2 = '" & Trim(SqlText(txtOcrCode2.Text)) & "', " & _
                                      "  ocrCode3 = '" & Trim(SqlText(txtOcrCode3.Text)) & "', " & _
                                      "  ocrCode4 = '" & Trim(SqlText(txtOcrCode4.Text)) & "', " & _
                                      "  ocrCode5 = '" & Trim(SqlText(txtOcrCode5.Text)) & "', " & _
                                      "  WarrntTmpl = '" & Trim(SqlText(txtWarranty.Text)) & "'" & _
                                      "where solID = '" & Replace(dim_id, "'", "''") & "' "
                            ' The UPDATE is matched only on solID. If no stored line has that
                            ' solID, it affects no rows and this row's recalculated values are not
                            ' kept.
                            objDB.RunSQL(strSQL, Session.Item("dbName"))

                            ' Rescales the raw-material lines of the same BOM in this transaction,
                            ' branch and user. Each becomes the finished-good quantity times its
                            ' bomrawmaterials quantity, so a finished quantity of 5 with a
                            ' component quantity of 2 gives 10. Only qty changes; the components'
                            ' openqty and totals stay as stored.
                            strSQL = "Update SalesOrderl ln JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode  " & _
                                          "set   ln.qty = (" & CDbl(txtQty.Text) & " * b.qty) " & _
                                          "where ln.transno='" & Replace(Trim(txtTransNo.Text), "'", "''") & "' " & _
                                          "       and ln.brcode='" & Session.Item("brcode") & "' " & _
                                          "       and ln.usercd='" & Session.Item("usercd") & "' " & _
                                          "       and ln.bomID='" & Replace(lblBomID.Text, "'", "''") & "' " & _
                                          "       and ln.bomClass='RM' "
                            ' The statement runs after the header row's own update and multiplies
                            ' by the quantity from the text box, not a stored value. Rows whose
                            ' quantity is 0 or less never reach it, so components are never scaled
                            ' to 0 by this handler.
                            objDB.RunSQL(strSQL, Session.Item("dbName"))

                        End If
                    Else
                        ' Rows other than finished-good BOM headers follow the same steps without
                        ' the raw-material rescale. As above, the closing quantity > 0 term makes
                        ' the update unconditional for these rows.
                        If txtQty.Text <> lblQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text Or txtDisc.Text <> lblDisc.Text Or cboTaxCode.SelectedValue <> lblTaxCode.Text Or cboUOM.SelectedValue <> lblUOM.Text Or cboWrhse.SelectedValue <> lblWrhse.Text Or txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text Or txtOcrCode3.Text <> lblOcrCode3.Text Or txtOcrCode4.Text <> lblOcrCode4.Text Or txtOcrCode5.Text <> lblOcrCode5.Text Or CDbl(txtQty.Text) > 0 Then  'for un-multiplication
                            If Not IsNumeric(txtQty.Text) Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(item, "'", ""), "Invalid quantity")
                                Exit Sub
                            End If

                            ' When a Service document's items-per-unit value is non-numeric, it
                            ' becomes 1, and the price and discount checks in the Else branch are
                            ' then skipped for this row.
                            If Not IsNumeric(txtItemsPerUnit.Text) Then
                                ' Assigning the integer 1 writes "1". Service rows save 1 item per
                                ' unit in any case, because the Service branch below fixes
                                ' lItemsPerUnit at 1.
                                If cboDocType.SelectedValue = "Service" Then
                                    txtItemsPerUnit.Text = 1
                                Else
                                    ' For non-Service rows, a non-numeric items-per-unit value
                                    ' stops the handler before anything is written for this row.
                                    ShowPopupMessage("You have entered an invalid Items per Unit for item code " & Replace(item, "'", ""), "Invalid Items per Unit")
                                    Exit Sub
                                End If
                            Else
                                If Not IsNumeric(txtUnitPrice.Text) Then
                                    ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(item, "'", ""), "Invalid unit price")
                                    Exit Sub
                                End If

                                If Not IsNumeric(txtDisc.Text) Then
                                    ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(item, "'", ""), "Invalid Discount %")
                                    Exit Sub
                                End If

                                If Not IsNumeric(txtDiscAmount.Text) Then
                                    ShowPopupMessage("You have entered an invalid Discount Amount % for item code " & Replace(item, "'", ""), "Invalid Discount Amount")
                                    Exit Sub
                                End If

                                ' A numeric value of zero or less stops the handler even for
                                ' Service rows, because this test sits in the numeric branch.
                                If CDbl(txtItemsPerUnit.Text) <= 0 Then
                                    ShowPopupMessage("You have entered an invalid Items Per Unit for item code " & Replace(item, "'", ""), "Invalid Items Per Unit")
                                    Exit Sub
                                End If
                            End If

                            Dim lPrice As Double = 0
                            ' Same exchange-rate rule as in the finished-good branch: 1 replaces a
                            ' bad or zero rate for non-"PHP" currencies only.
                            If cboCurrency.SelectedValue = "PHP" Then
                                lPrice = CDbl(txtUnitPrice.Text)
                            Else
                                If Not IsNumeric(txtExchangeRate.Text) Then
                                    txtExchangeRate.Text = "1"
                                End If
                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                lPrice = CDbl(txtUnitPrice.Text) * CDbl(txtExchangeRate.Text)
                            End If

                            ' The same per-row locals as in the finished-good branch, reset for
                            ' every row that reaches this point.
                            Dim lItemsPerUnit As Double = 1
                            Dim lUom As String = ""
                            Dim lInventoryUom As String = ""
                            Dim lUnitDisc As Double = 0
                            Dim lUnitLineDisc As Double = 0
                            Dim lVatValue As String = ""
                            Dim lVatExclude As String = ""
                            Dim lVat As Double = 0
                            Dim lVatAmount As Double = 0
                            Dim lNewCurrency As String = "PHP"
                            Dim lLineTotal As Double = 0
                            Dim lLocalTotal As Double = 0
                            Dim dtVatDetails As New DataTable
                            ' Same lookup as above: an unknown code saves an empty tax code, a
                            ' rate of 0, and the "E" treatment.
                            strSQL = "select  ifnull(t.name,'') as taxName, " & _
                                    "         ifnull(t.rate,'0') as rate " & _
                                    "From TaxGroup t where t.code = '" & Replace(Trim(cboTaxCode.SelectedValue), "'", "''") & "' "
                            dtVatDetails = objDB.GetSQLQuery(strSQL, Session.Item("dbName"))
                            ' As in the other branch, the last matching TaxGroup row decides both
                            ' the kept rate and its session copy.
                            For Each lVatTable In dtVatDetails.Rows
                                lVatValue = cboTaxCode.SelectedValue
                                lVat = lVatTable("rate")
                                Session.Item("taxrate") = lVat
                            Next

                            If Trim(lVatValue) = "" Then lVatExclude = "E" Else lVatExclude = "L"
                            ' As in the other branch, the last processed row's tax data goes into
                            ' the discount lines built later.
                            lVatGroup = lVatValue
                            lVat_Exclude = lVatExclude
                            lTaxRate = lVat
                            If cboDocType.SelectedValue = "Service" Then
                                lUom = ""
                                lInventoryUom = ""
                                lItemsPerUnit = 1
                            Else
                                If lblUOM.Text = "-1" Then
                                    lUom = Trim(txtUOM.Text)
                                Else
                                    Dim lEUomDetails As String() = cboUOM.SelectedValue.Split(New Char() {"<"c}) 'passing uom and base qty
                                    lUom = lEUomDetails(0)
                                End If

                                lInventoryUom = lblInvUOM.Text
                                ' For non-Service rows, this value has passed both the IsNumeric
                                ' test and the positive test above.
                                lItemsPerUnit = CDbl(txtItemsPerUnit.Text)

                                ' Same permission rule as for finished-good rows, with the same
                                ' '165' alternative and the same early stop.
                                If Session.Item("Q_FilterWHSE") = "Y" And Session.Item("U_FilterWHSE") = "Y" Then
                                    Dim dtWarehouseCntrl As New DataTable
                                    strSQL = "SELECT l.id " & _
                                    "FROM warehousecontroll l  " & _
                                    "Left Join warehousecontrolh h on l.code=h.code  " & _
                                    "Where h.isActive = 1   " & _
                                    "and h.username = '" & Replace(Session.Item("usernm"), "'", "''") & "'   " & _
                                    "and l.whsecode = '" & Replace(cboWrhse.SelectedValue, "'", "''") & "'   " & _
                                    "and (l.itemGroupCode = '" & Replace(lblItemGroup.Text, "'", "''") & "' or l.itemGroupCode = '165')"
                                    dtWarehouseCntrl = objDB.GetSQLQuery(strSQL, Session.Item("dbName"))
                                    If dtWarehouseCntrl.Rows.Count = 0 Then
                                        ShowPopupMessage("You are not authorized to add this itemcode " & Replace(Trim(item), "'", "") & " in warehouse " & cboWrhse.SelectedValue & ".", "No Access")
                                        Exit Sub
                                    End If
                                End If
                            End If

                            ' Same precedence: a positive percent first, otherwise the per-unit
                            ' amount times the quantity.
                            If CDbl(txtDisc.Text) > 0 And txtDisc.Text <> "" Then
                                lUnitDisc = CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text) * (CDbl(txtDisc.Text) / 100)
                            ElseIf CDbl(txtDiscAmount.Text) > 0 And txtDiscAmount.Text <> "" Then
                                lUnitLineDisc = CDbl(txtQty.Text) * CDbl(txtDiscAmount.Text)
                            End If

                            lUnitDisc = lUnitDisc + lUnitLineDisc

                            ' Same VAT extraction for inclusive rows and addition for exclusive
                            ' rows.
                            If lVat > 0 And lVatExclude = "L" Then
                                ' A trace with a discount, at 12% inclusive: price 112, quantity 2
                                ' and 10% give a discount of 22.4 and a discounted total of 201.6.
                                ' The VAT is then 201.6 − 201.6/1.12 = 21.6, and the line total
                                ' stays 201.6.
                                If UCase(cboVATInc.SelectedValue) = "Y" Then
                                    lVatAmount = (CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text) - lUnitDisc) - ((CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text) - lUnitDisc) / (1 + (lVat / 100)))
                                Else
                                    lVatAmount = (CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text) - lUnitDisc) * (lVat / 100)
                                End If
                            Else
                                lVatAmount = 0
                            End If

                            If UCase(cboVATInc.SelectedValue) = "Y" Then
                                lLineTotal = CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text) - lUnitDisc
                            Else
                                lLineTotal = (CDbl(txtUnitPrice.Text) * CDbl(txtQty.Text) - lUnitDisc) + lVatAmount
                            End If

                            lLocalTotal = lLineTotal * CDbl(txtExchangeRate.Text)

                            ' Same update as for finished-good rows, without the raw-material
                            ' rescale that follows there.
                            strSQL = "Update SalesOrderl set " & _
                                      "  itemnm = '" & SqlText(Trim(txtDescription.Text)) & "', " & _
                                      "  unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                                      "  currencyCode  = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                      "  exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                      "  qty = '" & CDbl(txtQty.Text) & "', " & _
                                      "  openqty = '" & CDbl(txtQty.Text) & "', " & _
                                      "  wrhse = '" & Replace(cboWrhse.SelectedValue, "'", "''") & "', " & _
                                      "   UoMCode = '" & SqlText(lUom) & "', " & _
                                      "  discount = '" & CDbl(txtDisc.Text) & "', " & _
                                      "  discountamount = '" & CDbl(txtDiscAmount.Text) & "', " & _
                                      "  inventoryUOM = '" & Replace(lInventoryUom, "'", "''") & "', " & _
                                      "  ItemsPerUnit = '" & lItemsPerUnit & "', " & _
                                      "  taxCode = '" & Replace(lVatValue, "'", "''") & "', " & _
                                      "  taxAmount = '" & lVatAmount & "', " & _
                                      "  lineTotalLocal = '" & lLineTotal & "', " & _
                                      "  lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                      "  lineTotalForeign = '" & lLocalTotal & "', " & _
                                      "  vatinc = '" & Replace(cboVATInc.SelectedValue, "'", "''") & "', " & _
                                      "" & strUDF & "" & _
                                      "  ocrCode = '" & Trim(SqlText(txtOcrCode.Text)) & "', " & _
                                      "  ocrCode2 = '" & Trim(SqlText(txtOcrCode2.Text)) & "', " & _
                                      "  ocrCode3 = '" & Trim(SqlText(txtOcrCode3.Text)) & "', " & _
                                      "  ocrCode4 = '" & Trim(SqlText(txtOcrCode4.Text)) & "', " & _
                                      "  ocrCode5 = '" & Trim(SqlText(txtOcrCode5.Text)) & "', " & _
                                      "  WarrntTmpl = '" & Trim(SqlText(txtWarranty.Text)) & "'" & _
                                      "where solID = '" & Replace(dim_id, "'", "''") & "' "
                            ' Raw-material rows of a BOM also end here, because the finished-good
                            ' test requires class FG. Their grid quantity is saved as entered,
                            ' while the finished-good rescale sets qty on the same stored rows, so
                            ' whichever statement runs later decides the value.
                            objDB.RunSQL(strSQL, Session.Item("dbName"))
                        End If
                    End If
                End If
            End If
        Next


        'for line discounts
        'if item is service, then dont apply line-level discounts
        If cboDocType.SelectedValue = "Item" Then
            ' Holds the lines read back from the database, so the discount base reflects the
            ' updates just written, not the text in the grid.
            Dim dtItems As New DataTable
            ' Group discounts are rebuilt only for "Item" documents. The deletes above have
            ' already run for every type, so any other document ends up with no group-discount
            ' lines.
            If Trim(txtTransNo.Text) = "" Then
                ' Draft lines are those with an empty transNo and empty lnstatus for this branch
                ' and user. Only positive-quantity lines are read, and among BOM lines only
                ' finished-good headers, so raw-material lines never enter the discount base.
                ' Ordering by the three cost centers keeps each combination together, and the
                ' group-break logic below depends on that. FORMAT rounds to 6 decimals here and
                ' adds thousands separators (1234.5 becomes "1,234.500000"), so the CDbl
                ' conversions below must accept that form.
                strSQL = "select p.serNo, " & _
                        "       p.itemcd, " & _
                        "       p.itemnm, " & _
                        "       p.qty, " & _
                        "       p.openqty as openQty, " & _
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
                        "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                        "       p.lineCurrency, " & _
                        "       p.currencyCode, " & _
                        "       p.wrhse, " & _
                        "       p.solID as id, " & _
                        "       p.ocrCode, " & _
                        "       p.ocrCode2, " & _
                        "       p.ocrCode3 " & _
                        "From salesOrderl p Left Join Item I on p.itemcd = I.itmcode where p.qty> 0 and p.transno=''" & _
                        "       and p.lnstatus=''" & _
                        "       and p.brcode='" & Session.Item("brcode") & "'" & _
                        "       and p.usercd='" & Session.Item("usercd") & "' " & _
                        "       and ( " & _
                        "                (ifnull(p.bomID,'0') = 0) " & _
                        "                or " & _
                        "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                        "           ) " & _
                        "Order by p.ocrCode, p.ocrCode2, p.ocrCode3 "
            Else
                ' A saved order is selected by transNo alone, with no branch, user or line-status
                ' filter. Totals are rounded to 2 decimals here instead of 6.
                strSQL = "select p.serNo, " & _
                        "       p.itemcd, " & _
                        "       p.itemnm, " & _
                        "       p.qty, " & _
                        "       p.openqty as openQty, " & _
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
                        "       p.solID as id, " & _
                        "       p.ocrCode, " & _
                        "       p.ocrCode2, " & _
                        "       p.ocrCode3 " & _
                        "From salesOrderl p Left Join Item I on p.itemcd = I.itmcode where p.qty> 0 and p.transno='" & Replace(Trim(txtTransNo.Text), "'", "''") & "'" & _
                        "       and (" & _
                        "                (ifnull(p.bomID,'0') = 0) " & _
                        "                or " & _
                        "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                        "            )" & _
                        "Order by p.ocrCode, p.ocrCode2, p.ocrCode3 "
            End If

            ' An empty result skips the loop. The closing inserts then find every sum at 0 and
            ' write nothing, so the order is left with no group-discount lines.
            dtItems = objDB.GetSQLQuery(strSQL, Session.Item("dbName"))

            ' These hold the codes written into ocrCode, ocrCode2 and ocrCode3 of every discount
            ' line inserted for the open group.
            Dim lLine1CostCenter2 As String = ""
            Dim lLine2CostCenter2 As String = ""
            Dim lLine3CostCenter2 As String = ""

            ' Each row's base feeds the running sums of the open cost-center group. When the group
            ' changes, the previous group's discount lines are written and the sums restart.
            For Each drItems In dtItems.Rows
                Dim lTotalPrice As Double = CDbl(drItems("uprice"))
                Dim lLine1Total As Double = CDbl(drItems("uprice"))
                ' qty arrives unformatted. Below, only whether it is positive matters.
                Dim lLine1BaseQty As Double = CDbl(drItems("qty"))
                ' lUnitDisc holds one rate's amount at a time and is overwritten by each rate step
                ' for this row.
                Dim lUnitDisc As Double = 0
                Dim lLineTotal As Double = 0
                ' The line's taxAmount is subtracted from its stored total, inclusive or not, so
                ' a total of 112 with tax 12 gives a base of 100.
                lLineTotal = CDbl(drItems("lineTotal")) - CDbl(drItems("taxAmount"))
                ' This is the running base that NET rates reduce. An inclusive line with total
                ' 201.6 and tax 21.6 starts at 180, and an exclusive line with total 112 and tax
                ' 12 starts at 100.
                lLine1Total = lLineTotal

                ' A group whose three cost centers are all empty counts as "no group yet". While
                ' the open group is in that state, the next row takes over its codes without
                ' writing anything. Because empty codes sort first, the discounts of rows with no
                ' cost centers are therefore carried into the first non-empty group that follows.
                ' ocrCode, ocrCode2 and ocrCode3 must not be null, because they are assigned to
                ' strings.
                If Trim(lLine1CostCenter2) = "" And Trim(lLine2CostCenter2) = "" And Trim(lLine3CostCenter2) = "" Then
                    ' Trace for rows sorted as A with no codes, B with CC1 and C with CC2. A
                    ' leaves the group empty, and B opens CC1 with A's amounts already summed. C
                    ' then differs, so CC1's lines are written with the sums of A and B, and C
                    ' starts CC2, whose lines are written after the loop.
                    lLine1CostCenter2 = drItems("ocrCode")
                    lLine2CostCenter2 = drItems("ocrCode2")
                    lLine3CostCenter2 = drItems("ocrCode3")
                Else
                    ' A difference in any of the three trimmed codes closes the open group.
                    If Trim(lLine1CostCenter2) <> Trim(drItems("ocrCode")) Or Trim(lLine2CostCenter2) <> Trim(drItems("ocrCode2")) Or Trim(lLine3CostCenter2) <> Trim(drItems("ocrCode3")) Then
                        If Trim(lDisc1ApplicableItems) <> "" And lLine1Disc > 0 Then
                            ' Writes group 1's discount line for the cost-center group being
                            ' closed. It copies the oldest item whose name equals the group name,
                            ' and that item's itmcode fills both serno and itemcd. If no item has
                            ' that name, the SELECT returns no row and nothing is inserted.
                            ' unitprice holds the positive sum and qty is -1, which keeps the line
                            ' out of the qty > 0 query and out of the grid update loop on the next
                            ' apply. Example with a sum of 50 under "L" at 12%: lineTotalLocal is
                            ' -56, taxAmount is -6, and lineTotalForeign is -56 times the exchange
                            ' rate. Under "E" or a rate of 0, lineTotalLocal is -50 and taxAmount
                            ' is 0.
                            strSQL = "Insert Into salesOrderl ( " & _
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
                                " taxCode, taxAmount " & _
                                " ) " & _
                                "  SELECT  " & _
                                "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                                "        '" & Session.Item("brcode") & "', " & _
                                "       '" & Session.Item("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(lDisc1ApplicableItems), "'", "''") & "', " & _
                                "       '" & lLine1Disc & "', " & _
                                "       '-1', " & _
                                "       '', " & _
                                "       '', " & _
                                "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                "       now(), " & _
                                "       '0', " & _
                                "       'FG', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine1Disc * -1, (lLine1Disc * -1) + (lLine1Disc * ((lTaxRate * -1) / 100))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine1Disc * -1, (lLine1Disc * -1) + (lLine1Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                                "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine1Disc * ((lTaxRate * -1) / 100)) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(lDisc1ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            ' The LIMIT 1 in the SELECT means each insert writes at most one row.
                            objDB.RunSQL(strSQL, Session.Item("dbName"))
                        End If

                        ' Group 2's line needs both its name and a positive sum. A sum still at 0
                        ' for this cost-center group writes nothing, even when other groups got
                        ' lines.
                        If Trim(lDisc2ApplicableItems) <> "" And lLine2Disc > 0 Then
                            ' Group 2's line for the closing cost-center group, built from its own
                            ' sum in the same way as group 1's.
                            strSQL = "Insert Into salesOrderl ( " & _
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
                                " taxCode, taxAmount " & _
                                " ) " & _
                                "  SELECT  " & _
                                "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                                "        '" & Session.Item("brcode") & "', " & _
                                "       '" & Session.Item("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(lDisc2ApplicableItems), "'", "''") & "', " & _
                                "       '" & lLine2Disc & "', " & _
                                "       '-1', " & _
                                "       '', " & _
                                "       '', " & _
                                "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                "       now(), " & _
                                "       '0', " & _
                                "       'FG', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine2Disc * -1, (lLine2Disc * -1) + (lLine2Disc * ((lTaxRate * -1) / 100))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine2Disc * -1, (lLine2Disc * -1) + (lLine2Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                                "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine2Disc * ((lTaxRate * -1) / 100)) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(lDisc2ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            ' For the foreign total, a sum of 50 under "L" at 12% with an exchange
                            ' rate of 2 gives a lineTotalLocal of −56 and a lineTotalForeign of
                            ' −112.
                            objDB.RunSQL(strSQL, Session.Item("dbName"))
                        End If

                        ' A rate whose basis is neither GROSS nor NET contributes 0, so it can
                        ' leave this sum at 0 and suppress the line.
                        If Trim(lDisc3ApplicableItems) <> "" And lLine3Disc > 0 Then
                            ' Group 3's line for the closing group, same layout and tax treatment.
                            strSQL = "Insert Into salesOrderl ( " & _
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
                                " taxCode, taxAmount " & _
                                " ) " & _
                                "  SELECT  " & _
                                "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                                "        '" & Session.Item("brcode") & "', " & _
                                "       '" & Session.Item("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(lDisc3ApplicableItems), "'", "''") & "', " & _
                                "       '" & lLine3Disc & "', " & _
                                "       '-1', " & _
                                "       '', " & _
                                "       '', " & _
                                "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                "       now(), " & _
                                "       '0', " & _
                                "       'FG', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine3Disc * -1, (lLine3Disc * -1) + (lLine3Disc * ((lTaxRate * -1) / 100))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine3Disc * -1, (lLine3Disc * -1) + (lLine3Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                                "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine3Disc * ((lTaxRate * -1) / 100)) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(lDisc3ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            ' Every insert for the closing group uses now() for dtAdded. The
                            ' deletes at the start find these lines by item code, not by date.
                            objDB.RunSQL(strSQL, Session.Item("dbName"))
                        End If

                        If Trim(lDisc4ApplicableItems) <> "" And lLine4Disc > 0 Then
                            ' Group 4's line for the closing group, same layout and tax treatment.
                            strSQL = "Insert Into salesOrderl ( " & _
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
                                " taxCode, taxAmount " & _
                                " ) " & _
                                "  SELECT  " & _
                                "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                                "        '" & Session.Item("brcode") & "', " & _
                                "       '" & Session.Item("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(lDisc4ApplicableItems), "'", "''") & "', " & _
                                "       '" & lLine4Disc & "', " & _
                                "       '-1', " & _
                                "       '', " & _
                                "       '', " & _
                                "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                "       now(), " & _
                                "       '0', " & _
                                "       'FG', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine4Disc * -1, (lLine4Disc * -1) + (lLine4Disc * ((lTaxRate * -1) / 100))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine4Disc * -1, (lLine4Disc * -1) + (lLine4Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                                "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine4Disc * ((lTaxRate * -1) / 100)) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(lDisc4ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            ' Discount lines store bomID '0' with bomClass 'FG', so the rebuild
                            ' query's BOM filter would accept them. Only their qty of -1 keeps
                            ' them out.
                            objDB.RunSQL(strSQL, Session.Item("dbName"))
                        End If

                        If Trim(lDisc5ApplicableItems) <> "" And lLine5Disc > 0 Then
                            ' Group 5's line. It holds only amounts that cascaded from a rate
                            ' whose own group is unnamed.
                            strSQL = "Insert Into salesOrderl ( " & _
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
                                " taxCode, taxAmount " & _
                                " ) " & _
                                "  SELECT  " & _
                                "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                                "        '" & Session.Item("brcode") & "', " & _
                                "       '" & Session.Item("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(lDisc5ApplicableItems), "'", "''") & "', " & _
                                "       '" & lLine5Disc & "', " & _
                                "       '-1', " & _
                                "       '', " & _
                                "       '', " & _
                                "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                "       now(), " & _
                                "       '0', " & _
                                "       'FG', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine5Disc * -1, (lLine5Disc * -1) + (lLine5Disc * ((lTaxRate * -1) / 100))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine5Disc * -1, (lLine5Disc * -1) + (lLine5Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                                "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine5Disc * ((lTaxRate * -1) / 100)) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(lDisc5ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            ' lnstatus is written as an empty string, which matches the draft
                            ' query's lnstatus filter. Again only qty -1 keeps these lines out of
                            ' the discount base.
                            objDB.RunSQL(strSQL, Session.Item("dbName"))
                        End If

                        If Trim(lDisc6ApplicableItems) <> "" And lLine6Disc > 0 Then
                            ' Group 6's line, filled only through the same cascade.
                            strSQL = "Insert Into salesOrderl ( " & _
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
                                " taxCode, taxAmount " & _
                                " ) " & _
                                "  SELECT  " & _
                                "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                                "        '" & Session.Item("brcode") & "', " & _
                                "       '" & Session.Item("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(lDisc6ApplicableItems), "'", "''") & "', " & _
                                "       '" & lLine6Disc & "', " & _
                                "       '-1', " & _
                                "       '', " & _
                                "       '', " & _
                                "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                "       now(), " & _
                                "       '0', " & _
                                "       'FG', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine6Disc * -1, (lLine6Disc * -1) + (lLine6Disc * ((lTaxRate * -1) / 100))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine6Disc * -1, (lLine6Disc * -1) + (lLine6Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                                "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine6Disc * ((lTaxRate * -1) / 100)) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(lDisc6ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            ' The warehouse comes from the header cboWarehouse, so a discount line
                            ' can sit in a different warehouse from the rows it was computed from.
                            objDB.RunSQL(strSQL, Session.Item("dbName"))
                        End If

                        If Trim(lDisc7ApplicableItems) <> "" And lLine7Disc > 0 Then
                            ' Group 7's line, filled only through the same cascade.
                            strSQL = "Insert Into salesOrderl ( " & _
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
                                " taxCode, taxAmount " & _
                                " ) " & _
                                "  SELECT  " & _
                                "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                                "        '" & Session.Item("brcode") & "', " & _
                                "       '" & Session.Item("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(lDisc7ApplicableItems), "'", "''") & "', " & _
                                "       '" & lLine7Disc & "', " & _
                                "       '-1', " & _
                                "       '', " & _
                                "       '', " & _
                                "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                "       now(), " & _
                                "       '0', " & _
                                "       'FG', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine7Disc * -1, (lLine7Disc * -1) + (lLine7Disc * ((lTaxRate * -1) / 100))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine7Disc * -1, (lLine7Disc * -1) + (lLine7Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                                "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine7Disc * ((lTaxRate * -1) / 100)) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(lDisc7ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            ' exchangeRate is read from the header box for each insert. After the
                            ' row loop it holds 1 wherever a non-PHP rate was replaced.
                            objDB.RunSQL(strSQL, Session.Item("dbName"))
                        End If

                        If Trim(lDisc8ApplicableItems) <> "" And lLine8Disc > 0 Then
                            ' Group 8's line, filled only through the same cascade.
                            strSQL = "Insert Into salesOrderl ( " & _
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
                                " taxCode, taxAmount " & _
                                " ) " & _
                                "  SELECT  " & _
                                "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                                "        '" & Session.Item("brcode") & "', " & _
                                "       '" & Session.Item("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(lDisc8ApplicableItems), "'", "''") & "', " & _
                                "       '" & lLine8Disc & "', " & _
                                "       '-1', " & _
                                "       '', " & _
                                "       '', " & _
                                "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                                "       now(), " & _
                                "       '0', " & _
                                "       'FG', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine8Disc * -1, (lLine8Disc * -1) + (lLine8Disc * ((lTaxRate * -1) / 100))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine8Disc * -1, (lLine8Disc * -1) + (lLine8Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                                "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                                "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                                "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                                "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine8Disc * ((lTaxRate * -1) / 100)) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(lDisc8ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            ' After this insert, every group with a positive sum has exactly one
                            ' line for the closing cost-center group.
                            objDB.RunSQL(strSQL, Session.Item("dbName"))
                        End If

                        ' The sums restart, and the current row's cost centers become the open
                        ' group. This happens only after the inserts above, because those inserts
                        ' still need the closing group's codes.
                        lLine1Disc = 0
                        ' Clearing all eight sums together keeps one cost-center group's amounts
                        ' out of the next group's lines.
                        lLine2Disc = 0
                        lLine3Disc = 0
                        lLine4Disc = 0
                        lLine5Disc = 0
                        lLine6Disc = 0
                        lLine7Disc = 0
                        lLine8Disc = 0
                        ' The codes come from the row that triggered the break, so that row's
                        ' amounts, computed below, count toward the new group.
                        lLine1CostCenter2 = drItems("ocrCode")
                        lLine2CostCenter2 = drItems("ocrCode2")
                        lLine3CostCenter2 = drItems("ocrCode3")
                    End If
                End If

                ' The query already limits rows to positive quantities. This guard keeps a
                ' zero-quantity base from reaching the rate steps.
                If lLine1BaseQty > 0 Then
                    'discount 1
                    If lDisc1Rate > 0 Then
                        ' GROSS takes the percentage of the row's untouched base, and NET takes it
                        ' of whatever is left after the earlier rates. For a base of 1000, rate 1
                        ' at 10% GROSS gives 100 and leaves 900. Rate 2 at 5% NET then gives 45
                        ' and leaves 855, while 5% GROSS would give 50. The basis is compared
                        ' after Trim and UCase.
                        Select Case UCase(Trim(lDisc1BasedOn))
                            ' GROSS uses lLineTotal, which no rate step changes, so every GROSS
                            ' rate sees the row's full base.
                            Case "GROSS"
                                lUnitDisc = lLineTotal * (lDisc1Rate / 100)
                            ' NET uses the running base, which already reflects every earlier rate
                            ' applied to this row.
                            Case "NET"
                                lUnitDisc = lLine1Total * (lDisc1Rate / 100)
                        End Select

                        ' With an unknown basis, lUnitDisc keeps the 0 it was given at the top of
                        ' this row, so rate 1 takes nothing. Rates 2 to 4 reset it explicitly
                        ' through Case Else.
                        lLine1Total = lLine1Total - lUnitDisc
                        ' Each rate's amount is booked to the first named group at or after the
                        ' rate's own number: rate 1 goes to group 1 if it has a name, otherwise to
                        ' group 2, and so on. With group 1 unnamed and group 2 named, the amounts
                        ' from rate 1 and rate 2 both accumulate in group 2's line. There are only
                        ' four rates, so groups 5 to 8 receive amounts only through this fallback.
                        ' When no group is named, the amount is still deducted from the running
                        ' base but is not recorded anywhere.
                        If Trim(lDisc1ApplicableItems) <> "" Then
                            ' Rate 1 prefers group 1, and the ElseIf chain stops at the first
                            ' named group it finds.
                            lLine1Disc = lLine1Disc + lUnitDisc
                        ElseIf Trim(lDisc2ApplicableItems) <> "" Then
                            lLine2Disc = lLine2Disc + lUnitDisc
                        ElseIf Trim(lDisc3ApplicableItems) <> "" Then
                            lLine3Disc = lLine3Disc + lUnitDisc
                        ElseIf Trim(lDisc4ApplicableItems) <> "" Then
                            lLine4Disc = lLine4Disc + lUnitDisc
                        ElseIf Trim(lDisc5ApplicableItems) <> "" Then
                            lLine5Disc = lLine5Disc + lUnitDisc
                        ElseIf Trim(lDisc6ApplicableItems) <> "" Then
                            lLine6Disc = lLine6Disc + lUnitDisc
                        ElseIf Trim(lDisc7ApplicableItems) <> "" Then
                            lLine7Disc = lLine7Disc + lUnitDisc
                        ElseIf Trim(lDisc8ApplicableItems) <> "" Then
                            lLine8Disc = lLine8Disc + lUnitDisc
                        End If
                    End If

                    'discount 2
                    If lDisc2Rate > 0 Then
                        ' Rate 2 searches for a named group from group 2 onward, so it never
                        ' reaches group 1.
                        Select Case UCase(Trim(lDisc2BasedOn))
                            Case "GROSS"
                                lUnitDisc = lLineTotal * (lDisc2Rate / 100)
                            Case "NET"
                                lUnitDisc = lLine1Total * (lDisc2Rate / 100)
                            ' Without this reset, lUnitDisc would still hold rate 1's amount for
                            ' this row, and that amount would be deducted again.
                            Case Else
                                lUnitDisc = 0
                        End Select

                        lLine1Total = lLine1Total - lUnitDisc
                        ' Trace with groups 1 and 3 named and a base of 1000: rate 1 at 10% GROSS
                        ' books 100 to group 1. Rate 2 at 5% NET books 45 to group 3, because
                        ' group 2 is unnamed, and rate 3 at 2% NET books 17.1 of the remaining 855
                        ' to group 3 as well, for a total of 62.1.
                        If Trim(lDisc2ApplicableItems) <> "" Then
                            lLine2Disc = lLine2Disc + lUnitDisc
                        ElseIf Trim(lDisc3ApplicableItems) <> "" Then
                            lLine3Disc = lLine3Disc + lUnitDisc
                        ElseIf Trim(lDisc4ApplicableItems) <> "" Then
                            lLine4Disc = lLine4Disc + lUnitDisc
                        ElseIf Trim(lDisc5ApplicableItems) <> "" Then
                            lLine5Disc = lLine5Disc + lUnitDisc
                        ElseIf Trim(lDisc6ApplicableItems) <> "" Then
                            lLine6Disc = lLine6Disc + lUnitDisc
                        ElseIf Trim(lDisc7ApplicableItems) <> "" Then
                            lLine7Disc = lLine7Disc + lUnitDisc
                        ElseIf Trim(lDisc8ApplicableItems) <> "" Then
                            lLine8Disc = lLine8Disc + lUnitDisc
                        End If
                    End If

                    'discount 3
                    If lDisc3Rate > 0 Then
                        ' Rate 3 searches from group 3 onward and reduces the same running base
                        ' used for NET.
                        Select Case UCase(Trim(lDisc3BasedOn))
                            Case "GROSS"
                                lUnitDisc = lLineTotal * (lDisc3Rate / 100)
                            Case "NET"
                                lUnitDisc = lLine1Total * (lDisc3Rate / 100)
                            Case Else
                                lUnitDisc = 0
                        End Select

                        lLine1Total = lLine1Total - lUnitDisc
                        If Trim(lDisc3ApplicableItems) <> "" Then
                            lLine3Disc = lLine3Disc + lUnitDisc
                        ElseIf Trim(lDisc4ApplicableItems) <> "" Then
                            lLine4Disc = lLine4Disc + lUnitDisc
                        ElseIf Trim(lDisc5ApplicableItems) <> "" Then
                            lLine5Disc = lLine5Disc + lUnitDisc
                        ElseIf Trim(lDisc6ApplicableItems) <> "" Then
                            lLine6Disc = lLine6Disc + lUnitDisc
                        ElseIf Trim(lDisc7ApplicableItems) <> "" Then
                            lLine7Disc = lLine7Disc + lUnitDisc
                        ElseIf Trim(lDisc8ApplicableItems) <> "" Then
                            lLine8Disc = lLine8Disc + lUnitDisc
                        End If
                    End If

                    'discount 4
                    If lDisc4Rate > 0 Then
                        ' Rate 4 searches from group 4 onward and is the last step applied to the
                        ' running base.
                        Select Case UCase(Trim(lDisc4BasedOn))
                            Case "GROSS"
                                lUnitDisc = lLineTotal * (lDisc4Rate / 100)
                            Case "NET"
                                lUnitDisc = lLine1Total * (lDisc4Rate / 100)
                            Case Else
                                lUnitDisc = 0
                        End Select

                        ' After rate 4, lLine1Total holds the row's base net of all four rates. It
                        ' is not written anywhere and is replaced at the next row.
                        lLine1Total = lLine1Total - lUnitDisc
                        If Trim(lDisc4ApplicableItems) <> "" Then
                            lLine4Disc = lLine4Disc + lUnitDisc
                        ElseIf Trim(lDisc5ApplicableItems) <> "" Then
                            lLine5Disc = lLine5Disc + lUnitDisc
                        ElseIf Trim(lDisc6ApplicableItems) <> "" Then
                            lLine6Disc = lLine6Disc + lUnitDisc
                        ElseIf Trim(lDisc7ApplicableItems) <> "" Then
                            lLine7Disc = lLine7Disc + lUnitDisc
                        ElseIf Trim(lDisc8ApplicableItems) <> "" Then
                            lLine8Disc = lLine8Disc + lUnitDisc
                        End If
                    End If
                End If
            Next

            ' Closes the last open cost-center group. A line is written only when its sum is
            ' positive, so a group that received nothing gets no line.
            If Trim(lDisc1ApplicableItems) <> "" And lLine1Disc > 0 Then
                ' These closing inserts use the last open group's codes. When every row had empty
                ' cost centers, all three codes written are empty.
                strSQL = "Insert Into salesOrderl ( " & _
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
                    " taxCode, taxAmount " & _
                    " ) " & _
                    "  SELECT  " & _
                    "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                    "        '" & Session.Item("brcode") & "', " & _
                    "       '" & Session.Item("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(lDisc1ApplicableItems), "'", "''") & "', " & _
                    "       '" & lLine1Disc & "', " & _
                    "       '-1', " & _
                    "       '', " & _
                    "       '', " & _
                    "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                    "       now(), " & _
                    "       '0', " & _
                    "       'FG', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine1Disc * -1, (lLine1Disc * -1) + (lLine1Disc * ((lTaxRate * -1) / 100))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine1Disc * -1, (lLine1Disc * -1) + (lLine1Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                    "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine1Disc * ((lTaxRate * -1) / 100)) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(lDisc1ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                objDB.RunSQL(strSQL, Session.Item("dbName"))
            End If

            ' Group 2's line for the last cost-center group, written only for a positive sum.
            If Trim(lDisc2ApplicableItems) <> "" And lLine2Disc > 0 Then
                strSQL = "Insert Into salesOrderl ( " & _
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
                    " taxCode, taxAmount " & _
                    " ) " & _
                    "  SELECT  " & _
                    "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                    "        '" & Session.Item("brcode") & "', " & _
                    "       '" & Session.Item("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(lDisc2ApplicableItems), "'", "''") & "', " & _
                    "       '" & lLine2Disc & "', " & _
                    "       '-1', " & _
                    "       '', " & _
                    "       '', " & _
                    "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                    "       now(), " & _
                    "       '0', " & _
                    "       'FG', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine2Disc * -1, (lLine2Disc * -1) + (lLine2Disc * ((lTaxRate * -1) / 100))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine2Disc * -1, (lLine2Disc * -1) + (lLine2Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                    "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine2Disc * ((lTaxRate * -1) / 100)) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(lDisc2ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                ' When only one cost-center group exists, which includes the case where no row has
                ' codes, no break happens inside the loop, so all of its lines are written here.
                objDB.RunSQL(strSQL, Session.Item("dbName"))
            End If

            ' Group 3's line for the last group, written only for a positive sum.
            If Trim(lDisc3ApplicableItems) <> "" And lLine3Disc > 0 Then
                strSQL = "Insert Into salesOrderl ( " & _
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
                    " taxCode, taxAmount " & _
                    " ) " & _
                    "  SELECT  " & _
                    "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                    "        '" & Session.Item("brcode") & "', " & _
                    "       '" & Session.Item("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(lDisc3ApplicableItems), "'", "''") & "', " & _
                    "       '" & lLine3Disc & "', " & _
                    "       '-1', " & _
                    "       '', " & _
                    "       '', " & _
                    "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                    "       now(), " & _
                    "       '0', " & _
                    "       'FG', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine3Disc * -1, (lLine3Disc * -1) + (lLine3Disc * ((lTaxRate * -1) / 100))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine3Disc * -1, (lLine3Disc * -1) + (lLine3Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                    "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine3Disc * ((lTaxRate * -1) / 100)) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(lDisc3ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                objDB.RunSQL(strSQL, Session.Item("dbName"))
            End If

            ' Group 4's line for the last group, written only for a positive sum.
            If Trim(lDisc4ApplicableItems) <> "" And lLine4Disc > 0 Then
                strSQL = "Insert Into salesOrderl ( " & _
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
                    " taxCode, taxAmount " & _
                    " ) " & _
                    "  SELECT  " & _
                    "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                    "        '" & Session.Item("brcode") & "', " & _
                    "       '" & Session.Item("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(lDisc4ApplicableItems), "'", "''") & "', " & _
                    "       '" & lLine4Disc & "', " & _
                    "       '-1', " & _
                    "       '', " & _
                    "       '', " & _
                    "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                    "       now(), " & _
                    "       '0', " & _
                    "       'FG', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine4Disc * -1, (lLine4Disc * -1) + (lLine4Disc * ((lTaxRate * -1) / 100))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine4Disc * -1, (lLine4Disc * -1) + (lLine4Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                    "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine4Disc * ((lTaxRate * -1) / 100)) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(lDisc4ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                objDB.RunSQL(strSQL, Session.Item("dbName"))
            End If

            ' Group 5's line for the last group; a non-zero sum comes only from the cascade.
            If Trim(lDisc5ApplicableItems) <> "" And lLine5Disc > 0 Then
                strSQL = "Insert Into salesOrderl ( " & _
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
                    " taxCode, taxAmount " & _
                    " ) " & _
                    "  SELECT  " & _
                    "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                    "        '" & Session.Item("brcode") & "', " & _
                    "       '" & Session.Item("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(lDisc5ApplicableItems), "'", "''") & "', " & _
                    "       '" & lLine5Disc & "', " & _
                    "       '-1', " & _
                    "       '', " & _
                    "       '', " & _
                    "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                    "       now(), " & _
                    "       '0', " & _
                    "       'FG', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine5Disc * -1, (lLine5Disc * -1) + (lLine5Disc * ((lTaxRate * -1) / 100))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine5Disc * -1, (lLine5Disc * -1) + (lLine5Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                    "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine5Disc * ((lTaxRate * -1) / 100)) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(lDisc5ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                objDB.RunSQL(strSQL, Session.Item("dbName"))
            End If

            ' Group 6's line for the last group, written only for a positive sum, which can come
            ' only from a lower-numbered rate whose own group is unnamed.
            If Trim(lDisc6ApplicableItems) <> "" And lLine6Disc > 0 Then
                strSQL = "Insert Into salesOrderl ( " & _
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
                    " taxCode, taxAmount " & _
                    " ) " & _
                    "  SELECT  " & _
                    "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                    "        '" & Session.Item("brcode") & "', " & _
                    "       '" & Session.Item("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(lDisc6ApplicableItems), "'", "''") & "', " & _
                    "       '" & lLine6Disc & "', " & _
                    "       '-1', " & _
                    "       '', " & _
                    "       '', " & _
                    "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                    "       now(), " & _
                    "       '0', " & _
                    "       'FG', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine6Disc * -1, (lLine6Disc * -1) + (lLine6Disc * ((lTaxRate * -1) / 100))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine6Disc * -1, (lLine6Disc * -1) + (lLine6Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                    "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine6Disc * ((lTaxRate * -1) / 100)) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(lDisc6ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                objDB.RunSQL(strSQL, Session.Item("dbName"))
            End If

            ' Group 7's line for the last group, under the same condition and the same
            ' fallback-only source of amounts.
            If Trim(lDisc7ApplicableItems) <> "" And lLine7Disc > 0 Then
                strSQL = "Insert Into salesOrderl ( " & _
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
                    " taxCode, taxAmount " & _
                    " ) " & _
                    "  SELECT  " & _
                    "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                    "        '" & Session.Item("brcode") & "', " & _
                    "       '" & Session.Item("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(lDisc7ApplicableItems), "'", "''") & "', " & _
                    "       '" & lLine7Disc & "', " & _
                    "       '-1', " & _
                    "       '', " & _
                    "       '', " & _
                    "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                    "       now(), " & _
                    "       '0', " & _
                    "       'FG', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine7Disc * -1, (lLine7Disc * -1) + (lLine7Disc * ((lTaxRate * -1) / 100))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine7Disc * -1, (lLine7Disc * -1) + (lLine7Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                    "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine7Disc * ((lTaxRate * -1) / 100)) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(lDisc7ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                objDB.RunSQL(strSQL, Session.Item("dbName"))
            End If

            ' Group 8's line for the last group, the final target of the fallback chain, written
            ' only for a positive sum.
            If Trim(lDisc8ApplicableItems) <> "" And lLine8Disc > 0 Then
                strSQL = "Insert Into salesOrderl ( " & _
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
                    " taxCode, taxAmount " & _
                    " ) " & _
                    "  SELECT  " & _
                    "        '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',  " & _
                    "        '" & Session.Item("brcode") & "', " & _
                    "       '" & Session.Item("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(lDisc8ApplicableItems), "'", "''") & "', " & _
                    "       '" & lLine8Disc & "', " & _
                    "       '-1', " & _
                    "       '', " & _
                    "       '', " & _
                    "       '" & Replace(cboWarehouse.SelectedValue, "'", "''") & "', " & _
                    "       now(), " & _
                    "       '0', " & _
                    "       'FG', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine8Disc * -1, (lLine8Disc * -1) + (lLine8Disc * ((lTaxRate * -1) / 100))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", lLine8Disc * -1, (lLine8Disc * -1) + (lLine8Disc * ((lTaxRate * -1) / 100))) * CDbl(txtExchangeRate.Text) & "', " & _
                    "       '" & Replace(lLine1CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine2CostCenter2, "'", "''") & "', " & _
                    "       '" & Replace(lLine3CostCenter2, "'", "''") & "'," & _
                    "       '" & Replace(lVatGroup, "'", "''") & "', " & _
                    "       '" & IIf(lTaxRate = 0 Or lVat_Exclude = "E", 0, lLine8Disc * ((lTaxRate * -1) / 100)) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(lDisc8ApplicableItems), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                ' This is the last database statement in the handler. The steps that follow only
                ' refresh the page.
                objDB.RunSQL(strSQL, Session.Item("dbName"))
            End If
        End If

        ' Reached only after every row passed. The list is refreshed so the grid shows the
        ' recalculated and regenerated lines.
        PopulateItems(Nothing)
        ' It is called after PopulateItems, so it acts on the freshly bound rows rather than on
        ' the edited ones.
        EnableDisableGvList(False)
        ' Returns the page to view mode: editing is available again, and applying is disabled
        ' until the next edit.
        btnEditList.Enabled = True
        ' Apply stays disabled until some other code enables it again, so a second click cannot
        ' repeat the deletes and inserts on the same data.
        btnApplyChanges.Enabled = False

        ' Only this completing path registers the script; the early Exit Sub returns above never
        ' reach it. ScriptManager is used so the script is also emitted on asynchronous postbacks.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "HideLoader();", True)
    End Sub
End Class
