Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports AjaxControlToolkit
Imports CrystalDecisions.Web
Imports System.Web

Partial Class LayawayForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Saves the edited grid lines back to the draft invoicel rows and rebuilds the
    ''' customer-specific discount lines. It reads the customer's discount setup once, validates
    ''' every grid row, and deletes the existing discount lines. It then recomputes VAT, withholding
    ''' and totals for each row with a positive quantity, updates it by invlID, and rescales
    ''' components of FG BOM headers. For item documents it re-reads the lines grouped by their
    ''' three ocr codes and inserts one negative discount line per configured discount item and
    ''' group. Finally it refreshes the grid and returns it to read-only mode.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim sSQL As String = ""
        Dim bp As New BasePage
        ' With no rows there is nothing to validate or recalculate, so the handler stops before
        ' touching the database.
        If gvList.Rows.Count = 0 Then
            ShowPopupMessage("Kindly add an item before applying any changes.", "No Items in the list")
            Exit Sub
        End If

        Dim _custCode As String = txtCustomerCode.Text
        ' _disc1bases to _disc4bases and _disc5base to _disc8base hold item names (BPGroup1 to
        ' BPGroup8) under which discount amounts are written as invoicel lines. _disc1base to
        ' _disc4base hold the basis, 'GROSS' or 'NET', of the four percentages _disc1 to _disc4.
        ' For groups 1 to 4 the names differ only by the trailing s, so keep them apart when
        ' editing.
        Dim _disc1base As String = ""
        Dim _disc2base As String = ""
        Dim _disc3base As String = ""
        Dim _disc4base As String = ""
        Dim _disc5base As String = ""
        Dim _disc6base As String = ""
        Dim _disc7base As String = ""
        Dim _disc8base As String = ""
        ' Percentages read from U_Disc1 to U_Disc4; only a value above 0 is applied, and they are
        ' applied in order 1 to 4.
        Dim _disc1 As Double = 0
        Dim _disc2 As Double = 0
        Dim _disc3 As Double = 0
        Dim _disc4 As Double = 0
        Dim _disc1bases As String = ""
        Dim _disc2bases As String = ""
        Dim _disc3bases As String = ""
        Dim _disc4bases As String = ""

        Dim _tblDisc As New DataTable
        ' Running totals of discount money per discount item. They are collected over the lines of
        ' one ocr-code group and reset whenever a new group starts.
        Dim _disc1Amt As Double = 0
        Dim _disc2Amt As Double = 0
        Dim _disc3Amt As Double = 0
        Dim _disc4Amt As Double = 0
        Dim _disc5Amt As Double = 0
        Dim _disc6Amt As Double = 0
        Dim _disc7Amt As Double = 0
        Dim _disc8Amt As Double = 0

        Dim _cCode As String = ""
        Dim _bCode As String = ""
        Dim _brand As String = ""
        Dim _discTaxCode As String = ""
        Dim _discTaxRate As Double = 0

        ' _VATOption stays 'E' and _discTaxRate stays 0 throughout this method. Each IIf in the
        ' discount inserts below therefore resolves to its first branch: the line total is the
        ' negated amount and the tax amount is 0.
        Dim _VATOption As String = "E"
        ' Reads, in one row, the customer's eight discount-item names, four percentages with their
        ' bases, cost center, VAT group and its rate. The sales employee code comes from a
        ' subquery on the same customer code, and u_brand is the fixed text 'ALL'.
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
            "       c.ECVatGroup,  " & _
            "       ifnull((select rate from taxgroup where code=c.ECVatGroup) ,0) as taxrate, " & _
            "       IFNULL((select s.U_SalesEmpCode from salesemp s join customer ct on ct.slpcode=s.sempcd where ct.code = '" & SqlText(Trim(txtCustomerCode.Text)) & "'),'') as U_SalesEmpCode, " & _
            "       'ALL' as u_brand From customer c Where c.code = '" & SqlText(_custCode) & "'"

        _tblDisc = bp.GetSQLQuery(sSQL, Session("dbName"))

        ' Only the first row is used (Exit For). With no matching customer every name stays empty,
        ' so no discount lines are deleted or inserted and all percentages stay 0.
        For Each r As DataRow In _tblDisc.Rows
            _disc1bases = r("BPGroup1")
            _disc2bases = r("BPGroup2")
            _disc3bases = r("BPGroup3")
            _disc4bases = r("BPGroup4")
            _disc5base = r("BPGroup5")
            _disc6base = r("BPGroup6")
            _disc7base = r("BPGroup7")
            _disc8base = r("BPGroup8")
            _disc1 = r("U_Disc1")
            _disc2 = r("U_Disc2")
            _disc3 = r("U_Disc3")
            _disc4 = r("U_Disc4")
            _disc1base = r("U_Discbase1")
            _disc2base = r("U_Discbase2")
            _disc3base = r("U_Discbase3")
            _disc4base = r("U_Discbase4")
            _cCode = r("u_cost_center")
            _bCode = r("U_SalesEmpCode")
            _brand = r("u_brand")
            Exit For
        Next

        ' Every row is checked before the discount lines are deleted or any row is updated, so an
        ' invalid entry leaves the list as it was.
        Dim vLineFields As DataTable = CustomFields(g_TableNameLine)
        For Each vRow As GridViewRow In gvList.Rows
            If vRow.RowType = DataControlRowType.DataRow Then
                For Each vFld As DataRow In vLineFields.Rows
                    ' Only numeric custom fields with validation type 'N' (typed values) are
                    ' checked here. Drop-down fields of type 'V' are checked while the update SQL
                    ' is built further down.
                    If vFld("dataType") = "N" And vFld("validationType") = "N" Then
                        If IsNumeric(TryCast(vRow.Cells(0).FindControl("txtU_" & vFld("aliasID")), TextBox).Text) = False Then
                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(vFld("descr"), "'", ""), "Invalid entry")
                            Exit Sub
                        End If
                    End If
                Next
                ' Single quotes are stripped from the item code only so it reads cleanly inside
                ' the popup text.
                Dim vItemcd As String = Replace(vRow.Cells(1).Text, "'", "")
                Dim vQty As String = TryCast(vRow.Cells(0).FindControl("txtItemQty"), TextBox).Text
                If IsNumeric(vQty) = False Then
                    ShowPopupMessage("You have entered an invalid quantity for item code " & vItemcd, "Invalid quantity")
                    Exit Sub
                End If
                Dim vDimMsg As String = ""
                ' ValidateDimension receives the row and the grid and fills vDimMsg when it
                ' returns False. That message is shown as is and the handler stops.
                If ValidateDimension(vRow, gvList, vDimMsg) = False Then
                    ShowPopupMessage(vDimMsg, "No Entry")
                    Exit Sub
                End If
                ' Items per unit, price and discount are required only for a positive quantity.
                ' This matches the update loop, which skips every row whose quantity is 0 or less.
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

        ' Before recalculating, the discount lines from a previous Apply are removed so their
        ' amounts are not counted twice. Only draft lines (empty transNo) of this branch and user
        ' are touched. The item is found by name with the same 'order by dtadded limit 1' rule the
        ' inserts use, so the delete targets the code the inserts write.
        If Trim(_disc1bases) <> "" Then
            sSQL = "Delete from invoicel Where transNo='' " & _
                "       and brCode = '" & Session("brcode") & "'" & _
                "       and usercd = '" & Session("usercd") & "'" & _
                "       and itemcd = (select itmcode from item where itmnme = '" & Replace(_disc1bases, "'", "''") & "' order by dtadded limit 1) "
            bp.RunSQL(sSQL, Session("dbName"))
        End If

        ' Each configured discount item is deleted in its own statement. An empty name skips its
        ' block, and a name matching no item makes the subquery null, so nothing is deleted.
        If Trim(_disc2bases) <> "" Then
            sSQL = "Delete from invoicel Where transNo='' " & _
                "       and brCode = '" & Session("brcode") & "'" & _
                "       and usercd = '" & Session("usercd") & "'" & _
                "       and itemcd = (select itmcode from item where itmnme = '" & Replace(_disc2bases, "'", "''") & "' order by dtadded limit 1) "
            bp.RunSQL(sSQL, Session("dbName"))
        End If

        If Trim(_disc3bases) <> "" Then
            sSQL = "Delete from invoicel Where transNo='' " & _
                "       and brCode = '" & Session("brcode") & "'" & _
                "       and usercd = '" & Session("usercd") & "'" & _
                "       and itemcd = (select itmcode from item where itmnme = '" & Replace(_disc3bases, "'", "''") & "' order by dtadded limit 1) "
            bp.RunSQL(sSQL, Session("dbName"))
        End If

        If Trim(_disc4bases) <> "" Then
            sSQL = "Delete from invoicel Where transNo='' " & _
                "       and brCode = '" & Session("brcode") & "'" & _
                "       and usercd = '" & Session("usercd") & "'" & _
                "       and itemcd = (select itmcode from item where itmnme = '" & Replace(_disc4bases, "'", "''") & "' order by dtadded limit 1) "
            bp.RunSQL(sSQL, Session("dbName"))
        End If

        ' Groups 5 to 8 have no percentage of their own. They only receive amounts routed from
        ' discounts 1 to 4 when earlier names are empty, yet their old lines are cleared the same
        ' way.
        If Trim(_disc5base) <> "" Then
            sSQL = "Delete from invoicel Where transNo='' " & _
                "       and brCode = '" & Session("brcode") & "'" & _
                "       and usercd = '" & Session("usercd") & "'" & _
                "       and itemcd = (select itmcode from item where itmnme = '" & Replace(_disc5base, "'", "''") & "' order by dtadded limit 1) "
            bp.RunSQL(sSQL, Session("dbName"))
        End If

        If Trim(_disc6base) <> "" Then
            sSQL = "Delete from invoicel Where transNo='' " & _
                "       and brCode = '" & Session("brcode") & "'" & _
                "       and usercd = '" & Session("usercd") & "'" & _
                "       and itemcd = (select itmcode from item where itmnme = '" & Replace(_disc6base, "'", "''") & "' order by dtadded limit 1) "
            bp.RunSQL(sSQL, Session("dbName"))
        End If

        If Trim(_disc7base) <> "" Then
            sSQL = "Delete from invoicel Where transNo='' " & _
                "       and brCode = '" & Session("brcode") & "'" & _
                "       and usercd = '" & Session("usercd") & "'" & _
                "       and itemcd = (select itmcode from item where itmnme = '" & Replace(_disc7base, "'", "''") & "' order by dtadded limit 1) "
            bp.RunSQL(sSQL, Session("dbName"))
        End If

        If Trim(_disc8base) <> "" Then
            sSQL = "Delete from invoicel Where transNo='' " & _
                "       and brCode = '" & Session("brcode") & "'" & _
                "       and usercd = '" & Session("usercd") & "'" & _
                "       and itemcd = (select itmcode from item where itmnme = '" & Replace(_disc8base, "'", "''") & "' order by dtadded limit 1) "
            bp.RunSQL(sSQL, Session("dbName"))
        End If

        ' Second pass over the grid: each data row's edited values are written back to its invlID.
        ' Discount lines inserted by this handler carry quantity -1, so the positive-quantity
        ' check below passes over them.
        For Each gvr As GridViewRow In gvList.Rows
            If gvr.RowType = DataControlRowType.DataRow Then
                Dim _Itemcd As String = gvr.Cells(1).Text
                Dim _itemname As TextBox = TryCast(gvr.Cells(0).FindControl("txtDescription"), TextBox)
                ' Edited values come in pairs: the input control holds what the user typed, and
                ' the label holds the value the row was bound with. The change test below compares
                ' the two.
                Dim _itemnamelbl As Label = TryCast(gvr.Cells(0).FindControl("lblDescription"), Label)
                Dim _itemPrice As TextBox = TryCast(gvr.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim _itemPricelbl As Label = TryCast(gvr.Cells(0).FindControl("lblUnitPrice"), Label)

                Dim _itemQty As TextBox = TryCast(gvr.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim _itemQtylbl As Label = TryCast(gvr.Cells(0).FindControl("lblItemQty"), Label)
                Dim _itembomClass As Label = TryCast(gvr.Cells(0).FindControl("lblBomClass"), Label)
                Dim _itembomID As Label = TryCast(gvr.Cells(0).FindControl("lblBomID"), Label)

                ' Each row has its own tax code and VAT-inclusive selector. The recalculation uses
                ' these, not the customer defaults that AddItem used when the line was created.
                Dim _taxCode As DropDownList = TryCast(gvr.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim _taxCodelbl As Label = TryCast(gvr.Cells(0).FindControl("lblTaxCode"), Label)
                Dim _uCOde As DropDownList = TryCast(gvr.Cells(0).FindControl("cboGvUom"), DropDownList)
                Dim _uCOdelbl As Label = TryCast(gvr.Cells(0).FindControl("lblUOM"), Label)
                ' These FindControl results are assigned without TryCast and rely on implicit
                ' conversion, so a control of another type would throw here.
                Dim _uCOdetxt As TextBox = gvr.Cells(0).FindControl("txtUOM")
                Dim _ItemsPerUnitlbl As Label = gvr.Cells(0).FindControl("lblItemsPerUnit")
                Dim _ItemsPerUnittxt As TextBox = gvr.Cells(0).FindControl("txtItemsPerUnit")
                Dim _wrhse As DropDownList = TryCast(gvr.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim _wrhselbl As Label = TryCast(gvr.Cells(0).FindControl("lblWrhse"), Label)
                Dim _disc As TextBox = TryCast(gvr.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim _disclbl As Label = TryCast(gvr.Cells(0).FindControl("lblDiscount"), Label)
                ' Item group, inventory unit and the row id are looked up from cell 15 rather than
                ' cell 0.
                Dim _itemGroup As Label = TryCast(gvr.Cells(15).FindControl("lblItemGroup"), Label)

                Dim _invtryUoM As Label = TryCast(gvr.Cells(15).FindControl("lblInventoryUoM"), Label)
                Dim _id As Label = TryCast(gvr.Cells(15).FindControl("lblID"), Label)
                ' uid is the invlID of the stored line and the only key the UPDATE uses, so a row
                ' whose id label is empty updates nothing.
                Dim uid As String = _id.Text

                Dim _ocrcode As TextBox = TryCast(gvr.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim _ocrcode2 As TextBox = TryCast(gvr.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim _ocrcode3 As TextBox = TryCast(gvr.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim _ocrcode4 As TextBox = TryCast(gvr.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim _ocrcode5 As TextBox = TryCast(gvr.Cells(0).FindControl("txtOcrCode5"), TextBox)
                Dim _ocrcodelbl As Label = TryCast(gvr.Cells(0).FindControl("lblOcrCode"), Label)
                Dim _ocrcodelbl2 As Label = TryCast(gvr.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim _ocrcodelbl3 As Label = TryCast(gvr.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim _ocrcodelbl4 As Label = TryCast(gvr.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim _ocrcodelbl5 As Label = TryCast(gvr.Cells(0).FindControl("lblOcrCode5"), Label)

                Dim _vatable As DropDownList = TryCast(gvr.Cells(0).FindControl("cboVATInc"), DropDownList)
                Dim _vatablelbl As Label = TryCast(gvr.Cells(0).FindControl("lblVATInc"), Label)

                ' The withholding selector decides whether withholding is computed, and its value
                ' is stored in the Wtax column.
                Dim _WtaxGrup As DropDownList = TryCast(gvr.Cells(0).FindControl("cboGvWtax"), DropDownList)
                Dim _WtaxGruplbl As Label = TryCast(gvr.Cells(0).FindControl("lblGvWtax"), Label)

                ''''Custom Fields Here
                Dim ucfsql As String = ""
                ' Builds a 'U_alias = value,' fragment for every line custom field. Each piece
                ' ends with a comma because the fragment is spliced into the middle of the SET
                ' list. Text fields have their quotes doubled; numeric fields go through CDbl, so
                ' only the number reaches the SQL.
                For Each urws As DataRow In vLineFields.Rows
                    If urws("dataType") = "A" Then
                        Select Case urws("validationType")
                            Case "N"
                                Dim nTextBox As System.Web.UI.WebControls.TextBox = TryCast(gvr.Cells(0).FindControl("txtU_" & urws("aliasID")), System.Web.UI.WebControls.TextBox)
                                If Trim(ucfsql) = "" Then
                                    ucfsql = "U_" & urws("aliasID") & " = '" & Trim(Replace(nTextBox.Text, "'", "''")) & "',"
                                Else
                                    ucfsql = ucfsql & "U_" & urws("aliasID") & " = '" & Trim(Replace(nTextBox.Text, "'", "''")) & "',"
                                End If
                            ' Text fields with a list take the selected drop-down value instead of
                            ' typed text; the value is quoted like any other text.
                            Case "V" 'check if value is from the list
                                Dim vDropDown As System.Web.UI.WebControls.DropDownList = TryCast(gvr.Cells(0).FindControl("cboU_" & urws("aliasID")), System.Web.UI.WebControls.DropDownList)
                                If Trim(ucfsql) = "" Then
                                    ucfsql = "U_" & urws("aliasID") & " = '" & Trim(Replace(vDropDown.SelectedValue, "'", "''")) & "',"
                                Else
                                    ucfsql = ucfsql & "U_" & urws("aliasID") & " = '" & Trim(Replace(vDropDown.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf (urws("dataType") = "N") Then
                        Select Case urws("validationType")
                            Case "N" 'check if value is numeric
                                Dim nTextBox As System.Web.UI.WebControls.TextBox = TryCast(gvr.Cells(0).FindControl("txtU_" & urws("aliasID")), System.Web.UI.WebControls.TextBox)
                                ' A numeric text field that fails IsNumeric is left out of the SET
                                ' list, so its stored value stays unchanged. The validation pass
                                ' above stops the handler on such values, so this case does not
                                ' normally arise.
                                If IsNumeric(nTextBox.Text) Then
                                    If Trim(ucfsql) = "" Then
                                        ucfsql = "U_" & urws("aliasID") & " = '" & CDbl(nTextBox.Text) & "'" & ","
                                    Else
                                        ucfsql = ucfsql & "U_" & urws("aliasID") & " = '" & CDbl(nTextBox.Text) & "'" & ","
                                    End If
                                End If
                            Case "V" 'check if value is from the list
                                Dim vDropDown As System.Web.UI.WebControls.DropDownList = TryCast(gvr.Cells(0).FindControl("cboU_" & urws("aliasID")), System.Web.UI.WebControls.DropDownList)
                                ' A numeric drop-down with a non-numeric selection shows a message
                                ' but does not stop the handler. The field is left out of the SET
                                ' list, and the rest of the row is still saved.
                                If IsNumeric(vDropDown.SelectedValue) Then
                                    If Trim(ucfsql) = "" Then
                                        ucfsql = "U_" & urws("aliasID") & " = '" & CDbl(vDropDown.SelectedValue) & "', "
                                    Else
                                        ucfsql = ucfsql & "U_" & urws("aliasID") & " = '" & CDbl(vDropDown.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(urws("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next
                ' Rows with quantity 0 or below are not rewritten at all, so their stored totals,
                ' tax and withholding stay as they were.
                If CDbl(_itemQty.Text) > 0 Then
                    ' A line with a positive bomID and class 'FG' is a BOM header, and after
                    ' saving it its 'RM' component rows are rescaled. Any other line, including
                    ' one with bomID 0, takes the Else branch, which updates only the line itself.
                    ' The bomID label must hold a number for CDbl.
                    If (CDbl(_itembomID.Text) > 0 And UCase(_itembomClass.Text) = "FG") Then
                        If IsNumeric(_itemQty.Text) = False Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(_Itemcd, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        If IsNumeric(_itemPrice.Text) = False Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(_Itemcd, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If
                        If IsNumeric(_disc.Text) = False Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(_Itemcd, "'", ""), "Invalid Discount %")
                            Exit Sub
                        End If
                        ' The last term repeats the enclosing quantity test, so this condition
                        ' holds for every row that reaches it, and each positive-quantity row is
                        ' recalculated whether or not a field changed. VB's Or evaluates every
                        ' operand, so each control named here must exist in the row.
                        If _itemQty.Text <> _itemQtylbl.Text Or _itemPrice.Text <> _itemPricelbl.Text Or _disc.Text <> _disclbl.Text Or _taxCode.SelectedValue <> _taxCodelbl.Text Or _uCOde.SelectedValue <> _uCOdelbl.Text Or _ocrcode.Text <> _ocrcodelbl.Text Or _ocrcode2.Text <> _ocrcodelbl2.Text Or _ocrcode3.Text <> _ocrcodelbl3.Text Or _ocrcode4.Text <> _ocrcodelbl4.Text Or _ocrcode5.Text <> _ocrcodelbl5.Text Or Trim(_itemname.Text) <> Trim(_itemnamelbl.Text) Or _wrhse.SelectedValue <> _wrhselbl.Text Or CDbl(_itemQty.Text) > 0 Then
                            If IsNumeric(_itemQty.Text) = False Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(_Itemcd, "'", ""), "Invalid quantity")
                                Exit Sub
                            End If
                            If IsNumeric(_itemPrice.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(_Itemcd, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If
                            If IsNumeric(_disc.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(_Itemcd, "'", ""), "Invalid Discount %")
                                Exit Sub
                            End If

                            Dim vExchangeRate As Double = 0
                            If cboCurrency.SelectedValue = "PHP" Then
                                vExchangeRate = CDbl(_itemPrice.Text)
                            Else
                                ' For a foreign currency, a non-numeric or zero rate is reset to
                                ' 1. For PHP the box is not normalized here, so it must already
                                ' hold a number for the later CDbl calls on it.
                                If IsNumeric(txtExchangeRate.Text) = False Then
                                    txtExchangeRate.Text = "1"
                                End If
                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                vExchangeRate = CDbl(_itemPrice.Text) * CDbl(txtExchangeRate.Text)
                            End If
                            ' Per-row working values. They are declared inside the branch, so each
                            ' row starts from these defaults and nothing leaks from the previous
                            ' row.
                            Dim _invqTY As Double = 1
                            Dim _uomCode As String = ""
                            Dim _invuomCode As String = ""
                            Dim _salchrg As Double = 0
                            Dim _taxCodeStr As String = ""
                            Dim _taxOption As String = ""
                            Dim _taxRate As Double = 0
                            Dim _taxValue As Double = 0
                            Dim _currCode As String = "PHP"
                            Dim _lineTotal As Double = 0
                            Dim _lineTotalFC As Double = 0
                            Dim _wtaxCode As String = ""
                            Dim _wtaxAmt As Double = 0
                            Dim tbltax As New DataTable
                            ' Looks up the rate of the selected tax code and the customer's
                            ' withholding code in one query. The withholding code is a subquery,
                            ' so it is returned only when the tax code itself exists in TaxGroup;
                            ' otherwise the withholding lookup below searches for an empty code.
                            sSQL = "select  ifnull(t.name,'') as taxName, " & _
                                "         ifnull((SELECT wTCode from customer where code='" & SqlText(txtCustomerCode.Text) & "'),'') as wTCode, " & _
                                "         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & Replace(Trim(_taxCode.SelectedValue), "'", "''") & "' "
                            tbltax = bp.GetSQLQuery(sSQL, Session("dbName"))
                            ' _taxCodeStr is set only when the tax code is found, so an unknown or
                            ' empty code leaves it empty. The next step then switches VAT off, and
                            ' the UPDATE stores an empty taxCode.
                            For Each tbltaxrw As DataRow In tbltax.Rows
                                _taxCodeStr = _taxCode.SelectedValue
                                _taxRate = tbltaxrw("rate")
                                _wtaxCode = tbltaxrw("wTCode")
                            Next
                            ' 'L' means VAT applies, provided the rate is positive; 'E' always
                            ' means no VAT for this row.
                            If Trim(_taxCodeStr) = "" Then
                                _taxOption = "E"
                            Else
                                _taxOption = "L"
                            End If
                            ' Service lines store no units and one item per unit. Item lines take
                            ' the UoM from the text box when the bound UoM label is '-1', and
                            ' otherwise from the drop-down value. Items per unit come from the
                            ' edited text box.
                            If cboDocType.SelectedValue = "Service" Then ''for service invoices
                                _uomCode = ""
                                _invuomCode = ""
                                _invqTY = 1
                            Else
                                If _uCOdelbl.Text = "-1" Then
                                    _uomCode = Trim(_uCOdetxt.Text)
                                Else
                                    ' Splitting on '<' keeps only the text before the first '<'; a
                                    ' value without '<' is used whole.
                                    Dim _UoMarr As String() = _uCOde.SelectedValue.Split("<")
                                    _uomCode = _UoMarr(0)
                                End If
                                _invuomCode = _invtryUoM.Text
                                _invqTY = CDbl(_ItemsPerUnittxt.Text)
                            End If
                            ' The discount percentage becomes an amount on the gross: price 100,
                            ' quantity 2 and 10% give 20, leaving 180 as the taxable base.
                            _salchrg = CDbl(_itemPrice.Text) * CDbl(_itemQty.Text) * (CDbl(_disc.Text) / 100)
                            ' Continuing with base 180 at 12%: inclusive ('Y') carves the VAT out,
                            ' 180 − 180/1.12 ≈ 19.29, and exclusive adds 180 × 0.12 = 21.60. A
                            ' zero rate or an empty tax code gives 0.
                            If _taxRate > 0 And _taxOption = "L" Then
                                If UCase(_vatable.SelectedValue) = "Y" Then
                                    _taxValue = (CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg - (((CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg) / (1 + (_taxRate / 100)))
                                Else
                                    _taxValue = ((CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg) * (_taxRate / 100)
                                End If
                            Else
                                _taxValue = 0
                            End If

                            ' Withholding is computed only when the row's selector is 'Y';
                            ' otherwise it is stored as 0. The rate is the most recent one whose
                            ' effective date is already past, and no matching row also leaves 0.
                            If _WtaxGrup.SelectedValue = "Y" Then
                                Dim tbl = New DataTable
                                sSQL = "Select Rate, " & _
                                    "       category, " & _
                                    "       BaseType " & _
                                    "FRom withholdingtax Where wtcode = '" & Replace(_wtaxCode, "'", "''") & "' " & _
                                    "   and effecDate < now() Order by effecdate desc Limit 1"
                                tbl = bp.GetSQLQuery(sSQL, Session("dbName"))
                                For Each r As DataRow In tbl.Rows
                                    ' BaseType 'N' applies the rate to the amount without VAT, and
                                    ' any other value to the amount with VAT. With base 180 at 2%:
                                    ' inclusive 'N' gives (180 − 19.29) × 0.02 ≈ 3.21, exclusive
                                    ' 'N' gives 3.60, and exclusive otherwise gives (180 + 21.60)
                                    ' × 0.02 ≈ 4.03.
                                    If Trim(r("BaseType")) = "N" Then
                                        If UCase(_vatable.SelectedValue) = "Y" Then
                                            _wtaxAmt = ((CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg - _taxValue) * (CDbl(r("rate")) / 100)
                                        Else
                                            _wtaxAmt = ((CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg) * (CDbl(r("rate")) / 100)
                                        End If
                                    Else
                                        If UCase(_vatable.SelectedValue) = "Y" Then
                                            _wtaxAmt = ((CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg) * (CDbl(r("rate")) / 100)
                                        Else
                                            _wtaxAmt = ((CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg + _taxValue) * (CDbl(r("rate")) / 100)
                                        End If
                                    End If
                                    If Trim(r("category")) = "I" Then
                                        _wtaxAmt = _wtaxAmt
                                    Else
                                        _wtaxAmt = _wtaxAmt
                                    End If
                                Next
                            Else
                                _wtaxAmt = 0
                            End If

                            ' Inclusive prices already hold the VAT, so the total is the
                            ' discounted gross (180); exclusive adds the VAT (201.60). Withholding
                            ' is stored separately and not subtracted from the total.
                            If UCase(_vatable.SelectedValue) = "Y" Then
                                _lineTotal = (CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg
                            Else
                                _lineTotal = (CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg + _taxValue
                            End If
                            ' The foreign total is the local total times the header rate: 201.60
                            ' at rate 2 gives 403.20.
                            _lineTotalFC = _lineTotal * CDbl(txtExchangeRate.Text)

                            ' Rewrites every editable column of the line, keyed by invlID.
                            ' currencyCode stays 'PHP' while lineCurrency takes the header
                            ' currency. The custom-field fragment sits just before ItemsPerUnit;
                            ' an empty fragment leaves the list valid because each fixed column
                            ' carries its own comma.
                            sSQL = "Update invoicel set  " & _
                               " itemnm = '" & SqlText(Trim(_itemname.Text)) & "', " & _
                               "   unitprice = '" & CDbl(_itemPrice.Text) & "', " & _
                               "   currencyCode  = '" & _currCode & "', " & _
                               "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                               "   qty = '" & CDbl(_itemQty.Text) & "', " & _
                               "   wrhse = '" & Replace(_wrhse.SelectedValue, "'", "''") & "', " & _
                               "    UoMCode = '" & SqlText(_uomCode) & "', " & _
                               "   discount = '" & CDbl(_disc.Text) & "', " & _
                               "   inventoryUOM = '" & Replace(_invuomCode, "'", "''") & "', " & _
                               ucfsql & _
                               "   ItemsPerUnit = '" & _invqTY & "', " & _
                               "   taxCode = '" & Replace(_taxCodeStr, "'", "''") & "', " & _
                               "   taxAmount = '" & _taxValue & "', " & _
                               "   lineTotalLocal = '" & _lineTotal & "', " & _
                               "   lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                               "   lineTotalForeign = '" & _lineTotalFC & "', " & _
                               "   Wtax = '" & Replace(_WtaxGrup.SelectedValue, "'", "''") & "', " & _
                               "   WtaxAmount = '" & _wtaxAmt & "', " & _
                               "   vatinc = '" & Replace(_vatable.SelectedValue, "'", "''") & "', " & _
                               "   ocrCode = '" & Trim(SqlText(_ocrcode.Text)) & "', " & _
                               "  ocrCode2 = '" & Trim(SqlText(_ocrcode2.Text)) & "', " & _
                               "  ocrCode3 = '" & Trim(SqlText(_ocrcode3.Text)) & "', " & _
                               "  ocrCode4 = '" & Trim(SqlText(_ocrcode4.Text)) & "', " & _
                               "  ocrCode5 = '" & Trim(SqlText(_ocrcode5.Text)) & "' " & _
                               "where invlID = '" & Replace(uid, "'", "''") & "' "
                            bp.RunSQL(sSQL, Session("dbName"))

                            ' Keeps component quantities proportional to the header: each 'RM'
                            ' draft row with the same bomID gets header quantity × its BOM
                            ' quantity, e.g. 3 × 2 = 6. The join on itemcd and bomID matches each
                            ' component to its own bomrawmaterials entry. Only quantities change;
                            ' component prices and totals are left as inserted.
                            sSQL = "Update invoicel ln" & _
                                " JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode " & _
                                " set   ln.qty = (" & CDbl(_itemQty.Text) & " * b.qty) " & _
                                "where ln.transno='' " & _
                                "       and ln.brcode='" & Session("brcode") & "' " & _
                                "       and ln.usercd='" & Session("usercd") & "' " & _
                                "       and ln.bomID='" & Replace(_itembomID.Text, "'", "''") & "' " & _
                                "       and ln.bomClass='RM' "
                            bp.RunSQL(sSQL, Session("dbName"))

                        End If
                    Else
                        ' Lines that are not FG BOM headers get the same recalculation as the
                        ' branch above but no component rescaling. As there, the trailing quantity
                        ' term makes every row reaching this test qualify.
                        If _itemQty.Text <> _itemQtylbl.Text Or _itemPrice.Text <> _itemPricelbl.Text Or _disc.Text <> _disclbl.Text Or _taxCode.SelectedValue <> _taxCodelbl.Text Or _wrhse.SelectedValue <> _wrhselbl.Text Or _uCOde.SelectedValue <> _uCOdelbl.Text Or _ocrcode.Text <> _ocrcodelbl.Text Or _ocrcode2.Text <> _ocrcodelbl2.Text Or _ocrcode3.Text <> _ocrcodelbl3.Text Or _ocrcode4.Text <> _ocrcodelbl4.Text Or _ocrcode5.Text <> _ocrcodelbl5.Text Or Trim(_itemname.Text) <> Trim(_itemnamelbl.Text) Or CDbl(_itemQty.Text) > 0 Then
                            If IsNumeric(_itemQty.Text) = False Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(_Itemcd, "'", ""), "Invalid quantity")
                                Exit Sub
                            End If
                            ' Unlike the FG branch, this branch also rechecks items per unit,
                            ' which the CDbl on that box further down needs.
                            If IsNumeric(_ItemsPerUnittxt.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Items per Unit for item code " & Replace(_Itemcd, "'", ""), "Invalid Items per Unit")
                                Exit Sub
                            End If
                            If IsNumeric(_itemPrice.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(_Itemcd, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If
                            If IsNumeric(_disc.Text) = False Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(_Itemcd, "'", ""), "Invalid Discount %")
                                Exit Sub
                            End If

                            Dim vExchangeRate As Double = 0
                            If cboCurrency.SelectedValue = "PHP" Then
                                vExchangeRate = CDbl(_itemPrice.Text)
                            Else
                                If IsNumeric(txtExchangeRate.Text) = False Then
                                    txtExchangeRate.Text = "1"
                                End If
                                If CDbl(txtExchangeRate.Text) = 0 Then
                                    txtExchangeRate.Text = "1"
                                End If
                                vExchangeRate = CDbl(_itemPrice.Text) * CDbl(txtExchangeRate.Text)
                            End If
                            Dim _invqTY As Double = 1
                            Dim _uomCode As String = ""
                            Dim _invuomCode As String = ""
                            Dim _salchrg As Double = 0
                            Dim _taxCodeStr As String = ""
                            Dim _taxOption As String = ""
                            Dim _taxRate As Double = 0
                            Dim _taxValue As Double = 0
                            Dim _currCode As String = "PHP"
                            Dim _lineTotal As Double = 0
                            Dim _lineTotalFC As Double = 0
                            Dim _wtaxCode As String = ""
                            Dim _wtaxAmt As Double = 0
                            Dim tbltax As New DataTable
                            sSQL = "select  ifnull(t.name,'') as taxName, " & _
                                "         ifnull((SELECT wTCode from customer where code='" & SqlText(txtCustomerCode.Text) & "'),'') as wTCode, " & _
                                "         ifnull(t.rate,'0') as rate From TaxGroup t where t.code = '" & Replace(Trim(_taxCode.SelectedValue), "'", "''") & "' "
                            tbltax = bp.GetSQLQuery(sSQL, Session("dbName"))
                            For Each tbltaxrw As DataRow In tbltax.Rows
                                _taxCodeStr = _taxCode.SelectedValue
                                _taxRate = tbltaxrw("rate")
                                _wtaxCode = tbltaxrw("wTCode")
                            Next
                            If Trim(_taxCodeStr) = "" Then
                                _taxOption = "E"
                            Else
                                _taxOption = "L"
                            End If
                            ' Same unit rules as the FG branch: empty units for services, and
                            ' either the typed UoM or the drop-down value before '<' for items.
                            If cboDocType.SelectedValue = "Service" Then ''for service invoices
                                _uomCode = ""
                                _invuomCode = ""
                                _invqTY = 1
                            Else
                                If _uCOdelbl.Text = "-1" Then
                                    _uomCode = Trim(_uCOdetxt.Text)
                                Else
                                    Dim _UoMarr As String() = _uCOde.SelectedValue.Split("<")
                                    _uomCode = _UoMarr(0)
                                End If
                                _invuomCode = _invtryUoM.Text
                                _invqTY = CDbl(_ItemsPerUnittxt.Text)
                            End If
                            ' Worked example for this branch: price 50, quantity 4 and discount 5%
                            ' give 200 × 0.05 = 10, leaving 190. With exclusive 12% VAT the tax is
                            ' 22.80 and the line total 212.80.
                            _salchrg = CDbl(_itemPrice.Text) * CDbl(_itemQty.Text) * (CDbl(_disc.Text) / 100)
                            If _taxRate > 0 And _taxOption = "L" Then
                                If UCase(_vatable.SelectedValue) = "Y" Then
                                    _taxValue = (CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg - (((CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg) / (1 + (_taxRate / 100)))
                                Else
                                    _taxValue = ((CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg) * (_taxRate / 100)
                                End If
                            Else
                                _taxValue = 0
                            End If

                            ' With base 190, exclusive VAT of 22.80 and a 1% rate: BaseType 'N'
                            ' gives 1.90, and any other BaseType gives (190 + 22.80) × 0.01 =
                            ' 2.128.
                            If _WtaxGrup.SelectedValue = "Y" Then
                                Dim tbl = New DataTable
                                sSQL = "Select Rate, " & _
                                    "       category, " & _
                                    "       BaseType " & _
                                    "FRom withholdingtax Where wtcode = '" & Replace(_wtaxCode, "'", "''") & "' " & _
                                    "   and effecDate < now() Order by effecdate desc Limit 1"
                                tbl = bp.GetSQLQuery(sSQL, Session("dbName"))
                                For Each r As DataRow In tbl.Rows
                                    If Trim(r("BaseType")) = "N" Then
                                        If UCase(_vatable.SelectedValue) = "Y" Then
                                            _wtaxAmt = ((CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg - _taxValue) * (CDbl(r("rate")) / 100)
                                        Else
                                            _wtaxAmt = ((CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg) * (CDbl(r("rate")) / 100)
                                        End If
                                    Else
                                        If UCase(_vatable.SelectedValue) = "Y" Then
                                            _wtaxAmt = ((CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg) * (CDbl(r("rate")) / 100)
                                        Else
                                            _wtaxAmt = ((CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg + _taxValue) * (CDbl(r("rate")) / 100)
                                        End If
                                    End If
                                    If Trim(r("category")) = "I" Then
                                        _wtaxAmt = _wtaxAmt
                                    Else
                                        _wtaxAmt = _wtaxAmt
                                    End If
                                Next
                            Else
                                _wtaxAmt = 0
                            End If

                            If UCase(_vatable.SelectedValue) = "Y" Then
                                _lineTotal = (CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg
                            Else
                                _lineTotal = (CDbl(_itemPrice.Text) * CDbl(_itemQty.Text)) - _salchrg + _taxValue
                            End If
                            ' The same header rate converts the total, so a rate changed on the
                            ' header is applied to every saved line on Apply.
                            _lineTotalFC = _lineTotal * CDbl(txtExchangeRate.Text)

                            ' Same columns as the FG update, except the custom-field fragment
                            ' comes after taxCode instead of before ItemsPerUnit. Column order
                            ' inside SET does not change the result.
                            sSQL = "Update invoicel set  " & _
                               " itemnm = '" & SqlText(Trim(_itemname.Text)) & "', " & _
                               "   unitprice = '" & CDbl(_itemPrice.Text) & "', " & _
                               "   currencyCode  = '" & _currCode & "', " & _
                               "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                               "   qty = '" & CDbl(_itemQty.Text) & "', " & _
                               "   wrhse = '" & Replace(_wrhse.SelectedValue, "'", "''") & "', " & _
                               "    UoMCode = '" & SqlText(_uomCode) & "', " & _
                               "   discount = '" & CDbl(_disc.Text) & "', " & _
                               "   inventoryUOM = '" & Replace(_invuomCode, "'", "''") & "', " & _
                               "   ItemsPerUnit = '" & _invqTY & "', " & _
                               "   taxCode = '" & Replace(_taxCodeStr, "'", "''") & "', " & _
                               ucfsql & _
                               "   taxAmount = '" & _taxValue & "', " & _
                               "   lineTotalLocal = '" & _lineTotal & "', " & _
                               "   lineCurrency = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                               "   lineTotalForeign = '" & _lineTotalFC & "', " & _
                               "   Wtax = '" & Replace(_WtaxGrup.SelectedValue, "'", "''") & "', " & _
                               "   WtaxAmount = '" & _wtaxAmt & "', " & _
                               "   vatinc = '" & Replace(_vatable.SelectedValue, "'", "''") & "', " & _
                               "   ocrCode = '" & Trim(SqlText(_ocrcode.Text)) & "', " & _
                               "  ocrCode2 = '" & Trim(SqlText(_ocrcode2.Text)) & "', " & _
                               "  ocrCode3 = '" & Trim(SqlText(_ocrcode3.Text)) & "', " & _
                               "  ocrCode4 = '" & Trim(SqlText(_ocrcode4.Text)) & "', " & _
                               "  ocrCode5 = '" & Trim(SqlText(_ocrcode5.Text)) & "' " & _
                               "where invlID = '" & Replace(uid, "'", "''") & "' "
                            ' No component rescale follows, since this line is not a BOM header.
                            bp.RunSQL(sSQL, Session("dbName"))
                        End If
                    End If
                End If
            End If
        Next

        ' Discount lines are rebuilt only for item documents. For services the old discount lines
        ' stay deleted and none are inserted.
        If cboDocType.SelectedValue = "Item" Then
            Dim _dt As New DataTable
            ' An empty transNo means a draft, so the rows are those of this branch and user with
            ' an empty transno and line status. Both queries drop 'RM' component rows, so
            ' discounts are based only on plain lines and BOM headers. Both also sort by the three
            ' ocr codes, so each code combination forms one unbroken run.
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
                    "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                    " else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                    "       p.lineCurrency, " & _
                    "       p.currencyCode, " & _
                    "       p.wrhse, " & _
                    "       p.invlID as id, " & _
                    "       p.ocrCode , " & _
                    "       p.ocrCode2, " & _
                    "       p.ocrCode3" & _
                    " From invoicel p Left Join Item I on p.itemcd = I.itmcode where p.transno='' " & _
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
                ' For a saved transaction, neither branch, user nor line status filters the rows.
                ' The discount lines inserted below still get an empty transno.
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
                    "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                    " else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                    "       p.lineCurrency, " & _
                    "       p.currencyCode, " & _
                    "       p.wrhse, " & _
                    "       p.invlID as id, " & _
                    "       p.ocrCode, " & _
                    "       p.ocrCode2, " & _
                    "       p.ocrCode3" & _
                    " From invoicel p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & Session("transNo") & "' " & _
                    "       and ( " & _
                    "                (ifnull(p.bomID,'0') = 0) " & _
                    "                or " & _
                    "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                    "           ) " & _
                    "Order by p.ocrCode, p.ocrCode2, p.ocrCode3 "
            End If
            _dt = bp.GetSQLQuery(sSQL, Session("dbName"))
            Dim ntruocr As String = ""
            Dim ntruocr2 As String = ""
            Dim ntruocr3 As String = ""
            ' ntruocr, ntruocr2 and ntruocr3 hold the ocr codes of the group being summed.
            ' ntruFirst lets the first row open the first group without flushing anything.
            Dim ntruFirst As Boolean = True
            For Each inr As DataRow In _dt.Rows
                ' uprice arrives as text formatted by MySQL FORMAT with six decimals, and CDbl
                ' turns it back into a number.
                Dim tlprice As Double = CDbl(inr("uprice"))
                Dim origprice As Double = CDbl(inr("uprice"))
                Dim qty As Double = CDbl(inr("qty"))
                Dim discRate As Double = 0
                Dim discAmount As Double = 0
                ' discAmount is the row's gross (price × quantity) and stays fixed for 'GROSS'
                ' bases. origprice starts at the same value and shrinks after each discount for
                ' 'NET' bases: price 100 × quantity 2 gives 200 for both.
                discAmount = tlprice * qty
                origprice = discAmount

                If ntruFirst Then
                    ntruFirst = False
                    ntruocr = inr("ocrCode")
                    ntruocr2 = inr("ocrCode2")
                    ntruocr3 = inr("ocrCode3")
                Else
                    ' A change in any of the three trimmed codes ends the current group. Its
                    ' totals are written as discount lines under the previous codes, the totals
                    ' are reset, and the new codes are stored; only then is the current row's
                    ' discount added. Rows A, A, B give one set of lines for A here and one for B
                    ' after the loop.
                    If (Trim(ntruocr) <> Trim(inr("ocrCode"))) Or (Trim(ntruocr2) <> Trim(inr("ocrCode2"))) Or (Trim(ntruocr3) <> Trim(inr("ocrCode3"))) Then
                        If Trim(_disc1bases) <> "" Then
                            ' Inserts the discount for item name 1 as one line. unitprice is the
                            ' positive amount and qty is -1, so the line total is the negated
                            ' amount: 20 becomes -20 in lineTotalLocal and -40 in lineTotalForeign
                            ' at rate 2. The codes come from the earliest ITEM row with that name;
                            ' if none exists, the SELECT yields nothing and no line is inserted.
                            sSQL = "Insert Into invoicel ( " & _
                                "transno, " & _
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
                                " taxCode," & _
                                " taxAmount " & _
                                " ) " & _
                                "   SELECT         '', " & _
                                "       '" & Session("brcode") & "', " & _
                                "       '" & Session("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(_disc1bases), "'", "''") & "', " & _
                                "       '" & _disc1Amt & "', " & _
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
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc1Amt * -1), ((_disc1Amt * -1) + (_disc1Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc1Amt * -1), ((_disc1Amt * -1) + (_disc1Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                                "       '" & Replace(ntruocr, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                                "       '" & _discTaxCode & "', " & _
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc1Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(_disc1bases), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            bp.RunSQL(sSQL, Session("dbName"))
                        End If

                        If Trim(_disc2bases) <> "" Then
                            ' Same insert for discount item 2 with its own total. A group in which
                            ' this total stayed 0 still gets a line, with a zero amount.
                            sSQL = "Insert Into invoicel ( " & _
                                "transno, " & _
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
                                " taxCode," & _
                                " taxAmount " & _
                                " ) " & _
                                "   SELECT         '', " & _
                                "       '" & Session("brcode") & "', " & _
                                "       '" & Session("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(_disc2bases), "'", "''") & "', " & _
                                "       '" & _disc2Amt & "', " & _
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
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc2Amt * -1), ((_disc2Amt * -1) + (_disc2Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc2Amt * -1), ((_disc2Amt * -1) + (_disc2Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                                "       '" & Replace(ntruocr, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                                "       '" & _discTaxCode & "', " & _
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc2Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(_disc2bases), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            bp.RunSQL(sSQL, Session("dbName"))
                        End If


                        If Trim(_disc3bases) <> "" Then
                            ' Item 3 line. Each discount line is tagged with bomID '0' and class
                            ' 'FG', so the read queries above treat it as an ordinary line; its
                            ' quantity of -1 keeps it out of the sums.
                            sSQL = "Insert Into invoicel ( " & _
                                "transno, " & _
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
                                " taxCode," & _
                                " taxAmount " & _
                                " ) " & _
                                "   SELECT         '', " & _
                                "       '" & Session("brcode") & "', " & _
                                "       '" & Session("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(_disc3bases), "'", "''") & "', " & _
                                "       '" & _disc3Amt & "', " & _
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
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc3Amt * -1), ((_disc3Amt * -1) + (_disc3Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc3Amt * -1), ((_disc3Amt * -1) + (_disc3Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                                "       '" & Replace(ntruocr, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                                "       '" & _discTaxCode & "', " & _
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc3Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(_disc3bases), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            bp.RunSQL(sSQL, Session("dbName"))
                        End If

                        If Trim(_disc4bases) <> "" Then
                            ' Item 4 line. The warehouse written is the header warehouse, not that
                            ' of any row in the group.
                            sSQL = "Insert Into invoicel ( " & _
                                "transno, " & _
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
                                " taxCode," & _
                                " taxAmount " & _
                                " ) " & _
                                "   SELECT         '', " & _
                                "       '" & Session("brcode") & "', " & _
                                "       '" & Session("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(_disc4bases), "'", "''") & "', " & _
                                "       '" & _disc4Amt & "', " & _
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
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc4Amt * -1), ((_disc4Amt * -1) + (_disc4Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc4Amt * -1), ((_disc4Amt * -1) + (_disc4Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                                "       '" & Replace(ntruocr, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                                "       '" & _discTaxCode & "', " & _
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc4Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(_disc4bases), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            bp.RunSQL(sSQL, Session("dbName"))
                        End If
                        If Trim(_disc5base) <> "" Then
                            ' Item 5 line. Items 5 to 8 only carry amounts routed from discounts 1
                            ' to 4 when earlier names are empty. With names 1 to 4 all set,
                            ' _disc5Amt stays 0 and the line is written with a zero amount.
                            sSQL = "Insert Into invoicel ( " & _
                                "transno, " & _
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
                                " taxCode," & _
                                " taxAmount " & _
                                " ) " & _
                                "   SELECT         '', " & _
                                "       '" & Session("brcode") & "', " & _
                                "       '" & Session("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(_disc5base), "'", "''") & "', " & _
                                "       '" & _disc5Amt & "', " & _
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
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc5Amt * -1), ((_disc5Amt * -1) + (_disc5Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc5Amt * -1), ((_disc5Amt * -1) + (_disc5Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                                "       '" & Replace(ntruocr, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                                "       '" & _discTaxCode & "', " & _
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc5Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(_disc5base), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            bp.RunSQL(sSQL, Session("dbName"))
                        End If
                        If Trim(_disc6base) <> "" Then
                            ' Item 6 line. The tax code written is _discTaxCode, which is empty in
                            ' this method.
                            sSQL = "Insert Into invoicel ( " & _
                                "transno, " & _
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
                                " taxCode," & _
                                " taxAmount " & _
                                " ) " & _
                                "   SELECT         '', " & _
                                "       '" & Session("brcode") & "', " & _
                                "       '" & Session("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(_disc6base), "'", "''") & "', " & _
                                "       '" & _disc6Amt & "', " & _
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
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc6Amt * -1), ((_disc6Amt * -1) + (_disc6Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc6Amt * -1), ((_disc6Amt * -1) + (_disc6Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                                "       '" & Replace(ntruocr, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                                "       '" & _discTaxCode & "', " & _
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc6Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(_disc6base), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            bp.RunSQL(sSQL, Session("dbName"))
                        End If
                        If Trim(_disc7base) <> "" Then
                            ' Item 7 line. The ocr codes come from the stored group codes, not
                            ' from the current row, because the current row already belongs to the
                            ' next group.
                            sSQL = "Insert Into invoicel ( " & _
                                "transno, " & _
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
                                " taxCode," & _
                                " taxAmount " & _
                                " ) " & _
                                "   SELECT         '', " & _
                                "       '" & Session("brcode") & "', " & _
                                "       '" & Session("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(_disc7base), "'", "''") & "', " & _
                                "       '" & _disc7Amt & "', " & _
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
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc7Amt * -1), ((_disc7Amt * -1) + (_disc7Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc7Amt * -1), ((_disc7Amt * -1) + (_disc7Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                                "       '" & Replace(ntruocr, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                                "       '" & _discTaxCode & "', " & _
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc7Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(_disc7base), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            bp.RunSQL(sSQL, Session("dbName"))
                        End If
                        If Trim(_disc8base) <> "" Then
                            ' Item 8 line, the last insert of the flush for the ending group.
                            sSQL = "Insert Into invoicel ( " & _
                                "transno, " & _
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
                                " taxCode," & _
                                " taxAmount " & _
                                " ) " & _
                                "   SELECT         '', " & _
                                "       '" & Session("brcode") & "', " & _
                                "       '" & Session("usercd") & "', " & _
                                "       itmcode, " & _
                                "       itmcode, " & _
                                "       '" & Replace(Trim(_disc8base), "'", "''") & "', " & _
                                "       '" & _disc8Amt & "', " & _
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
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc8Amt * -1), ((_disc8Amt * -1) + (_disc8Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                                "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                                "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc8Amt * -1), ((_disc8Amt * -1) + (_disc8Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                                "       '" & Replace(ntruocr, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                                "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                                "       '" & _discTaxCode & "', " & _
                                "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc8Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                                "   From ITEM  " & _
                                "   Where itmnme = '" & Replace(Trim(_disc8base), "'", "''") & "' order by dtadded limit 1 " & _
                                "  "
                            bp.RunSQL(sSQL, Session("dbName"))
                        End If

                        ' Totals are cleared so the next group starts at zero; the current row's
                        ' discounts are added after this block.
                        _disc1Amt = 0
                        _disc2Amt = 0
                        _disc3Amt = 0
                        _disc4Amt = 0
                        _disc5Amt = 0
                        _disc6Amt = 0
                        _disc7Amt = 0
                        _disc8Amt = 0

                        ' The current row's codes become the new group's codes, used by the next
                        ' flush.
                        ntruocr = inr("ocrCode")
                        ntruocr2 = inr("ocrCode2")
                        ntruocr3 = inr("ocrCode3")
                    End If
                End If

                ' Rows with quantity 0 or below, including discount lines with quantity -1, add
                ' nothing to the totals.
                If qty > 0 Then
                    If _disc1 > 0 Then
                        ' Discount 1 has no Case Else, but discRate starts at 0 for every row, so
                        ' an unknown basis also yields 0. 'GROSS' uses the row gross; 'NET' uses
                        ' the remaining amount, which for the first discount equals the gross: 10%
                        ' of 200 is 20, leaving 180.
                        Select Case UCase(Trim(_disc1base))
                            Case Is = "GROSS"
                                discRate = discAmount * (_disc1 / 100)
                            Case Is = "NET"
                                discRate = origprice * (_disc1 / 100)
                        End Select
                        origprice = origprice - discRate

                        ' The amount goes to the first discount item that has a name, starting
                        ' from its own number. With BPGroup1 empty and BPGroup2 set, discount 1 is
                        ' added to item 2's total. If no later name is set either, the amount is
                        ' dropped.
                        If Trim(_disc1bases) <> "" Then
                            _disc1Amt = _disc1Amt + discRate
                        ElseIf Trim(_disc2bases) <> "" Then
                            _disc2Amt = _disc2Amt + discRate
                        ElseIf Trim(_disc3bases) <> "" Then
                            _disc3Amt = _disc3Amt + discRate
                        ElseIf Trim(_disc4bases) <> "" Then
                            _disc4Amt = _disc4Amt + discRate
                        ElseIf Trim(_disc5base) <> "" Then
                            _disc5Amt = _disc5Amt + discRate
                        ElseIf Trim(_disc6base) <> "" Then
                            _disc6Amt = _disc6Amt + discRate
                        ElseIf Trim(_disc7base) <> "" Then
                            _disc7Amt = _disc7Amt + discRate
                        ElseIf Trim(_disc8base) <> "" Then
                            _disc8Amt = _disc8Amt + discRate
                        End If
                    End If

                    ' Discount 2 is taken after discount 1: 5% 'NET' on the remaining 180 gives 9,
                    ' leaving 171, while 'GROSS' would give 5% of 200 = 10. Any other basis gives
                    ' 0 via Case Else.
                    If _disc2 > 0 Then
                        Select Case UCase(Trim(_disc2base))
                            Case Is = "GROSS"
                                discRate = discAmount * (_disc2 / 100)
                            Case Is = "NET"
                                discRate = origprice * (_disc2 / 100)
                            Case Else
                                discRate = 0
                        End Select
                        origprice = origprice - discRate

                        ' Routing starts at item 2, so discount 2 can never reach item 1's total.
                        If Trim(_disc2bases) <> "" Then
                            _disc2Amt = _disc2Amt + discRate
                        ElseIf Trim(_disc3bases) <> "" Then
                            _disc3Amt = _disc3Amt + discRate
                        ElseIf Trim(_disc4bases) <> "" Then
                            _disc4Amt = _disc4Amt + discRate
                        ElseIf Trim(_disc5base) <> "" Then
                            _disc5Amt = _disc5Amt + discRate
                        ElseIf Trim(_disc6base) <> "" Then
                            _disc6Amt = _disc6Amt + discRate
                        ElseIf Trim(_disc7base) <> "" Then
                            _disc7Amt = _disc7Amt + discRate
                        ElseIf Trim(_disc8base) <> "" Then
                            _disc8Amt = _disc8Amt + discRate
                        End If
                    End If

                    ' Discount 3 continues the chain: 'NET' uses what discounts 1 and 2 left (171
                    ' in the example), and 'GROSS' still uses the full 200.
                    If _disc3 > 0 Then
                        Select Case UCase(Trim(_disc3base))
                            Case Is = "GROSS"
                                discRate = discAmount * (_disc3 / 100)
                            Case Is = "NET"
                                discRate = origprice * (_disc3 / 100)
                            Case Else
                                discRate = 0
                        End Select
                        origprice = origprice - discRate

                        ' Routed from item 3 onward, so items 1 and 2 never receive discount 3.
                        If Trim(_disc3bases) <> "" Then
                            _disc3Amt = _disc3Amt + discRate
                        ElseIf Trim(_disc4bases) <> "" Then
                            _disc4Amt = _disc4Amt + discRate
                        ElseIf Trim(_disc5base) <> "" Then
                            _disc5Amt = _disc5Amt + discRate
                        ElseIf Trim(_disc6base) <> "" Then
                            _disc6Amt = _disc6Amt + discRate
                        ElseIf Trim(_disc7base) <> "" Then
                            _disc7Amt = _disc7Amt + discRate
                        ElseIf Trim(_disc8base) <> "" Then
                            _disc8Amt = _disc8Amt + discRate
                        End If
                    End If

                    ' Discount 4 is last. After it, origprice holds the fully discounted amount of
                    ' the row, which is not stored anywhere.
                    If _disc4 > 0 Then
                        Select Case UCase(Trim(_disc4base))
                            Case Is = "GROSS"
                                discRate = discAmount * (_disc4 / 100)
                            Case Is = "NET"
                                discRate = origprice * (_disc4 / 100)
                            Case Else
                                discRate = 0
                        End Select
                        origprice = origprice - discRate

                        ' Routed from item 4 onward; items 5 to 8 are reached only as fallbacks
                        ' when the earlier names are empty.
                        If Trim(_disc4bases) <> "" Then
                            _disc4Amt = _disc4Amt + discRate
                        ElseIf Trim(_disc5base) <> "" Then
                            _disc5Amt = _disc5Amt + discRate
                        ElseIf Trim(_disc6base) <> "" Then
                            _disc6Amt = _disc6Amt + discRate
                        ElseIf Trim(_disc7base) <> "" Then
                            _disc7Amt = _disc7Amt + discRate
                        ElseIf Trim(_disc8base) <> "" Then
                            _disc8Amt = _disc8Amt + discRate
                        End If
                    End If
                End If
            Next

            ' After the loop the last group still holds its totals, so it is flushed here under
            ' that group's codes. These inserts run even when no line was read; the amounts are
            ' then 0 and the ocr codes empty.
            If Trim(_disc1bases) <> "" Then
                sSQL = "Insert Into invoicel ( " & _
                    "transno, " & _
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
                    " taxCode," & _
                    " taxAmount " & _
                    " ) " & _
                    "   SELECT         '', " & _
                    "       '" & Session("brcode") & "', " & _
                    "       '" & Session("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(_disc1bases), "'", "''") & "', " & _
                    "       '" & _disc1Amt & "', " & _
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
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc1Amt * -1), ((_disc1Amt * -1) + (_disc1Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc1Amt * -1), ((_disc1Amt * -1) + (_disc1Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                    "       '" & Replace(ntruocr, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                    "       '" & _discTaxCode & "', " & _
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc1Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(_disc1bases), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                bp.RunSQL(sSQL, Session("dbName"))
            End If

            ' Final line for item 2 of the last group.
            If Trim(_disc2bases) <> "" Then
                sSQL = "Insert Into invoicel ( " & _
                    "transno, " & _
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
                    " taxCode," & _
                    " taxAmount " & _
                    " ) " & _
                    "   SELECT         '', " & _
                    "       '" & Session("brcode") & "', " & _
                    "       '" & Session("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(_disc2bases), "'", "''") & "', " & _
                    "       '" & _disc2Amt & "', " & _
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
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc2Amt * -1), ((_disc2Amt * -1) + (_disc2Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc2Amt * -1), ((_disc2Amt * -1) + (_disc2Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                    "       '" & Replace(ntruocr, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                    "       '" & _discTaxCode & "', " & _
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc2Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(_disc2bases), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                bp.RunSQL(sSQL, Session("dbName"))
            End If

            ' Final line for item 3. Its amount is the sum of every discount routed to item 3
            ' within the last group.
            If Trim(_disc3bases) <> "" Then
                sSQL = "Insert Into invoicel ( " & _
                    "transno, " & _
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
                    " taxCode," & _
                    " taxAmount " & _
                    " ) " & _
                    "   SELECT         '', " & _
                    "       '" & Session("brcode") & "', " & _
                    "       '" & Session("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(_disc3bases), "'", "''") & "', " & _
                    "       '" & _disc3Amt & "', " & _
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
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc3Amt * -1), ((_disc3Amt * -1) + (_disc3Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc3Amt * -1), ((_disc3Amt * -1) + (_disc3Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                    "       '" & Replace(ntruocr, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                    "       '" & _discTaxCode & "', " & _
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc3Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(_disc3bases), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                bp.RunSQL(sSQL, Session("dbName"))
            End If

            ' Final line for item 4 of the last group.
            If Trim(_disc4bases) <> "" Then
                sSQL = "Insert Into invoicel ( " & _
                    "transno, " & _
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
                    " taxCode," & _
                    " taxAmount " & _
                    " ) " & _
                    "   SELECT         '', " & _
                    "       '" & Session("brcode") & "', " & _
                    "       '" & Session("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(_disc4bases), "'", "''") & "', " & _
                    "       '" & _disc4Amt & "', " & _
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
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc4Amt * -1), ((_disc4Amt * -1) + (_disc4Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc4Amt * -1), ((_disc4Amt * -1) + (_disc4Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                    "       '" & Replace(ntruocr, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                    "       '" & _discTaxCode & "', " & _
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc4Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(_disc4bases), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                bp.RunSQL(sSQL, Session("dbName"))
            End If

            ' Final line for item 5, non-zero only through fallback routing.
            If Trim(_disc5base) <> "" Then
                sSQL = "Insert Into invoicel ( " & _
                    "transno, " & _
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
                    " taxCode," & _
                    " taxAmount " & _
                    " ) " & _
                    "   SELECT         '', " & _
                    "       '" & Session("brcode") & "', " & _
                    "       '" & Session("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(_disc5base), "'", "''") & "', " & _
                    "       '" & _disc5Amt & "', " & _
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
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc5Amt * -1), ((_disc5Amt * -1) + (_disc5Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc5Amt * -1), ((_disc5Amt * -1) + (_disc5Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                    "       '" & Replace(ntruocr, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                    "       '" & _discTaxCode & "', " & _
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc5Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(_disc5base), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                bp.RunSQL(sSQL, Session("dbName"))
            End If

            ' Final line for item 6, non-zero only through fallback routing.
            If Trim(_disc6base) <> "" Then
                sSQL = "Insert Into invoicel ( " & _
                    "transno, " & _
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
                    " taxCode," & _
                    " taxAmount " & _
                    " ) " & _
                    "   SELECT         '', " & _
                    "       '" & Session("brcode") & "', " & _
                    "       '" & Session("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(_disc6base), "'", "''") & "', " & _
                    "       '" & _disc6Amt & "', " & _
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
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc6Amt * -1), ((_disc6Amt * -1) + (_disc6Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc6Amt * -1), ((_disc6Amt * -1) + (_disc6Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                    "       '" & Replace(ntruocr, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                    "       '" & _discTaxCode & "', " & _
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc6Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(_disc6base), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                bp.RunSQL(sSQL, Session("dbName"))
            End If

            ' Final line for item 7, non-zero only through fallback routing.
            If Trim(_disc7base) <> "" Then
                sSQL = "Insert Into invoicel ( " & _
                    "transno, " & _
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
                    " taxCode," & _
                    " taxAmount " & _
                    " ) " & _
                    "   SELECT         '', " & _
                    "       '" & Session("brcode") & "', " & _
                    "       '" & Session("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(_disc7base), "'", "''") & "', " & _
                    "       '" & _disc7Amt & "', " & _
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
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc7Amt * -1), ((_disc7Amt * -1) + (_disc7Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc7Amt * -1), ((_disc7Amt * -1) + (_disc7Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                    "       '" & Replace(ntruocr, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                    "       '" & _discTaxCode & "', " & _
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc7Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(_disc7base), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                bp.RunSQL(sSQL, Session("dbName"))
            End If

            ' Final line for item 8. It closes the rebuild, so after this point each discount item
            ' with a name has one line per ocr-code group.
            If Trim(_disc8base) <> "" Then
                sSQL = "Insert Into invoicel ( " & _
                    "transno, " & _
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
                    " taxCode," & _
                    " taxAmount " & _
                    " ) " & _
                    "   SELECT         '', " & _
                    "       '" & Session("brcode") & "', " & _
                    "       '" & Session("usercd") & "', " & _
                    "       itmcode, " & _
                    "       itmcode, " & _
                    "       '" & Replace(Trim(_disc8base), "'", "''") & "', " & _
                    "       '" & _disc8Amt & "', " & _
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
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc8Amt * -1), ((_disc8Amt * -1) + (_disc8Amt * ((_discTaxRate * -1) / 100)))) & "', " & _
                    "       '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " & _
                    "       '" & (IIf((_discTaxRate = 0 Or _VATOption = "E"), (_disc8Amt * -1), ((_disc8Amt * -1) + (_disc8Amt * ((_discTaxRate * -1) / 100)))) * CDbl(txtExchangeRate.Text)) & "', " & _
                    "       '" & Replace(ntruocr, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr2, "'", "''") & "', " & _
                    "       '" & Replace(ntruocr3, "'", "''") & "'," & _
                    "       '" & _discTaxCode & "', " & _
                    "       '" & IIf((_discTaxRate = 0 Or _VATOption = "E"), 0, (_disc8Amt * ((_discTaxRate * -1) / 100))) & "' " & _
                    "   From ITEM  " & _
                    "   Where itmnme = '" & Replace(Trim(_disc8base), "'", "''") & "' order by dtadded limit 1 " & _
                    "  "
                bp.RunSQL(sSQL, Session("dbName"))
            End If

        End If

        ' After all writes, the grid is reloaded through PopulateItems, so it shows the
        ' recalculated values and the new discount lines.
        PopulateItems(Nothing)
        ' Editing ends here: EnableDisableGvList(False) switches the grid back, the edit button is
        ' re-enabled, and Apply stays disabled until the next edit begins.
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False

    End Sub


End Class
