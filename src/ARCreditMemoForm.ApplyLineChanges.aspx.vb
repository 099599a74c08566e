Imports System.Data
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared


Partial Public Class ARCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Handles the Apply Changes click. It validates the grid, then reads the customer's discount
    ''' setup, which is up to eight item names (BPGroup1-8) and four percentages with bases. Next it
    ''' deletes the credit memo discount lines built from those items and recomputes every edited
    ''' grid line's discount, VAT, withholding tax and totals, writing them back to arcreditmemol.
    ''' For Item documents it then rebuilds the discount lines, one set per OCR code group. Finally
    ''' it reloads the grid and returns the page to read-only mode. Any Exit Sub after the deletes
    ''' leaves those steps half done.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim SQL As String = ""
        ' DBase is the single BasePage instance used for every query and command in this handler;
        ' all of them target the database named in Session("dbName").
        Dim DBase As New BasePage
        ' Reset before any line is processed. Each line's tax lookup below overwrites it, so after
        ' the handler it holds the rate found for the last line whose tax code matched a TaxGroup
        ' row, or 0 if none did.
        Session("taxrate") = 0
        ' With no grid rows there is nothing to rewrite. The handler stops before any delete, so
        ' the existing discount lines survive untouched.
        If gvList.Rows.Count = 0 Then
            ShowPopupMessage("Kindly add an item before applying any changes.", "No Items in the list")
            Exit Sub
        End If
        ' Only the header default VAT setting is checked here. The per-line VAT choice read later
        ' from each row's cboVATInc combo is never checked against it.
        If cboDefVatInc.SelectedValue = "" Then
            ShowPopupMessage("Please select default vat inc.", "No default vat inc")
            Exit Sub
        End If
        ' Kept raw; every place it reaches SQL passes it through SqlText first, which doubles
        ' quotes and backslashes.
        Dim custcode As String = txtCustomerCode.Text
        ' BPGroup1 to BPGroup8 hold item names taken from the customer record. A non-blank slot
        ' names the item whose line carries the discount routed to that slot. A blank slot
        ' switches off both its delete and its inserts below.
        Dim BPGroup1 As String = ""
        Dim BPGroup2 As String = ""
        Dim BPGroup3 As String = ""
        Dim BPGroup4 As String = ""
        Dim BPGroup5 As String = ""
        Dim BPGroup6 As String = ""
        Dim BPGroup7 As String = ""
        Dim BPGroup8 As String = ""
        ' Discount percentages 1 to 4 from the customer record. Each is applied only when above
        ' zero, in order 1 to 4, on each item line of the memo.
        Dim U_Disc1 As Double = 0
        Dim U_Disc2 As Double = 0
        Dim U_Disc3 As Double = 0
        Dim U_Disc4 As Double = 0
        ' Base for each percentage. The text is compared upper-cased and trimmed against GROSS
        ' (the line's original price times quantity) and NET (the amount left after the earlier
        ' percentages).
        Dim U_Discbase1 As String = ""
        Dim U_Discbase2 As String = ""
        Dim U_Discbase3 As String = ""
        Dim U_Discbase4 As String = ""
        Dim groupDt As New DataTable
        ' Running totals of discount amounts routed to slots 1-8 for the current OCR group. Each
        ' total becomes the unit price of that slot's discount line when the group is flushed, and
        ' it is reset to zero after each flush.
        Dim item1rate As Double = 0
        Dim item2rate As Double = 0
        Dim item3rate As Double = 0
        Dim item4rate As Double = 0
        Dim item5rate As Double = 0
        Dim item6rate As Double = 0
        Dim item7rate As Double = 0
        Dim item8rate As Double = 0
        Dim o_costcenter As String = ""
        Dim u_sales_employee As String = ""
        Dim u_brand As String = ""
        ' taxcode, taxRate and taxcategory keep these starting values through the whole handler.
        ' In every discount-line insert the IIf test (taxRate = 0 Or taxcategory = "E") is
        ' therefore true, so taxAmount is written as 0 and the line total is just the negated slot
        ' total.
        Dim taxcode As String = ""
        Dim taxRate As Double = 0
        Dim taxcategory As String = "E"
        ' One query fetches the customer's eight group item names, four discount percentages and
        ' bases, cost center and VAT group. It also derives the VAT group's rate (0 when missing),
        ' the sales employee code via the customer's slpcode (blank when missing) and a constant
        ' brand of ALL. Customer codes are escaped with SqlText before being embedded.
        SQL = "SELECT c.BPGroup1, " & _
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
              "       'ALL' as u_brand " & _
              "From customer c " & _
              "Where c.code = '" & SqlText(custcode) & "'"
        ' GetSQLQuery returns the result as a DataTable. An unknown customer code gives an empty
        ' table, which leaves every slot blank and every percentage at 0, so no discount lines are
        ' deleted or built.
        groupDt = DBase.GetSQLQuery(SQL, CType(Session("dbName"), String))
        ' Only the first returned row is used; Exit For stops after it, so a duplicated customer
        ' code cannot mix values from two records.
        For Each dr1 As Object In groupDt.Rows
            ' Assigned straight from the row with late-bound conversion. A non-null name is taken
            ' as is, and blank names are filtered later by Trim(...) <> "".
            BPGroup1 = dr1("BPGroup1")
            BPGroup2 = dr1("BPGroup2")
            BPGroup3 = dr1("BPGroup3")
            BPGroup4 = dr1("BPGroup4")
            BPGroup5 = dr1("BPGroup5")
            BPGroup6 = dr1("BPGroup6")
            BPGroup7 = dr1("BPGroup7")
            BPGroup8 = dr1("BPGroup8")
            ' Percentages convert to Double here. The later > 0 tests skip any percentage that is
            ' zero or negative.
            U_Disc1 = dr1("U_Disc1")
            U_Disc2 = dr1("U_Disc2")
            U_Disc3 = dr1("U_Disc3")
            U_Disc4 = dr1("U_Disc4")

            ' The base text is kept as stored. Case and spaces are normalised only where it is
            ' compared, with UCase(Trim(...)).
            U_Discbase1 = dr1("U_Discbase1")
            U_Discbase2 = dr1("U_Discbase2")
            U_Discbase3 = dr1("U_Discbase3")
            U_Discbase4 = dr1("U_Discbase4")

            o_costcenter = dr1("u_cost_center")
            u_sales_employee = dr1("U_SalesEmpCode")
            u_brand = dr1("u_brand")
            Exit For
        Next
        ' Clears the discount line built from slot 1's item for this transaction, branch and user,
        ' so the inserts at the end replace it instead of adding a second copy on each Apply. It
        ' runs before the grid loop, so a grid row that showed this line later updates nothing,
        ' because its invlID no longer exists.
        If Trim(BPGroup1) <> "" Then
            ' The item code is resolved by name with "order by dtadded limit 1", the same lookup
            ' the inserts use. Delete and insert therefore agree on the item even if several items
            ' share the name. Single quotes in the name are doubled.
            SQL = "Delete from arcreditmemol Where transNo='" & Session("transNo") & "' " & _
                  "       and brCode = '" & Session("brcode") & "'" & _
                  "       and usercd = '" & Session("usercd") & "'" & _
                  "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup1, "'", "''") & "' order by dtadded limit 1) "
            ' Runs immediately and is not undone if validation fails further down.
            DBase.RunSQL(SQL, CType(Session("dbName"), String))
        End If
        ' Same removal for slot 2's item; each slot is handled independently, so a blank slot 1
        ' does not stop slots 2-8.
        If Trim(BPGroup2) <> "" Then
            SQL = "Delete from arcreditmemol Where transNo='" & Session("transNo") & "' " & _
                  "       and brCode = '" & Session("brcode") & "'" & _
                  "       and usercd = '" & Session("usercd") & "'" & _
                  "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup2, "'", "''") & "' order by dtadded limit 1) "
            DBase.RunSQL(SQL, CType(Session("dbName"), String))
        End If
        ' Same removal for slot 3's item, scoped to the current Session transaction number, branch
        ' and user.
        If Trim(BPGroup3) <> "" Then
            SQL = "Delete from arcreditmemol Where transNo='" & Session("transNo") & "' " & _
                  "       and brCode = '" & Session("brcode") & "'" & _
                  "       and usercd = '" & Session("usercd") & "'" & _
                  "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup3, "'", "''") & "' order by dtadded limit 1) "
            DBase.RunSQL(SQL, CType(Session("dbName"), String))
        End If
        ' Same removal for slot 4's item.
        If Trim(BPGroup4) <> "" Then
            SQL = "Delete from arcreditmemol Where transNo='" & Session("transNo") & "' " & _
                  "       and brCode = '" & Session("brcode") & "'" & _
                  "       and usercd = '" & Session("usercd") & "'" & _
                  "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup4, "'", "''") & "' order by dtadded limit 1) "
            DBase.RunSQL(SQL, CType(Session("dbName"), String))
        End If
        ' Same removal for slot 5's item.
        If Trim(BPGroup5) <> "" Then
            SQL = "Delete from arcreditmemol Where transNo='" & Session("transNo") & "' " & _
                  "       and brCode = '" & Session("brcode") & "'" & _
                  "       and usercd = '" & Session("usercd") & "'" & _
                  "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup5, "'", "''") & "' order by dtadded limit 1) "
            DBase.RunSQL(SQL, CType(Session("dbName"), String))
        End If
        ' Same removal for slot 6's item.
        If Trim(BPGroup6) <> "" Then
            SQL = "Delete from arcreditmemol Where transNo='" & Session("transNo") & "' " & _
                  "       and brCode = '" & Session("brcode") & "'" & _
                  "       and usercd = '" & Session("usercd") & "'" & _
                  "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup6, "'", "''") & "' order by dtadded limit 1) "
            DBase.RunSQL(SQL, CType(Session("dbName"), String))
        End If
        ' Same removal for slot 7's item.
        If Trim(BPGroup7) <> "" Then
            SQL = "Delete from arcreditmemol Where transNo='" & Session("transNo") & "' " & _
                  "       and brCode = '" & Session("brcode") & "'" & _
                  "       and usercd = '" & Session("usercd") & "'" & _
                  "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup7, "'", "''") & "' order by dtadded limit 1) "
            DBase.RunSQL(SQL, CType(Session("dbName"), String))
        End If
        ' Same removal for slot 8's item, the last of the eight deletes that must all finish
        ' before any discount line is rebuilt.
        If Trim(BPGroup8) <> "" Then
            SQL = "Delete from arcreditmemol Where transNo='" & Session("transNo") & "' " & _
                  "       and brCode = '" & Session("brcode") & "'" & _
                  "       and usercd = '" & Session("usercd") & "'" & _
                  "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup8, "'", "''") & "' order by dtadded limit 1) "
            DBase.RunSQL(SQL, CType(Session("dbName"), String))
        End If

        ' Pass over the visible grid. Each data row is validated, its discount fields are
        ' reconciled, and then the matching arcreditmemol row is rewritten. Any Exit Sub inside
        ' leaves earlier rows already updated and the discount lines removed above not rebuilt.
        For Each row As GridViewRow In gvList.Rows
            ' Header, footer and pager rows hold no line data and are skipped.
            If row.RowType = DataControlRowType.DataRow Then
                ' The item code is read from the cell text and used only in the messages below,
                ' with single quotes removed.
                Dim itemcode As String = row.Cells(1).Text
                ' Controls come in pairs. The TextBox or DropDownList holds the edited value, and
                ' the Label next to it holds the value as loaded. Comparing each pair tells
                ' whether the user changed that field.
                Dim txtDescription As TextBox = TryCast(row.Cells(0).FindControl("txtDescription"), TextBox)
                Dim lblDescription As Label = TryCast(row.Cells(0).FindControl("lblDescription"), Label)
                Dim txtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblUnitPrice As Label = TryCast(row.Cells(0).FindControl("lblUnitPrice"), Label)
                Dim txtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemQty As Label = TryCast(row.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
                Dim cboGvTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim lblTaxCode As Label = TryCast(row.Cells(0).FindControl("lblTaxCode"), Label)
                Dim cboGvUom As DropDownList = TryCast(row.Cells(0).FindControl("cboGvUom"), DropDownList)
                Dim lblUOM As Label = TryCast(row.Cells(0).FindControl("lblUOM"), Label)
                ' These three use CType rather than TryCast, so a control of another type raises
                ' an error here instead of yielding Nothing.
                Dim txtUOM As TextBox = CType(row.Cells(0).FindControl("txtUOM"), TextBox)
                Dim lblItemsPerUnit As Label = CType(row.Cells(0).FindControl("lblItemsPerUnit"), Label)
                Dim txtItemsPerUnit As TextBox = CType(row.Cells(0).FindControl("txtItemsPerUnit"), TextBox)
                Dim cboGvWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim lblWrhse As Label = TryCast(row.Cells(0).FindControl("lblWrhse"), Label)
                Dim txtDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim lblDiscount As Label = TryCast(row.Cells(0).FindControl("lblDiscount"), Label)
                Dim txtDiscountAmount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscountAmount"), TextBox)
                Dim lblDiscountAmount As Label = TryCast(row.Cells(0).FindControl("lblDiscountAmount"), Label)
                ' Reconciles discount percent and per-unit discount amount, and only when all
                ' three texts are numeric. The arithmetic below runs on the strings through
                ' implicit conversion, and the results are written back into the textboxes.
                If IsNumeric(txtDiscount.Text) And IsNumeric(txtDiscountAmount.Text) And IsNumeric(txtUnitPrice.Text) Then
                    ' A percent that differs from its loaded label wins. The amount is recomputed
                    ' from it, so a price of 200 with the percent changed to 10 sets the amount to
                    ' 20.
                    If IsNumeric(lblDiscount.Text) AndAlso CDbl(txtDiscount.Text) <> CDbl(lblDiscount.Text) Then
                        ' A changed discount percent sets the amount.
                        txtDiscountAmount.Text = txtUnitPrice.Text * (txtDiscount.Text / 100)
                    ElseIf txtDiscount.Text > 0 Then
                        ' Percent set but amount zero: the amount is derived from the percent, so
                        ' a price of 200 at 5 percent gives 10.
                        If txtDiscountAmount.Text = 0 Then
                            txtDiscountAmount.Text = txtUnitPrice.Text * (txtDiscount.Text / 100)
                        Else
                            ' Both set and the percent unchanged: the amount wins and the percent
                            ' is recomputed, so an amount of 30 on a price of 200 gives 15.
                            txtDiscount.Text = txtDiscountAmount.Text / txtUnitPrice.Text * 100
                        End If
                    Else
                        ' With no percent, a positive amount back-fills the percent, so an amount
                        ' of 20 on a price of 80 gives 25. With both at zero nothing changes.
                        If txtDiscountAmount.Text > 0 Then
                            txtDiscount.Text = txtDiscountAmount.Text / txtUnitPrice.Text * 100
                        End If
                    End If
                End If

                ' These labels are looked up through cell 15 rather than cell 0. FindControl
                ' searches the row's naming container, so it finds them either way.
                Dim lblItemGroup As Label = TryCast(row.Cells(15).FindControl("lblItemGroup"), Label)
                Dim lblInventoryUoM As Label = TryCast(row.Cells(15).FindControl("lblInventoryUoM"), Label)
                Dim lblID As Label = TryCast(row.Cells(15).FindControl("lblID"), Label)
                ' invlID is the key of this line in arcreditmemol; every UPDATE for this row is
                ' limited to it.
                Dim rowId As String = lblID.Text

                Dim txtOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)
                Dim lblOcrCode As Label = TryCast(row.Cells(0).FindControl("lblOcrCode"), Label)
                Dim lblOcrCode2 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim lblOcrCode3 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim lblOcrCode4 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim lblOcrCode5 As Label = TryCast(row.Cells(0).FindControl("lblOcrCode5"), Label)
                ' The per-line VAT-inclusive choice. Y (in any case) means prices already include
                ' VAT; any other value adds VAT on top.
                Dim cboGvVatInc As DropDownList = TryCast(row.Cells(0).FindControl("cboVATInc"), DropDownList)
                Dim lblGvVatInc As Label = TryCast(row.Cells(0).FindControl("lblVATInc"), Label)
                Dim cboGvWtax As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWtax"), DropDownList)
                Dim lblGvWtax As Label = TryCast(row.Cells(0).FindControl("lblGvWtax"), Label)
                ' Accumulates "U_alias = 'value'," pieces for user-defined line columns. It is
                ' spliced into the UPDATE before taxAmount, so its trailing comma joins the next
                ' assignment, and an empty string simply adds nothing.
                Dim updtStr As String = ""
                Dim arCol As New DataTable
                ' CustomFields returns the user-defined field definitions for the line table, one
                ' row per field. The columns dataType, validationType, aliasID and descr drive the
                ' control lookup and formatting below.
                arCol = CustomFields(g_TableNameLine)
                For Each arr0 In arCol.Rows
                    ' dataType A fields are written as quoted text. Controls are found by the
                    ' naming pattern txtU_ or cboU_ plus the aliasID.
                    If arr0("dataType") = "A" Then
                        Select Case arr0("validationType")
                            ' validationType N reads a textbox; V reads a dropdown's
                            ' SelectedValue.
                            Case "N"
                                Dim txtU_Custom As TextBox = TryCast(row.Cells(0).FindControl("txtU_" & arr0("aliasID")), TextBox)
                                If Trim(updtStr) = "" Then
                                    ' The textbox value is escaped with SqlText and trimmed. For
                                    ' an alias of Color and the text Red, this appends U_Color =
                                    ' 'Red',.
                                    updtStr = "U_" & arr0("aliasID") & " = '" & Trim(SqlText(txtU_Custom.Text)) & "',"
                                Else
                                    updtStr = updtStr & "U_" & arr0("aliasID") & " = '" & Trim(SqlText(txtU_Custom.Text)) & "',"
                                End If
                            Case "V"
                                Dim cboU_Custom As DropDownList = TryCast(row.Cells(0).FindControl("cboU_" & arr0("aliasID")), DropDownList)
                                If Trim(updtStr) = "" Then
                                    ' Dropdown values only have single quotes doubled here, not
                                    ' backslashes as SqlText would.
                                    updtStr = "U_" & arr0("aliasID") & " = '" & Trim(Replace(cboU_Custom.SelectedValue, "'", "''")) & "',"
                                Else
                                    updtStr = updtStr & "U_" & arr0("aliasID") & " = '" & Trim(Replace(cboU_Custom.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select

                    ElseIf arr0("dataType") = "N" Then
                        ' dataType N fields are numeric; their value is converted with CDbl before
                        ' being embedded, still inside quotes.
                        Select Case arr0("validationType")
                            Case "N"
                                Dim txtU_Custom As TextBox = TryCast(row.Cells(0).FindControl("txtU_" & arr0("aliasID")), TextBox)
                                ' A non-numeric entry only raises a popup and does not stop the
                                ' handler. The field is left out of updtStr, so its column keeps
                                ' its old value while the rest of the line is still updated.
                                If IsNumeric(txtU_Custom.Text) Then
                                    If Trim(updtStr) = "" Then
                                        updtStr = "U_" & arr0("aliasID") & " = '" & CDbl(txtU_Custom.Text) & "',"
                                    Else
                                        updtStr = updtStr & "U_" & arr0("aliasID") & " = '" & CDbl(txtU_Custom.Text) & "',"
                                    End If
                                Else
                                    ' Single quotes are stripped from the field description before
                                    ' it goes into the popup text.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(arr0("descr"), "'", ""), "Invalid entry")
                                End If
                            Case "V"

                                Dim cboU_Custom As DropDownList = TryCast(row.Cells(0).FindControl("cboU_" & arr0("aliasID")), DropDownList)
                                ' Same numeric rule for dropdown-backed fields. Its fragment ends
                                ' in ", " rather than ",", which is equally valid before the next
                                ' assignment.
                                If IsNumeric(cboU_Custom.SelectedValue) Then
                                    If Trim(updtStr) = "" Then
                                        updtStr = "U_" & arr0("aliasID") & " = '" & CDbl(cboU_Custom.SelectedValue) & "', "
                                    Else
                                        updtStr = updtStr & "U_" & arr0("aliasID") & " = '" & CDbl(cboU_Custom.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(arr0("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next

                ' A non-numeric quantity is tolerated only for Service documents, where it becomes
                ' 1. For any other type, processing stops at this row.
                If Not IsNumeric(txtItemQty.Text) Then
                    If cboDocType.SelectedValue = "Service" Then
                        txtItemQty.Text = 1
                    Else
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcode, "'", ""), "Invalid quantity")
                        ' Stopping here leaves rows before this one already saved and the later
                        ' rows untouched.
                        Exit Sub
                    End If
                End If

                ' EmptyS is handed to ValidateDimension; whatever text it holds after the call is
                ' what the popup below shows.
                Dim EmptyS As String = ""

                ' A failed dimension check for this row stops the whole handler with that message.
                If Not ValidateDimension(row, gvList, EmptyS) Then
                    ShowPopupMessage(EmptyS, "No Entry")
                    Exit Sub
                End If

                ' Only lines with a quantity above zero are processed. Zero or negative quantities
                ' are skipped silently and keep their stored values.
                If CDbl(txtItemQty.Text) > 0 Then
                    ' A row with a positive BOM ID and class FG is treated as a BOM header: it is
                    ' saved and its raw-material lines are rescaled. Every other row goes to the
                    ' Else branch.
                    If CDbl(lblBomID.Text) > 0 And UCase(lblBomClass.Text) = "FG" Then
                        ' Quantity is already known to be numeric at this point, because the CDbl
                        ' above would have failed otherwise.
                        If Not IsNumeric(txtItemQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        If Not IsNumeric(txtUnitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemcode, "'", ""), "Invalid unit price")
                            Exit Sub
                        ElseIf CDbl(txtUnitPrice.Text) = 0 Then
                            ShowPopupMessage("You have entered zero in the Unit Price for item code " & Replace(itemcode, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                        ' Discount percent and amount must both be numeric before any arithmetic,
                        ' because both are converted with CDbl further down.
                        If Not IsNumeric(txtDiscount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemcode, "'", ""), "Invalid Discount %")
                            Exit Sub
                        End If
                        If Not IsNumeric(txtDiscountAmount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount Amount for item code " & Replace(itemcode, "'", ""), "Invalid Discount Amount")
                            Exit Sub
                        End If
                        ' Detects any edit against the loaded labels. The final term
                        ' CDbl(txtItemQty.Text) > 0 is always true here because of the gate above,
                        ' so every FG header that reaches this point is rewritten.
                        If txtItemQty.Text <> lblItemQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text _
                        Or txtDiscount.Text <> lblDiscount.Text Or cboGvTaxCode.SelectedValue <> lblTaxCode.Text _
                        Or cboGvUom.SelectedValue <> lblUOM.Text _
                        Or txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text _
                        Or txtOcrCode3.Text <> lblOcrCode3.Text _
                        Or txtOcrCode4.Text <> lblOcrCode4.Text _
                        Or txtOcrCode5.Text <> lblOcrCode5.Text _
                        Or Trim(txtDescription.Text) <> Trim(lblDescription.Text) _
                        Or cboGvWarehouse.SelectedValue <> lblWrhse.Text Or CDbl(txtItemQty.Text) > 0 Then
                            If Not IsNumeric(txtItemQty.Text) Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcode, "'", ""), "Invalid quantity")
                                Exit Sub
                            End If
                            If Not IsNumeric(txtUnitPrice.Text) Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemcode, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If
                            If Not IsNumeric(txtDiscount.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemcode, "'", ""), "Invalid Discount %")
                                Exit Sub
                            End If
                            If Not IsNumeric(txtDiscountAmount.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount Amount % for item code " & Replace(itemcode, "'", ""), "Invalid Discount Amount")
                                Exit Sub
                            End If
                            ' For non-PHP currencies the exchange rate is forced to a usable
                            ' number. Non-numeric text or zero becomes 1, so the CDbl calls and
                            ' the foreign-total multiplication below cannot divide or fail on it.
                            Dim vLineTotalLocal As Double = 0
                            If cboCurrency.SelectedValue = "PHP" Then
                                vLineTotalLocal = txtUnitPrice.Text
                            Else
                                If Not IsNumeric(txtExchangeRate.Text) Then
                                    txtExchangeRate.Text = "1"
                                End If
                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                vLineTotalLocal = CDbl(txtUnitPrice.Text) * CDbl(txtExchangeRate.Text)

                            End If
                            ' vtax ends up in the ItemsPerUnit column; it stays 1 for Service
                            ' documents.
                            Dim vtax As Double = 1
                            Dim vUoMCode As String = ""
                            Dim vInventoryUom As String = ""
                            Dim vDiscount As Double = 0
                            Dim vDiscountAmount As Double = 0
                            Dim taxCodeRef As String = ""
                            Dim lineTaxType As String = ""
                            Dim lineTaxRate As Double = 0
                            Dim taxVatAmount As Double = 0
                            Dim currencyLocal As String = "PHP"
                            Dim linetotallocal As Double = 0
                            Dim linetotalForeign As Double = 0
                            Dim wTaxCode As String = ""
                            Dim wTaxAmount As Double = 0
                            Dim dt As New DataTable
                            ' Looks up the line's tax code in TaxGroup and, in the same row, the
                            ' customer's withholding tax code. With no matching tax group the
                            ' query returns no row, so both stay empty.
                            SQL = "select  ifnull(t.name,'') as taxName, " & _
                                  "         ifnull((SELECT wTCode from customer where code='" & SqlText(txtCustomerCode.Text) & "'),'') as wTCode, " & _
                                  "         ifnull(t.rate,'0') as rate " & _
                                  "From TaxGroup t where t.code = '" & Replace(Trim(cboGvTaxCode.SelectedValue), "'", "''") & "' "
                            dt = DBase.GetSQLQuery(SQL, CType(Session("dbName"), String))
                            ' At most one row is expected. Each row sets the tax code, its rate
                            ' and the customer's withholding code, and also copies the rate into
                            ' Session("taxrate").
                            For Each dr In dt.Rows
                                taxCodeRef = cboGvTaxCode.SelectedValue
                                lineTaxRate = dr("rate")
                                wTaxCode = dr("wTCode")
                                Session("taxrate") = lineTaxRate
                            Next

                            ' An empty tax reference means the code did not match a tax group, so
                            ' the line is exempt (E) and gets no VAT. Otherwise it is L, and VAT
                            ' applies when the rate is above 0.
                            If Trim(taxCodeRef) = "" Then
                                lineTaxType = "E"
                            Else
                                lineTaxType = "L"
                            End If

                            ' Service lines carry no unit of measure, and their ItemsPerUnit is
                            ' always written as 1.
                            If cboDocType.SelectedValue = "Service" Then
                                vUoMCode = ""
                                vInventoryUom = ""
                                vtax = 1
                            Else
                                ' A UoM label of -1 marks a free-typed unit taken from txtUOM.
                                ' Otherwise the unit code is the dropdown value up to the first
                                ' "<"; a value of PC<1 gives PC.
                                If lblUOM.Text = "-1" Then
                                    vUoMCode = Trim(txtUOM.Text)
                                Else
                                    Dim lup() As String = cboGvUom.SelectedValue.Split("<"c)
                                    vUoMCode = lup(0)
                                End If
                                vInventoryUom = lblInventoryUoM.Text
                                ' ItemsPerUnit comes from its textbox without a numeric check in
                                ' this branch, so a non-numeric value raises a conversion error
                                ' here.
                                vtax = CDbl(txtItemsPerUnit.Text)
                            End If
                            ' Percent takes priority over amount. Price 100, quantity 3 and 10
                            ' percent give a discount of 30, and the amount field is then ignored
                            ' even if it is set.
                            If CDbl(txtDiscount.Text) > 0 And txtDiscount.Text <> "" Then
                                vDiscount = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) * (CDbl(txtDiscount.Text) / 100)
                            ElseIf CDbl(txtDiscountAmount.Text) > 0 And txtDiscountAmount.Text <> "" Then
                                vDiscountAmount = CDbl(txtItemQty.Text) * CDbl(txtDiscountAmount.Text)
                            End If
                            ' Only one of the two is ever non-zero, so this sum is simply the
                            ' line's total discount.
                            vDiscount = vDiscount + vDiscountAmount
                            ' VAT is computed on price times quantity less the discount. For
                            ' VAT-inclusive lines it is the part above the net value; for
                            ' exclusive lines it is added at the rate.
                            If lineTaxRate > 0 And lineTaxType = "L" Then
                                If UCase(cboGvVatInc.SelectedValue) = "Y" Then
                                    ' Inclusive VAT is total minus total/(1 + rate/100); 112 at 12
                                    ' percent gives 112 - 100 = 12.
                                    taxVatAmount = (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - vDiscount - (((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - vDiscount) / (1 + lineTaxRate / 100))
                                Else
                                    ' Exclusive VAT is the net times the rate, so 100 at 12
                                    ' percent gives 12.
                                    taxVatAmount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - vDiscount) * (lineTaxRate / 100)
                                End If
                            Else
                                taxVatAmount = 0
                            End If

                            ' Withholding applies only when the line's Wtax choice is Y, using the
                            ' customer's withholding code found above.
                            If cboGvWtax.SelectedValue = "Y" Then
                                Dim taxWd As New DataTable
                                ' Takes the withholding rate in effect now: the latest row whose
                                ' effective date is before the current time. The code is embedded
                                ' without escaping.
                                SQL = "Select Rate, " & _
                                      "       category, " & _
                                      "       BaseType " & _
                                      "FRom withholdingtax " & _
                                      "Where wtcode = '" & wTaxCode & "' " & _
                                      "   and effecDate < now() " & _
                                      "Order by effecdate desc Limit 1"
                                taxWd = DBase.GetSQLQuery(SQL, CType(Session("dbName"), String))
                                ' With no matching row the loop body never runs, so the
                                ' withholding amount stays 0.
                                For Each dr In taxWd.Rows
                                    ' Base type N withholds on the amount excluding VAT. On a
                                    ' VAT-inclusive 112 with 12 VAT at 2 percent, that is (112 -
                                    ' 12) * 0.02 = 2.
                                    If Trim(dr("BaseType")) = "N" Then  'Net
                                        If UCase(cboGvVatInc.SelectedValue) = "Y" Then
                                            wTaxAmount = (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - vDiscount - taxVatAmount) * (CDbl(dr("rate")) / 100)
                                        Else
                                            wTaxAmount = (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - vDiscount) * (CDbl(dr("rate")) / 100)
                                        End If
                                    Else
                                        If UCase(cboGvVatInc.SelectedValue) = "Y" Then
                                            wTaxAmount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - vDiscount)) * (CDbl(dr("rate")) / 100)
                                        Else
                                            wTaxAmount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - vDiscount) + taxVatAmount) * (CDbl(dr("rate")) / 100)
                                        End If
                                    End If

                                    If Trim(dr("category")) = "I" Then  'Inclusive
                                        wTaxAmount = wTaxAmount
                                    Else
                                        wTaxAmount = wTaxAmount
                                    End If
                                Next
                            Else
                                wTaxAmount = 0
                            End If

                            ' The stored line total always includes VAT. Inclusive prices already
                            ' contain it, and exclusive ones get it added, so 100 exclusive at 12
                            ' percent stores 112.
                            If UCase(cboGvVatInc.SelectedValue) = "Y" Then
                                linetotallocal = (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - vDiscount
                            Else
                                linetotallocal = (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - vDiscount + taxVatAmount
                            End If
                            ' The foreign total is the local total times the exchange rate text,
                            ' converted implicitly; a rate of 1 gives the same figure.
                            linetotalForeign = linetotallocal * txtExchangeRate.Text

                            ' Rewrites the whole line in one UPDATE keyed on invlID. currencyCode
                            ' is always PHP, while lineCurrency takes the header currency, and the
                            ' custom-field pieces in updtStr sit just before taxAmount. Numbers
                            ' are embedded as text and rendered by the server's current culture.
                            SQL = "Update arcreditmemol set  " & _
                                  " itemnm = '" & SqlText(Trim(txtDescription.Text)) & "', " & _
                                  " unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                                  " currencyCode  = '" & currencyLocal & "', " & _
                                  " exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  " qty = '" & CDbl(txtItemQty.Text) & "', " & _
                                  " wrhse = '" & SqlText(cboGvWarehouse.SelectedValue) & "', " & _
                                  " UoMCode = '" & SqlText(vUoMCode) & "', " & _
                                  " discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                  " discountamount = '" & CDbl(txtDiscountAmount.Text) & "', " & _
                                  " inventoryUOM = '" & SqlText(vInventoryUom) & "', " & _
                                  " ItemsPerUnit = '" & vtax & "', " & _
                                  " taxCode = '" & SqlText(taxCodeRef) & "', " & _
                                  updtStr & _
                                  " taxAmount = '" & taxVatAmount & "', " & _
                                  " lineTotalLocal = '" & linetotallocal & "', " & _
                                  " lineCurrency = '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                                  " lineTotalForeign = '" & linetotalForeign & "', " & _
                                  " Wtax = '" & SqlText(cboGvWtax.SelectedValue) & "', " & _
                                  " WtaxAmount = '" & wTaxAmount & "', " & _
                                  " vatinc = '" & SqlText(cboGvVatInc.SelectedValue) & "', " & _
                                  " ocrCode = '" & Trim(SqlText(txtOcrCode.Text)) & "', " & _
                                  "  ocrCode2 = '" & Trim(SqlText(txtOcrCode2.Text)) & "', " & _
                                  "  ocrCode3 = '" & Trim(SqlText(txtOcrCode3.Text)) & "', " & _
                                  "  ocrCode4 = '" & Trim(SqlText(txtOcrCode4.Text)) & "', " & _
                                  "  ocrCode5 = '" & Trim(SqlText(txtOcrCode5.Text)) & "' " & _
                                  " where invlID = '" & SqlText(rowId) & "' "
                            ' Saves the FG header before its raw materials are rescaled, though
                            ' the rescale reads only the bomrawmaterials quantities.
                            DBase.RunSQL(SQL, CType(Session("dbName"), String))

                            ' Rescales every RM line of this BOM in the current transaction to the
                            ' header quantity times the per-unit quantity in bomrawmaterials. A
                            ' header quantity of 3 with a component quantity of 2 gives 6. Only
                            ' quantity is touched, so the prices and totals of RM lines stay as
                            ' they were.
                            SQL = "Update arcreditmemol ln " & _
                                  "JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode  " & _
                                  "set   ln.qty = (" & CDbl(txtItemQty.Text) & " * b.qty) " & _
                                  "where ln.transno='" & Session("transNo") & "' " & _
                                  "       and ln.brcode='" & Session("brcode") & "' " & _
                                  "       and ln.usercd='" & Session("usercd") & "' " & _
                                  "       and ln.bomID='" & SqlText(lblBomID.Text) & "' " & _
                                  "       and ln.bomClass='RM' "
                            DBase.RunSQL(SQL, CType(Session("dbName"), String))


                        End If
                    Else

                        ' Non-BOM lines and BOM rows that are not FG headers. As above, the final
                        ' quantity term makes the condition true for every row that reaches it, so
                        ' each is rewritten.
                        If txtItemQty.Text <> lblItemQty.Text Or txtUnitPrice.Text <> lblUnitPrice.Text _
                        Or txtDiscount.Text <> lblDiscount.Text Or cboGvTaxCode.SelectedValue <> lblTaxCode.Text _
                        Or cboGvWarehouse.SelectedValue <> lblWrhse.Text _
                        Or cboGvUom.SelectedValue <> lblUOM.Text _
                        Or txtOcrCode.Text <> lblOcrCode.Text Or txtOcrCode2.Text <> lblOcrCode2.Text _
                        Or txtOcrCode3.Text <> lblOcrCode3.Text _
                        Or txtOcrCode4.Text <> lblOcrCode4.Text _
                        Or txtOcrCode5.Text <> lblOcrCode5.Text _
                        Or Trim(txtDescription.Text) <> Trim(lblDescription.Text) _
                        Or CDbl(txtItemQty.Text) > 0 Then
                            ' For Service documents a non-numeric ItemsPerUnit is replaced with 0,
                            ' so the check below passes. The stored ItemsPerUnit for Service is
                            ' still 1.
                            If UCase(cboDocType.SelectedValue) = "SERVICE" Then
                                If Not IsNumeric(txtItemsPerUnit.Text) Then
                                    txtItemsPerUnit.Text = 0
                                End If
                            End If
                            If Not IsNumeric(txtItemQty.Text) Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcode, "'", ""), "Invalid quantity")
                                Exit Sub
                            End If
                            ' Unlike the FG branch, this branch checks ItemsPerUnit before
                            ' converting it with CDbl further down.
                            If Not IsNumeric(txtItemsPerUnit.Text) Then
                                ShowPopupMessage("You have entered an invalid Items per Unit for item code " & Replace(itemcode, "'", ""), "Invalid Items per Unit")
                                Exit Sub
                            End If
                            ' Unit price only has to be numeric here; zero is allowed, unlike for
                            ' FG headers.
                            If Not IsNumeric(txtUnitPrice.Text) Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemcode, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If
                            If Not IsNumeric(txtDiscount.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemcode, "'", ""), "Invalid Discount %")
                                Exit Sub
                            End If
                            If Not IsNumeric(txtDiscountAmount.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount Amount % for item code " & Replace(itemcode, "'", ""), "Invalid Discount Amount")
                                Exit Sub
                            End If
                            Dim vLineTotalLocal As Double = 0
                            If cboCurrency.SelectedValue = "PHP" Then
                                vLineTotalLocal = txtUnitPrice.Text
                            Else
                                ' The same exchange-rate fallback as the FG branch: non-numeric
                                ' text or zero becomes 1 for non-PHP currencies.
                                If Not IsNumeric(txtExchangeRate.Text) Then
                                    txtExchangeRate.Text = "1"
                                End If
                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                vLineTotalLocal = CDbl(txtUnitPrice.Text) * CDbl(txtExchangeRate.Text)

                            End If
                            Dim vtax As Double = 1
                            Dim vUoMCode As String = ""
                            Dim vInventoryUom As String = ""
                            Dim vDiscount As Double = 0
                            Dim vDiscountAmount As Double = 0
                            Dim taxCodeRef As String = ""
                            Dim lineTaxType As String = ""
                            Dim lineTaxRate As Double = 0
                            Dim taxVatAmount As Double = 0
                            Dim currencyLocal As String = "PHP"
                            Dim linetotallocal As Double = 0
                            Dim linetotalForeign As Double = 0
                            Dim wTaxCode As String = ""
                            Dim wTaxAmount As Double = 0
                            Dim dt As New DataTable
                            ' The same tax lookup as the FG branch: the tax group's rate for the
                            ' chosen code, plus the customer's withholding code.
                            SQL = "select  ifnull(t.name,'') as taxName, " & _
                                  "         ifnull((SELECT wTCode from customer where code='" & SqlText(txtCustomerCode.Text) & "'),'') as wTCode, " & _
                                  "         ifnull(t.rate,'0') as rate " & _
                                  "From TaxGroup t where t.code = '" & Replace(Trim(cboGvTaxCode.SelectedValue), "'", "''") & "' "
                            dt = DBase.GetSQLQuery(SQL, CType(Session("dbName"), String))
                            For Each dr In dt.Rows
                                taxCodeRef = cboGvTaxCode.SelectedValue
                                lineTaxRate = dr("rate")
                                wTaxCode = dr("wTCode")
                                Session("taxrate") = lineTaxRate
                            Next

                            ' The exempt or taxable decision here matches the FG branch: an
                            ' unknown tax code means no VAT.
                            If Trim(taxCodeRef) = "" Then
                                lineTaxType = "E"
                            Else
                                lineTaxType = "L"
                            End If

                            If cboDocType.SelectedValue = "Service" Then
                                vUoMCode = ""
                                vInventoryUom = ""
                                vtax = 1
                            Else
                                ' The unit of measure is resolved as in the FG branch: -1 means
                                ' the free-typed unit, otherwise the dropdown value before "<".
                                If lblUOM.Text = "-1" Then
                                    vUoMCode = Trim(txtUOM.Text)
                                Else
                                    Dim lup() As String = cboGvUom.SelectedValue.Split("<"c)
                                    vUoMCode = lup(0)
                                End If
                                vInventoryUom = lblInventoryUoM.Text
                                vtax = CDbl(txtItemsPerUnit.Text)
                            End If
                            ' Percent beats amount here too. Price 50, quantity 4 and 20 percent
                            ' give 40; with an amount of 2 instead, quantity 4 gives 8.
                            If CDbl(txtDiscount.Text) > 0 And txtDiscount.Text <> "" Then
                                vDiscount = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) * (CDbl(txtDiscount.Text) / 100)
                            ElseIf CDbl(txtDiscountAmount.Text) > 0 And txtDiscountAmount.Text <> "" Then
                                vDiscountAmount = CDbl(txtItemQty.Text) * CDbl(txtDiscountAmount.Text)
                            End If
                            vDiscount = vDiscount + vDiscountAmount
                            ' VAT is computed the same way as in the FG branch. Price 224,
                            ' quantity 1, inclusive at 12 percent gives 224 - 200 = 24.
                            If lineTaxRate > 0 And lineTaxType = "L" Then
                                If UCase(cboGvVatInc.SelectedValue) = "Y" Then
                                    taxVatAmount = (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - vDiscount - (((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - vDiscount) / (1 + lineTaxRate / 100))
                                Else
                                    taxVatAmount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - vDiscount) * (lineTaxRate / 100)
                                End If
                            Else
                                taxVatAmount = 0
                            End If
                            ' The withholding lookup and formulas match the FG branch. Without a
                            ' current withholding row the amount remains 0.
                            If cboGvWtax.SelectedValue = "Y" Then
                                Dim taxWd As New DataTable
                                SQL = "Select Rate, " & _
                                      "       category, " & _
                                      "       BaseType " & _
                                      "FRom withholdingtax " & _
                                      "Where wtcode = '" & wTaxCode & "' " & _
                                      "   and effecDate < now() " & _
                                      "Order by effecdate desc Limit 1"
                                taxWd = DBase.GetSQLQuery(SQL, CType(Session("dbName"), String))
                                For Each dr In taxWd.Rows
                                    If Trim(dr("BaseType")) = "N" Then  'Net
                                        If UCase(cboGvVatInc.SelectedValue) = "Y" Then
                                            wTaxAmount = (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - vDiscount - taxVatAmount) * (CDbl(dr("rate")) / 100)
                                        Else
                                            wTaxAmount = (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - vDiscount) * (CDbl(dr("rate")) / 100)
                                        End If

                                    Else
                                        If UCase(cboGvVatInc.SelectedValue) = "Y" Then
                                            ' For a non-N base on an inclusive line, withholding
                                            ' uses price times quantity less discount, which
                                            ' already contains the VAT.
                                            wTaxAmount = (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - vDiscount) * (CDbl(dr("rate")) / 100)
                                        Else
                                            wTaxAmount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - vDiscount + taxVatAmount) * (CDbl(dr("rate")) / 100)
                                        End If
                                    End If
                                    If Trim(dr("category")) = "I" Then  'Inclusive
                                        wTaxAmount = wTaxAmount
                                    Else
                                        wTaxAmount = wTaxAmount
                                    End If
                                Next
                            Else
                                wTaxAmount = 0
                            End If

                            ' The line total again always includes VAT: 200 exclusive at 12
                            ' percent is stored as 224, and 224 inclusive stays 224.
                            If UCase(cboGvVatInc.SelectedValue) = "Y" Then
                                linetotallocal = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - vDiscount)
                            Else
                                linetotallocal = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - vDiscount + taxVatAmount)
                            End If
                            linetotalForeign = linetotallocal * txtExchangeRate.Text

                            ' The same single-row UPDATE as the FG branch, keyed on this row's
                            ' invlID. There is no raw-material step after it because these lines
                            ' are not BOM headers.
                            SQL = "Update arcreditmemol set  " & _
                                  " itemnm = '" & SqlText(Trim(txtDescription.Text)) & "', " & _
                                  " unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                                  " currencyCode  = '" & currencyLocal & "', " & _
                                  " exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                  " qty = '" & CDbl(txtItemQty.Text) & "', " & _
                                  " wrhse = '" & SqlText(cboGvWarehouse.SelectedValue) & "', " & _
                                  " UoMCode = '" & SqlText(vUoMCode) & "', " & _
                                  " discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                  " discountamount = '" & CDbl(txtDiscountAmount.Text) & "', " & _
                                  " inventoryUOM = '" & SqlText(vInventoryUom) & "', " & _
                                  " ItemsPerUnit = '" & vtax & "', " & _
                                  " taxCode = '" & SqlText(taxCodeRef) & "', " & _
                                  updtStr & _
                                  " taxAmount = '" & taxVatAmount & "', " & _
                                  " lineTotalLocal = '" & linetotallocal & "', " & _
                                  " lineCurrency = '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                                  " lineTotalForeign = '" & linetotalForeign & "', " & _
                                  " Wtax = '" & SqlText(cboGvWtax.SelectedValue) & "', " & _
                                  " WtaxAmount = '" & wTaxAmount & "', " & _
                                  " vatinc = '" & SqlText(cboGvVatInc.SelectedValue) & "', " & _
                                  " ocrCode = '" & Trim(SqlText(txtOcrCode.Text)) & "', " & _
                                  "  ocrCode2 = '" & Trim(SqlText(txtOcrCode2.Text)) & "', " & _
                                  "  ocrCode3 = '" & Trim(SqlText(txtOcrCode3.Text)) & "', " & _
                                  "  ocrCode4 = '" & Trim(SqlText(txtOcrCode4.Text)) & "', " & _
                                  "  ocrCode5 = '" & Trim(SqlText(txtOcrCode5.Text)) & "' " & _
                                  " where invlID = '" & SqlText(rowId) & "' "
                            DBase.RunSQL(SQL, CType(Session("dbName"), String))
                        End If

                    End If

                End If
            End If
        Next


        'ADDING ADDITIONAL ITEMS WHEN applyChanges
        If cboDocType.SelectedValue = "Item" Then
            ' The discount lines are rebuilt only for Item documents; Service documents keep none
            ' after the deletes above. Lines are re-read from the database rather than from the
            ' grid, so they carry the values just saved.
            Dim dt4 As New DataTable
            ' An empty transaction number means an unsaved draft. Its lines are found by an empty
            ' transno with empty status for this branch and user; a saved transaction is found by
            ' its number alone.
            If Session("transNo") = "" Then
                ' Returns standalone lines (bomID 0 or null) and FG BOM headers, but no RM
                ' components. Sorting by the three OCR codes makes lines of the same group
                ' adjacent, which the grouping below depends on. Prices and exchange rates come
                ' back formatted to two decimals.
                SQL = "select p.serNo, " & _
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
                      "       p.ocrCode3 From arcreditmemol p Left Join Item I on p.itemcd = I.itmcode " & _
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
                ' The same column list and filter for a saved transaction, scoped only by transno.
                ' Lines of any branch or user on that number are included.
                SQL = "select p.serNo, " & _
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
                      "       p.ocrCode3 From arcreditmemol p Left Join Item I on p.itemcd = I.itmcode " & _
                      "where p.transno='" & Session("transNo") & "' " & _
                      "       and ( " & _
                      "                (ifnull(p.bomID,'0') = 0) " & _
                      "                or " & _
                      "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                      "           ) " & _
                      "Order by p.ocrCode, p.ocrCode2, p.ocrCode3 "
            End If

            ' The discount lines deleted at the start are already gone, so they are not read back
            ' here.
            dt4 = DBase.GetSQLQuery(SQL, CType(Session("dbName"), String))

            ' Holds the three OCR codes of the group being accumulated. A change in any of them
            ' flushes the slot totals as discount lines tagged with the previous group's codes.
            Dim ocrK1 As String = ""
            Dim ocrK2 As String = ""
            Dim ocrK3 As String = ""
            ' One pass that detects group boundaries first and then adds the current line's
            ' discounts to the slot totals. A line's discount therefore always lands in the group
            ' whose codes it carries.
            For Each dr4 In dt4.Rows
                ' uprice is the two-decimal formatted price from the query, converted back to
                ' Double here.
                Dim ldisprice As Double = dr4("uprice")
                Dim lunitprice As Double = dr4("uprice")
                Dim litemqty As Double = dr4("qty")
                Dim ldiscountamt As Double = 0
                Dim loritotaldisc As Double = 0
                ' loritotaldisc is the line's gross, price times quantity, and is the base for
                ' GROSS percentages. ldisprice starts at the same figure and shrinks with each
                ' percentage applied, which makes it the NET base.
                loritotaldisc = lunitprice * litemqty
                ldisprice = loritotaldisc
                ' While the key is blank, this branch takes the current line's codes without
                ' inserting. Because of the sort, lines with all codes blank come first, and their
                ' discounts carry into the first non-blank group.
                If Trim(ocrK1) = "" And Trim(ocrK2) = "" And Trim(ocrK3) = "" Then
                    ocrK1 = dr4("ocrCode")
                    ocrK2 = dr4("ocrCode2")
                    ocrK3 = dr4("ocrCode3")
                ElseIf Trim(ocrK1) <> Trim(dr4("ocrCode")) Or Trim(ocrK2) <> Trim(dr4("ocrCode2")) _
                    Or Trim(ocrK3) <> Trim(dr4("ocrCode3")) Then
                    ' A change of group flushes one discount line per non-blank slot, each priced
                    ' at that slot's running total and tagged with the old group's codes. A slot
                    ' inserts even when its total is 0.
                    If Trim(BPGroup1) <> "" Then
                        ' INSERT ... SELECT from ITEM picks the oldest item with the slot's name,
                        ' so no line is inserted when no item has that name. The line takes serno
                        ' and itemcd from the item code, the name from the slot, unitprice from
                        ' the slot total, ItemsPerUnit 1, qty -1, bomID 0, class FG, the header
                        ' warehouse and currency, and line totals equal to the negated slot total.
                        SQL = "Insert Into arcreditmemol ( " & _
                              "    transno, " & _
                              "    brcode, " & _
                              "    usercd, " & _
                              "    serno, " & _
                              "    itemcd, " & _
                              "    itemnm, " & _
                              "    unitprice, " & _
                              "    itemsperunit, " & _
                              "    qty, " & _
                              "    UoMCode, " & _
                              "    lnstatus, " & _
                              "    wrhse, " & _
                              "    dtAdded, " & _
                              "    bomID, " & _
                              "    bomClass, " & _
                              "    currencyCode, " & _
                              "    exchangeRate, " & _
                              "    lineTotalLocal, " & _
                              "    lineCurrency, " & _
                              "    lineTotalForeign, " & _
                              "    ocrCode, " & _
                              "    ocrCode2, " & _
                              "    ocrCode3, " & _
                              "    taxCode, taxAmount " & _
                              " ) " & _
                              "   SELECT  " & _
                              "       '" & Session("transNo") & "', " & _
                              "       '" & Session("brcode") & "', " & _
                              "       '" & Session("usercd") & "', " & _
                              "       itmcode, " & _
                              "       itmcode, " & _
                              "       '" & Replace(Trim(BPGroup1), "'", "''") & "', " & _
                              "       '" & item1rate & "', " & _
                              "       '1', " & _
                              "       '-1', " & _
                              "       '', " & _
                              "       '', " & _
                              "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                              "       now(), " & _
                              "       '0', " & _
                              "       'FG', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item1rate * -1, item1rate * -1 + item1rate * (taxRate * -1 / 100)) & "', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item1rate * -1, item1rate * -1 + item1rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & ocrK1 & "', " & _
                              "       '" & ocrK2 & "', " & _
                              "       '" & ocrK3 & "'," & _
                              "       '" & taxcode & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item1rate * (taxRate * -1 / 100)) & "' " & _
                              "   From ITEM  " & _
                              "   Where itmnme = '" & Replace(Trim(BPGroup1), "'", "''") & "' order by dtadded limit 1 " & _
                              "  "
                        ' For slot 1 with a total of 20 and an exchange rate of 1, this writes
                        ' unitprice 20, qty -1, lineTotalLocal -20 and lineTotalForeign -20.
                        DBase.RunSQL(SQL, CType(Session("dbName"), String))
                    End If
                    If Trim(BPGroup2) <> "" Then
                        ' Slot 2's line for the closing group, priced at item2rate, which collects
                        ' discount 2 and any earlier percentage whose own slot is blank.
                        SQL = "Insert Into arcreditmemol ( " & _
                              "    transno, " & _
                              "    brcode, " & _
                              "    usercd, " & _
                              "    serno, " & _
                              "    itemcd, " & _
                              "    itemnm, " & _
                              "    unitprice, " & _
                              "    itemsperunit, " & _
                              "    qty, " & _
                              "    UoMCode, " & _
                              "    lnstatus, " & _
                              "    wrhse, " & _
                              "    dtAdded, " & _
                              "    bomID, " & _
                              "    bomClass, " & _
                              "    currencyCode, " & _
                              "    exchangeRate, " & _
                              "    lineTotalLocal, " & _
                              "    lineCurrency, " & _
                              "    lineTotalForeign, " & _
                              "    ocrCode, " & _
                              "    ocrCode2, " & _
                              "    ocrCode3, " & _
                              "    taxCode, taxAmount " & _
                              " ) " & _
                              "   SELECT  " & _
                              "       '" & Session("transNo") & "', " & _
                              "       '" & Session("brcode") & "', " & _
                              "       '" & Session("usercd") & "', " & _
                              "       itmcode, " & _
                              "       itmcode, " & _
                              "       '" & Replace(Trim(BPGroup2), "'", "''") & "', " & _
                              "       '" & item2rate & "', " & _
                              "       '1', " & _
                              "       '-1', " & _
                              "       '', " & _
                              "       '', " & _
                              "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                              "       now(), " & _
                              "       '0', " & _
                              "       'FG', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item2rate * -1, item2rate * -1 + item2rate * (taxRate * -1 / 100)) & "', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item2rate * -1, item2rate * -1 + item2rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & ocrK1 & "', " & _
                              "       '" & ocrK2 & "', " & _
                              "       '" & ocrK3 & "'," & _
                              "       '" & taxcode & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item2rate * (taxRate * -1 / 100)) & "' " & _
                              "   From ITEM  " & _
                              "   Where itmnme = '" & Replace(Trim(BPGroup2), "'", "''") & "' order by dtadded limit 1 " & _
                              "  "
                        ' With an exchange rate of 50, a slot 2 total of 12 is stored with a local
                        ' total of -12 and a foreign total of -600.
                        DBase.RunSQL(SQL, CType(Session("dbName"), String))
                    End If
                    If Trim(BPGroup3) <> "" Then
                        ' Slot 3's line for the closing group, priced at item3rate and built from
                        ' the same oldest-item-by-name lookup.
                        SQL = "Insert Into arcreditmemol ( " & _
                              "    transno, " & _
                              "    brcode, " & _
                              "    usercd, " & _
                              "    serno, " & _
                              "    itemcd, " & _
                              "    itemnm, " & _
                              "    unitprice, " & _
                              "    itemsperunit, " & _
                              "    qty, " & _
                              "    UoMCode, " & _
                              "    lnstatus, " & _
                              "    wrhse, " & _
                              "    dtAdded, " & _
                              "    bomID, " & _
                              "    bomClass, " & _
                              "    currencyCode, " & _
                              "    exchangeRate, " & _
                              "    lineTotalLocal, " & _
                              "    lineCurrency, " & _
                              "    lineTotalForeign, " & _
                              "    ocrCode, " & _
                              "    ocrCode2, " & _
                              "    ocrCode3, " & _
                              "    taxCode, taxAmount " & _
                              " ) " & _
                              "   SELECT  " & _
                              "       '" & Session("transNo") & "', " & _
                              "       '" & Session("brcode") & "', " & _
                              "       '" & Session("usercd") & "', " & _
                              "       itmcode, " & _
                              "       itmcode, " & _
                              "       '" & Replace(Trim(BPGroup3), "'", "''") & "', " & _
                              "       '" & item3rate & "', " & _
                              "       '1', " & _
                              "       '-1', " & _
                              "       '', " & _
                              "       '', " & _
                              "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                              "       now(), " & _
                              "       '0', " & _
                              "       'FG', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item3rate * -1, item3rate * -1 + item3rate * (taxRate * -1 / 100)) & "', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item3rate * -1, item3rate * -1 + item3rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & ocrK1 & "', " & _
                              "       '" & ocrK2 & "', " & _
                              "       '" & ocrK3 & "'," & _
                              "       '" & taxcode & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item3rate * (taxRate * -1 / 100)) & "' " & _
                              "   From ITEM  " & _
                              "   Where itmnme = '" & Replace(Trim(BPGroup3), "'", "''") & "' order by dtadded limit 1 " & _
                              "  "
                        ' If the name in slot 3 matches no item, this inserts nothing, and the
                        ' total accumulated for it is lost when the slots reset below.
                        DBase.RunSQL(SQL, CType(Session("dbName"), String))
                    End If
                    If Trim(BPGroup4) <> "" Then
                        ' Slot 4's line for the closing group, priced at item4rate, where discount
                        ' 4 goes when slot 4 is non-blank.
                        SQL = "Insert Into arcreditmemol ( " & _
                              "    transno, " & _
                              "    brcode, " & _
                              "    usercd, " & _
                              "    serno, " & _
                              "    itemcd, " & _
                              "    itemnm, " & _
                              "    unitprice, " & _
                              "    itemsperunit, " & _
                              "    qty, " & _
                              "    UoMCode, " & _
                              "    lnstatus, " & _
                              "    wrhse, " & _
                              "    dtAdded, " & _
                              "    bomID, " & _
                              "    bomClass, " & _
                              "    currencyCode, " & _
                              "    exchangeRate, " & _
                              "    lineTotalLocal, " & _
                              "    lineCurrency, " & _
                              "    lineTotalForeign, " & _
                              "    ocrCode, " & _
                              "    ocrCode2, " & _
                              "    ocrCode3, " & _
                              "    taxCode, taxAmount " & _
                              " ) " & _
                              "   SELECT  " & _
                              "       '" & Session("transNo") & "', " & _
                              "       '" & Session("brcode") & "', " & _
                              "       '" & Session("usercd") & "', " & _
                              "       itmcode, " & _
                              "       itmcode, " & _
                              "       '" & Replace(Trim(BPGroup4), "'", "''") & "', " & _
                              "       '" & item4rate & "', " & _
                              "       '1', " & _
                              "       '-1', " & _
                              "       '', " & _
                              "       '', " & _
                              "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                              "       now(), " & _
                              "       '0', " & _
                              "       'FG', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item4rate * -1, item4rate * -1 + item4rate * (taxRate * -1 / 100)) & "', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item4rate * -1, item4rate * -1 + item4rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & ocrK1 & "', " & _
                              "       '" & ocrK2 & "', " & _
                              "       '" & ocrK3 & "'," & _
                              "       '" & taxcode & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item4rate * (taxRate * -1 / 100)) & "' " & _
                              "   From ITEM  " & _
                              "   Where itmnme = '" & Replace(Trim(BPGroup4), "'", "''") & "' order by dtadded limit 1 " & _
                              "  "
                        ' Each insert uses now() for dtAdded, so every rebuilt line carries the
                        ' time it was written.
                        DBase.RunSQL(SQL, CType(Session("dbName"), String))
                    End If
                    If Trim(BPGroup5) <> "" Then
                        ' Slot 5's line. Discounts reach slots 5 to 8 only by falling through
                        ' blank earlier slots, so this total is 0 unless some earlier slot is
                        ' blank.
                        SQL = "Insert Into arcreditmemol ( " & _
                              "    transno, " & _
                              "    brcode, " & _
                              "    usercd, " & _
                              "    serno, " & _
                              "    itemcd, " & _
                              "    itemnm, " & _
                              "    unitprice, " & _
                              "    itemsperunit, " & _
                              "    qty, " & _
                              "    UoMCode, " & _
                              "    lnstatus, " & _
                              "    wrhse, " & _
                              "    dtAdded, " & _
                              "    bomID, " & _
                              "    bomClass, " & _
                              "    currencyCode, " & _
                              "    exchangeRate, " & _
                              "    lineTotalLocal, " & _
                              "    lineCurrency, " & _
                              "    lineTotalForeign, " & _
                              "    ocrCode, " & _
                              "    ocrCode2, " & _
                              "    ocrCode3, " & _
                              "    taxCode, taxAmount " & _
                              " ) " & _
                              "   SELECT  " & _
                              "       '" & Session("transNo") & "', " & _
                              "       '" & Session("brcode") & "', " & _
                              "       '" & Session("usercd") & "', " & _
                              "       itmcode, " & _
                              "       itmcode, " & _
                              "       '" & Replace(Trim(BPGroup5), "'", "''") & "', " & _
                              "       '" & item5rate & "', " & _
                              "       '1', " & _
                              "       '-1', " & _
                              "       '', " & _
                              "       '', " & _
                              "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                              "       now(), " & _
                              "       '0', " & _
                              "       'FG', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item5rate * -1, item5rate * -1 + item5rate * (taxRate * -1 / 100)) & "', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item5rate * -1, item5rate * -1 + item5rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & ocrK1 & "', " & _
                              "       '" & ocrK2 & "', " & _
                              "       '" & ocrK3 & "'," & _
                              "       '" & taxcode & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item5rate * (taxRate * -1 / 100)) & "' " & _
                              "   From ITEM  " & _
                              "   Where itmnme = '" & Replace(Trim(BPGroup5), "'", "''") & "' order by dtadded limit 1 " & _
                              "  "
                        ' A slot 5 total of 0 still gives a line with unitprice 0, qty -1 and zero
                        ' totals whenever BPGroup5 is non-blank.
                        DBase.RunSQL(SQL, CType(Session("dbName"), String))
                    End If
                    If Trim(BPGroup6) <> "" Then
                        ' Slot 6's line for the closing group, priced at item6rate.
                        SQL = "Insert Into arcreditmemol ( " & _
                              "    transno, " & _
                              "    brcode, " & _
                              "    usercd, " & _
                              "    serno, " & _
                              "    itemcd, " & _
                              "    itemnm, " & _
                              "    unitprice, " & _
                              "    itemsperunit, " & _
                              "    qty, " & _
                              "    UoMCode, " & _
                              "    lnstatus, " & _
                              "    wrhse, " & _
                              "    dtAdded, " & _
                              "    bomID, " & _
                              "    bomClass, " & _
                              "    currencyCode, " & _
                              "    exchangeRate, " & _
                              "    lineTotalLocal, " & _
                              "    lineCurrency, " & _
                              "    lineTotalForeign, " & _
                              "    ocrCode, " & _
                              "    ocrCode2, " & _
                              "    ocrCode3, " & _
                              "    taxCode, taxAmount " & _
                              " ) " & _
                              "   SELECT  " & _
                              "       '" & Session("transNo") & "', " & _
                              "       '" & Session("brcode") & "', " & _
                              "       '" & Session("usercd") & "', " & _
                              "       itmcode, " & _
                              "       itmcode, " & _
                              "       '" & Replace(Trim(BPGroup6), "'", "''") & "', " & _
                              "       '" & item6rate & "', " & _
                              "       '1', " & _
                              "       '-1', " & _
                              "       '', " & _
                              "       '', " & _
                              "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                              "       now(), " & _
                              "       '0', " & _
                              "       'FG', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item6rate * -1, item6rate * -1 + item6rate * (taxRate * -1 / 100)) & "', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item6rate * -1, item6rate * -1 + item6rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & ocrK1 & "', " & _
                              "       '" & ocrK2 & "', " & _
                              "       '" & ocrK3 & "'," & _
                              "       '" & taxcode & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item6rate * (taxRate * -1 / 100)) & "' " & _
                              "   From ITEM  " & _
                              "   Where itmnme = '" & Replace(Trim(BPGroup6), "'", "''") & "' order by dtadded limit 1 " & _
                              "  "
                        ' The warehouse comes from the header combo, not from the lines being
                        ' discounted.
                        DBase.RunSQL(SQL, CType(Session("dbName"), String))
                    End If
                    If Trim(BPGroup7) <> "" Then
                        ' Slot 7's line for the closing group, priced at item7rate.
                        SQL = "Insert Into arcreditmemol ( " & _
                              "    transno, " & _
                              "    brcode, " & _
                              "    usercd, " & _
                              "    serno, " & _
                              "    itemcd, " & _
                              "    itemnm, " & _
                              "    unitprice, " & _
                              "    itemsperunit, " & _
                              "    qty, " & _
                              "    UoMCode, " & _
                              "    lnstatus, " & _
                              "    wrhse, " & _
                              "    dtAdded, " & _
                              "    bomID, " & _
                              "    bomClass, " & _
                              "    currencyCode, " & _
                              "    exchangeRate, " & _
                              "    lineTotalLocal, " & _
                              "    lineCurrency, " & _
                              "    lineTotalForeign, " & _
                              "    ocrCode, " & _
                              "    ocrCode2, " & _
                              "    ocrCode3, " & _
                              "    taxCode, taxAmount " & _
                              " ) " & _
                              "   SELECT  " & _
                              "       '" & Session("transNo") & "', " & _
                              "       '" & Session("brcode") & "', " & _
                              "       '" & Session("usercd") & "', " & _
                              "       itmcode, " & _
                              "       itmcode, " & _
                              "       '" & Replace(Trim(BPGroup7), "'", "''") & "', " & _
                              "       '" & item7rate & "', " & _
                              "       '1', " & _
                              "       '-1', " & _
                              "       '', " & _
                              "       '', " & _
                              "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                              "       now(), " & _
                              "       '0', " & _
                              "       'FG', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item7rate * -1, item7rate * -1 + item7rate * (taxRate * -1 / 100)) & "', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item7rate * -1, item7rate * -1 + item7rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & ocrK1 & "', " & _
                              "       '" & ocrK2 & "', " & _
                              "       '" & ocrK3 & "'," & _
                              "       '" & taxcode & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item7rate * (taxRate * -1 / 100)) & "' " & _
                              "   From ITEM  " & _
                              "   Where itmnme = '" & Replace(Trim(BPGroup7), "'", "''") & "' order by dtadded limit 1 " & _
                              "  "
                        ' The OCR codes written are those of the group just finished, because
                        ' ocrK1-3 change only after all eight inserts.
                        DBase.RunSQL(SQL, CType(Session("dbName"), String))
                    End If
                    If Trim(BPGroup8) <> "" Then
                        ' Slot 8's line for the closing group, priced at item8rate, the last
                        ' fallback slot for every percentage.
                        SQL = "Insert Into arcreditmemol ( " & _
                              "    transno, " & _
                              "    brcode, " & _
                              "    usercd, " & _
                              "    serno, " & _
                              "    itemcd, " & _
                              "    itemnm, " & _
                              "    unitprice, " & _
                              "    itemsperunit, " & _
                              "    qty, " & _
                              "    UoMCode, " & _
                              "    lnstatus, " & _
                              "    wrhse, " & _
                              "    dtAdded, " & _
                              "    bomID, " & _
                              "    bomClass, " & _
                              "    currencyCode, " & _
                              "    exchangeRate, " & _
                              "    lineTotalLocal, " & _
                              "    lineCurrency, " & _
                              "    lineTotalForeign, " & _
                              "    ocrCode, " & _
                              "    ocrCode2, " & _
                              "    ocrCode3, " & _
                              "    taxCode, taxAmount " & _
                              " ) " & _
                              "   SELECT  " & _
                              "       '" & Session("transNo") & "', " & _
                              "       '" & Session("brcode") & "', " & _
                              "       '" & Session("usercd") & "', " & _
                              "       itmcode, " & _
                              "       itmcode, " & _
                              "       '" & Replace(Trim(BPGroup8), "'", "''") & "', " & _
                              "       '" & item8rate & "', " & _
                              "       '1', " & _
                              "       '-1', " & _
                              "       '', " & _
                              "       '', " & _
                              "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                              "       now(), " & _
                              "       '0', " & _
                              "       'FG', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item8rate * -1, item8rate * -1 + item8rate * (taxRate * -1 / 100)) & "', " & _
                              "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", item8rate * -1, item8rate * -1 + item8rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                              "       '" & ocrK1 & "', " & _
                              "       '" & ocrK2 & "', " & _
                              "       '" & ocrK3 & "'," & _
                              "       '" & taxcode & "', " & _
                              "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item8rate * (taxRate * -1 / 100)) & "' " & _
                              "   From ITEM  " & _
                              "   Where itmnme = '" & Replace(Trim(BPGroup8), "'", "''") & "' order by dtadded limit 1 " & _
                              "  "
                        ' The last of the flush inserts; the slot totals and OCR key are reset
                        ' only after all eight have run.
                        DBase.RunSQL(SQL, CType(Session("dbName"), String))
                    End If

                    ' The totals restart at zero, so the group now opening does not include
                    ' discounts already written for the previous one.
                    item1rate = 0
                    item2rate = 0
                    item3rate = 0
                    item4rate = 0
                    item5rate = 0
                    item6rate = 0
                    item7rate = 0
                    item8rate = 0
                    ' The new key comes from the current line, whose discounts are added below and
                    ' so belong to the new group.
                    ocrK1 = dr4("ocrCode")
                    ocrK2 = dr4("ocrCode2")
                    ocrK3 = dr4("ocrCode3")
                End If
                ' Lines with zero or negative quantity add nothing to any slot, although they
                ' still take part in detecting group changes above.
                If litemqty > 0 Then
                    ' Discount 1 is applied first. On a line of 2 at 100 (gross 200) at 10
                    ' percent, either base gives 20, because ldisprice still equals the gross at
                    ' this point.
                    If U_Disc1 > 0 Then
                        Select Case UCase(Trim(U_Discbase1))
                            Case "GROSS"
                                ldiscountamt = loritotaldisc * (U_Disc1 / 100)
                            Case "NET"
                                ' NET uses the amount left after earlier percentages. For discount
                                ' 1 nothing has been taken off yet, and a base other than GROSS or
                                ' NET leaves ldiscountamt at the 0 it was given for this line.
                                ldiscountamt = ldisprice * (U_Disc1 / 100)
                        End Select
                        ' Shrinks the running net so later NET percentages compound: after 20 off
                        ' 200, a NET discount 2 works on 180.
                        ldisprice = ldisprice - ldiscountamt
                        ' Routes the amount to the first non-blank slot from 1 to 8. With slots 1
                        ' and 2 blank and slot 3 named, discount 1 is added to item3rate.
                        If Trim(BPGroup1) <> "" Then
                            item1rate = item1rate + ldiscountamt
                        ElseIf Trim(BPGroup2) <> "" Then
                            item2rate = item2rate + ldiscountamt
                        ElseIf Trim(BPGroup3) <> "" Then
                            item3rate = item3rate + ldiscountamt
                        ElseIf Trim(BPGroup4) <> "" Then
                            item4rate = item4rate + ldiscountamt
                        ElseIf Trim(BPGroup5) <> "" Then
                            item5rate = item5rate + ldiscountamt
                        ElseIf Trim(BPGroup6) <> "" Then
                            item6rate = item6rate + ldiscountamt
                        ElseIf Trim(BPGroup7) <> "" Then
                            item7rate = item7rate + ldiscountamt
                        ElseIf Trim(BPGroup8) <> "" Then
                            item8rate = item8rate + ldiscountamt
                        End If
                    End If

                    ' Discount 2 follows. At 5 percent NET after 20 off 200, it gives 9 and leaves
                    ' 171; at 5 percent GROSS it gives 10 from the untouched 200.
                    If U_Disc2 > 0 Then
                        Select Case UCase(Trim(U_Discbase2))
                            Case "GROSS"
                                ldiscountamt = loritotaldisc * (U_Disc2 / 100)
                            Case "NET"
                                ldiscountamt = ldisprice * (U_Disc2 / 100)
                            Case Else
                                ' Discounts 2-4 use an explicit Else that zeroes an unknown base,
                                ' so an amount left over from the previous percentage is not
                                ' reused.
                                ldiscountamt = 0
                        End Select
                        ldisprice = ldisprice - ldiscountamt
                        ' Discount 2 can never reach slot 1. It goes to the first non-blank slot
                        ' from 2 onward and is dropped if slots 2 to 8 are all blank.
                        If Trim(BPGroup2) <> "" Then
                            item2rate = item2rate + ldiscountamt
                        ElseIf Trim(BPGroup3) <> "" Then
                            item3rate = item3rate + ldiscountamt
                        ElseIf Trim(BPGroup4) <> "" Then
                            item4rate = item4rate + ldiscountamt
                        ElseIf Trim(BPGroup5) <> "" Then
                            item5rate = item5rate + ldiscountamt
                        ElseIf Trim(BPGroup6) <> "" Then
                            item6rate = item6rate + ldiscountamt
                        ElseIf Trim(BPGroup7) <> "" Then
                            item7rate = item7rate + ldiscountamt
                        ElseIf Trim(BPGroup8) <> "" Then
                            item8rate = item8rate + ldiscountamt
                        End If
                    End If

                    ' Discount 3 works on the gross or the net left after discounts 1 and 2.
                    ' Continuing the example, 10 percent NET on 171 gives 17.10.
                    If U_Disc3 > 0 Then
                        Select Case UCase(Trim(U_Discbase3))
                            Case "GROSS"
                                ldiscountamt = loritotaldisc * (U_Disc3 / 100)
                            Case "NET"
                                ldiscountamt = ldisprice * (U_Disc3 / 100)
                            Case Else
                                ldiscountamt = 0
                        End Select
                        ldisprice = ldisprice - ldiscountamt
                        ' Discount 3 routes from slot 3 onward; slots 1 and 2 never receive it.
                        If Trim(BPGroup3) <> "" Then
                            item3rate = item3rate + ldiscountamt
                        ElseIf Trim(BPGroup4) <> "" Then
                            item4rate = item4rate + ldiscountamt
                        ElseIf Trim(BPGroup5) <> "" Then
                            item5rate = item5rate + ldiscountamt
                        ElseIf Trim(BPGroup6) <> "" Then
                            item6rate = item6rate + ldiscountamt
                        ElseIf Trim(BPGroup7) <> "" Then
                            item7rate = item7rate + ldiscountamt
                        ElseIf Trim(BPGroup8) <> "" Then
                            item8rate = item8rate + ldiscountamt
                        End If
                    End If

                    ' Discount 4 is last. Continuing the example, 10 percent NET on 153.90 gives
                    ' 15.39.
                    If U_Disc4 > 0 Then
                        Select Case UCase(Trim(U_Discbase4))
                            Case "GROSS"
                                ldiscountamt = loritotaldisc * (U_Disc4 / 100)
                            Case "NET"
                                ldiscountamt = ldisprice * (U_Disc4 / 100)
                            Case Else
                                ldiscountamt = 0
                        End Select
                        ldisprice = ldisprice - ldiscountamt
                        ' Discount 4 routes from slot 4 onward, so with slots 4 to 8 all blank it
                        ' is dropped.
                        If Trim(BPGroup4) <> "" Then
                            item4rate = item4rate + ldiscountamt
                        ElseIf Trim(BPGroup5) <> "" Then
                            item5rate = item5rate + ldiscountamt
                        ElseIf Trim(BPGroup6) <> "" Then
                            item6rate = item6rate + ldiscountamt
                        ElseIf Trim(BPGroup7) <> "" Then
                            item7rate = item7rate + ldiscountamt
                        ElseIf Trim(BPGroup8) <> "" Then
                            item8rate = item8rate + ldiscountamt
                        End If
                    End If
                End If

            Next

            ' After the loop, the last group's totals are still pending and are flushed here with
            ' its OCR codes. With no item lines read, the key stays blank and each non-blank slot
            ' still gets a zero-priced line.
            If Trim(BPGroup1) <> "" Then
                ' The same INSERT ... SELECT as the in-loop flush: slot 1's name, item1rate as the
                ' price, qty -1, and totals of -item1rate in local and -item1rate times the
                ' exchange rate in foreign.
                SQL = "Insert Into arcreditmemol ( " & _
                      "    transno, " & _
                      "    brcode, " & _
                      "    usercd, " & _
                      "    serno, " & _
                      "    itemcd, " & _
                      "    itemnm, " & _
                      "    unitprice, " & _
                      "    itemsperunit, " & _
                      "    qty, " & _
                      "    UoMCode, " & _
                      "    lnstatus, " & _
                      "    wrhse, " & _
                      "    dtAdded, " & _
                      "    bomID, " & _
                      "    bomClass, " & _
                      "    currencyCode, " & _
                      "    exchangeRate, " & _
                      "    lineTotalLocal, " & _
                      "    lineCurrency, " & _
                      "    lineTotalForeign, " & _
                      "    ocrCode, " & _
                      "    ocrCode2, " & _
                      "    ocrCode3, " & _
                      "    taxCode, taxAmount " & _
                      " ) " & _
                      "   SELECT  " & _
                      "       '" & Session("transNo") & "', " & _
                      "       '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(BPGroup1), "'", "''") & "', " & _
                      "       '" & item1rate & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item1rate * -1, item1rate * -1 + item1rate * (taxRate * -1 / 100)) & "', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item1rate * -1, item1rate * -1 + item1rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & ocrK1 & "', " & _
                      "       '" & ocrK2 & "', " & _
                      "       '" & ocrK3 & "'," & _
                      "       '" & taxcode & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item1rate * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(BPGroup1), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                ' Slot 1's final line. A total of 35.5 at an exchange rate of 1 is stored with a
                ' local and foreign total of -35.5.
                DBase.RunSQL(SQL, CType(Session("dbName"), String))
            End If

            If Trim(BPGroup2) <> "" Then
                ' Final group's slot 2 line, priced at item2rate.
                SQL = "Insert Into arcreditmemol ( " & _
                      "    transno, " & _
                      "    brcode, " & _
                      "    usercd, " & _
                      "    serno, " & _
                      "    itemcd, " & _
                      "    itemnm, " & _
                      "    unitprice, " & _
                      "    itemsperunit, " & _
                      "    qty, " & _
                      "    UoMCode, " & _
                      "    lnstatus, " & _
                      "    wrhse, " & _
                      "    dtAdded, " & _
                      "    bomID, " & _
                      "    bomClass, " & _
                      "    currencyCode, " & _
                      "    exchangeRate, " & _
                      "    lineTotalLocal, " & _
                      "    lineCurrency, " & _
                      "    lineTotalForeign, " & _
                      "    ocrCode, " & _
                      "    ocrCode2, " & _
                      "    ocrCode3, " & _
                      "    taxCode, taxAmount " & _
                      " ) " & _
                      "   SELECT  " & _
                      "       '" & Session("transNo") & "', " & _
                      "       '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(BPGroup2), "'", "''") & "', " & _
                      "       '" & item2rate & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item2rate * -1, item2rate * -1 + item2rate * (taxRate * -1 / 100)) & "', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item2rate * -1, item2rate * -1 + item2rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & ocrK1 & "', " & _
                      "       '" & ocrK2 & "', " & _
                      "       '" & ocrK3 & "'," & _
                      "       '" & taxcode & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item2rate * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(BPGroup2), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                ' Slot 2's final line is skipped when BPGroup2 is blank, even if other slots
                ' insert.
                DBase.RunSQL(SQL, CType(Session("dbName"), String))
            End If

            If Trim(BPGroup3) <> "" Then
                ' Final group's slot 3 line, priced at item3rate.
                SQL = "Insert Into arcreditmemol ( " & _
                      "    transno, " & _
                      "    brcode, " & _
                      "    usercd, " & _
                      "    serno, " & _
                      "    itemcd, " & _
                      "    itemnm, " & _
                      "    unitprice, " & _
                      "    itemsperunit, " & _
                      "    qty, " & _
                      "    UoMCode, " & _
                      "    lnstatus, " & _
                      "    wrhse, " & _
                      "    dtAdded, " & _
                      "    bomID, " & _
                      "    bomClass, " & _
                      "    currencyCode, " & _
                      "    exchangeRate, " & _
                      "    lineTotalLocal, " & _
                      "    lineCurrency, " & _
                      "    lineTotalForeign, " & _
                      "    ocrCode, " & _
                      "    ocrCode2, " & _
                      "    ocrCode3, " & _
                      "    taxCode, taxAmount " & _
                      " ) " & _
                      "   SELECT  " & _
                      "       '" & Session("transNo") & "', " & _
                      "       '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(BPGroup3), "'", "''") & "', " & _
                      "       '" & item3rate & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item3rate * -1, item3rate * -1 + item3rate * (taxRate * -1 / 100)) & "', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item3rate * -1, item3rate * -1 + item3rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & ocrK1 & "', " & _
                      "       '" & ocrK2 & "', " & _
                      "       '" & ocrK3 & "'," & _
                      "       '" & taxcode & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item3rate * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(BPGroup3), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                ' The qty of -1 is written as a quoted string, like every other value in these
                ' inserts.
                DBase.RunSQL(SQL, CType(Session("dbName"), String))
            End If

            If Trim(BPGroup4) <> "" Then
                ' Final group's slot 4 line, priced at item4rate.
                SQL = "Insert Into arcreditmemol ( " & _
                      "    transno, " & _
                      "    brcode, " & _
                      "    usercd, " & _
                      "    serno, " & _
                      "    itemcd, " & _
                      "    itemnm, " & _
                      "    unitprice, " & _
                      "    itemsperunit, " & _
                      "    qty, " & _
                      "    UoMCode, " & _
                      "    lnstatus, " & _
                      "    wrhse, " & _
                      "    dtAdded, " & _
                      "    bomID, " & _
                      "    bomClass, " & _
                      "    currencyCode, " & _
                      "    exchangeRate, " & _
                      "    lineTotalLocal, " & _
                      "    lineCurrency, " & _
                      "    lineTotalForeign, " & _
                      "    ocrCode, " & _
                      "    ocrCode2, " & _
                      "    ocrCode3, " & _
                      "    taxCode, taxAmount " & _
                      " ) " & _
                      "   SELECT  " & _
                      "       '" & Session("transNo") & "', " & _
                      "       '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(BPGroup4), "'", "''") & "', " & _
                      "       '" & item4rate & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item4rate * -1, item4rate * -1 + item4rate * (taxRate * -1 / 100)) & "', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item4rate * -1, item4rate * -1 + item4rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & ocrK1 & "', " & _
                      "       '" & ocrK2 & "', " & _
                      "       '" & ocrK3 & "'," & _
                      "       '" & taxcode & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item4rate * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(BPGroup4), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                ' Slot 4's final line takes its tax code from taxcode, which stays empty
                ' throughout.
                DBase.RunSQL(SQL, CType(Session("dbName"), String))
            End If

            If Trim(BPGroup5) <> "" Then
                ' Final group's slot 5 line, priced at item5rate.
                SQL = "Insert Into arcreditmemol ( " & _
                      "    transno, " & _
                      "    brcode, " & _
                      "    usercd, " & _
                      "    serno, " & _
                      "    itemcd, " & _
                      "    itemnm, " & _
                      "    unitprice, " & _
                      "    itemsperunit, " & _
                      "    qty, " & _
                      "    UoMCode, " & _
                      "    lnstatus, " & _
                      "    wrhse, " & _
                      "    dtAdded, " & _
                      "    bomID, " & _
                      "    bomClass, " & _
                      "    currencyCode, " & _
                      "    exchangeRate, " & _
                      "    lineTotalLocal, " & _
                      "    lineCurrency, " & _
                      "    lineTotalForeign, " & _
                      "    ocrCode, " & _
                      "    ocrCode2, " & _
                      "    ocrCode3, " & _
                      "    taxCode, taxAmount " & _
                      " ) " & _
                      "   SELECT  " & _
                      "       '" & Session("transNo") & "', " & _
                      "       '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(BPGroup5), "'", "''") & "', " & _
                      "       '" & item5rate & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item5rate * -1, item5rate * -1 + item5rate * (taxRate * -1 / 100)) & "', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item5rate * -1, item5rate * -1 + item5rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & ocrK1 & "', " & _
                      "       '" & ocrK2 & "', " & _
                      "       '" & ocrK3 & "'," & _
                      "       '" & taxcode & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item5rate * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(BPGroup5), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                ' lineCurrency and currencyCode both take the header currency here, unlike the
                ' line updates, which always write PHP to currencyCode.
                DBase.RunSQL(SQL, CType(Session("dbName"), String))
            End If

            If Trim(BPGroup6) <> "" Then
                ' Final group's slot 6 line, priced at item6rate.
                SQL = "Insert Into arcreditmemol ( " & _
                      "    transno, " & _
                      "    brcode, " & _
                      "    usercd, " & _
                      "    serno, " & _
                      "    itemcd, " & _
                      "    itemnm, " & _
                      "    unitprice, " & _
                      "    itemsperunit, " & _
                      "    qty, " & _
                      "    UoMCode, " & _
                      "    lnstatus, " & _
                      "    wrhse, " & _
                      "    dtAdded, " & _
                      "    bomID, " & _
                      "    bomClass, " & _
                      "    currencyCode, " & _
                      "    exchangeRate, " & _
                      "    lineTotalLocal, " & _
                      "    lineCurrency, " & _
                      "    lineTotalForeign, " & _
                      "    ocrCode, " & _
                      "    ocrCode2, " & _
                      "    ocrCode3, " & _
                      "    taxCode, taxAmount " & _
                      " ) " & _
                      "   SELECT  " & _
                      "       '" & Session("transNo") & "', " & _
                      "       '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(BPGroup6), "'", "''") & "', " & _
                      "       '" & item6rate & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item6rate * -1, item6rate * -1 + item6rate * (taxRate * -1 / 100)) & "', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item6rate * -1, item6rate * -1 + item6rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & ocrK1 & "', " & _
                      "       '" & ocrK2 & "', " & _
                      "       '" & ocrK3 & "'," & _
                      "       '" & taxcode & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item6rate * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(BPGroup6), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                ' The inserted lines have lnstatus empty and transno from Session, so the
                ' draft-line query above finds them again on the next Apply.
                DBase.RunSQL(SQL, CType(Session("dbName"), String))
            End If

            If Trim(BPGroup7) <> "" Then
                ' Final group's slot 7 line, priced at item7rate.
                SQL = "Insert Into arcreditmemol ( " & _
                      "    transno, " & _
                      "    brcode, " & _
                      "    usercd, " & _
                      "    serno, " & _
                      "    itemcd, " & _
                      "    itemnm, " & _
                      "    unitprice, " & _
                      "    itemsperunit, " & _
                      "    qty, " & _
                      "    UoMCode, " & _
                      "    lnstatus, " & _
                      "    wrhse, " & _
                      "    dtAdded, " & _
                      "    bomID, " & _
                      "    bomClass, " & _
                      "    currencyCode, " & _
                      "    exchangeRate, " & _
                      "    lineTotalLocal, " & _
                      "    lineCurrency, " & _
                      "    lineTotalForeign, " & _
                      "    ocrCode, " & _
                      "    ocrCode2, " & _
                      "    ocrCode3, " & _
                      "    taxCode, taxAmount " & _
                      " ) " & _
                      "   SELECT  " & _
                      "       '" & Session("transNo") & "', " & _
                      "       '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(BPGroup7), "'", "''") & "', " & _
                      "       '" & item7rate & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item7rate * -1, item7rate * -1 + item7rate * (taxRate * -1 / 100)) & "', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item7rate * -1, item7rate * -1 + item7rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & ocrK1 & "', " & _
                      "       '" & ocrK2 & "', " & _
                      "       '" & ocrK3 & "'," & _
                      "       '" & taxcode & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item7rate * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(BPGroup7), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                ' Slot 7's final line is inserted only when some item's name matches BPGroup7
                ' exactly.
                DBase.RunSQL(SQL, CType(Session("dbName"), String))
            End If

            If Trim(BPGroup8) <> "" Then
                ' Final group's slot 8 line, priced at item8rate.
                SQL = "Insert Into arcreditmemol ( " & _
                      "    transno, " & _
                      "    brcode, " & _
                      "    usercd, " & _
                      "    serno, " & _
                      "    itemcd, " & _
                      "    itemnm, " & _
                      "    unitprice, " & _
                      "    itemsperunit, " & _
                      "    qty, " & _
                      "    UoMCode, " & _
                      "    lnstatus, " & _
                      "    wrhse, " & _
                      "    dtAdded, " & _
                      "    bomID, " & _
                      "    bomClass, " & _
                      "    currencyCode, " & _
                      "    exchangeRate, " & _
                      "    lineTotalLocal, " & _
                      "    lineCurrency, " & _
                      "    lineTotalForeign, " & _
                      "    ocrCode, " & _
                      "    ocrCode2, " & _
                      "    ocrCode3, " & _
                      "    taxCode, taxAmount " & _
                      " ) " & _
                      "   SELECT  " & _
                      "       '" & Session("transNo") & "', " & _
                      "       '" & Session("brcode") & "', " & _
                      "       '" & Session("usercd") & "', " & _
                      "       itmcode, " & _
                      "       itmcode, " & _
                      "       '" & Replace(Trim(BPGroup8), "'", "''") & "', " & _
                      "       '" & item8rate & "', " & _
                      "       '1', " & _
                      "       '-1', " & _
                      "       '', " & _
                      "       '', " & _
                      "       '" & SqlText(cboWarehouse.SelectedValue) & "', " & _
                      "       now(), " & _
                      "       '0', " & _
                      "       'FG', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item8rate * -1, item8rate * -1 + item8rate * (taxRate * -1 / 100)) & "', " & _
                      "       '" & SqlText(cboCurrency.SelectedValue) & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", item8rate * -1, item8rate * -1 + item8rate * (taxRate * -1 / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                      "       '" & ocrK1 & "', " & _
                      "       '" & ocrK2 & "', " & _
                      "       '" & ocrK3 & "'," & _
                      "       '" & taxcode & "', " & _
                      "       '" & IIf(taxRate = 0 Or taxcategory = "E", 0, item8rate * (taxRate * -1 / 100)) & "' " & _
                      "   From ITEM  " & _
                      "   Where itmnme = '" & Replace(Trim(BPGroup8), "'", "''") & "' order by dtadded limit 1 " & _
                      "  "
                ' The last statement that writes to the database; everything after it only
                ' refreshes the page.
                DBase.RunSQL(SQL, CType(Session("dbName"), String))
            End If


        End If
        ' Reloads the grid from the database so it shows the recomputed lines and the rebuilt
        ' discount lines.
        PopulateItems()
        ' Puts the grid back into read-only mode; the button states below make Edit the only way
        ' to change lines again.
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        ' Apply is disabled until Edit is pressed again, which prevents another Apply without a
        ' new edit session.
        btnApplyChanges.Enabled = False
        txtExchangeRate.Enabled = False
    End Sub

    ''' <summary>
    ''' Escapes a value for embedding inside single quotes in this MySQL-style SQL. Backslashes are
    ''' doubled first so the quote doubling is not affected, so a\b'c becomes a\\b''c.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

End Class
