Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Data.Sql
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Saves the edited grid lines of an invoice into invoicel and rebuilds the customer's group
    ''' discount lines. The order of steps matters. The customer's discount settings are read first.
    ''' Discount lines left by an earlier run are deleted next. Each grid row is then validated and
    ''' rewritten. Only after that are the lines reloaded from the database and new discount lines
    ''' inserted for each department. A validation failure exits with a popup, but every delete and
    ''' update already run stays in place, because nothing in this method undoes them.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        'db helper
        Dim SQLString As String = ""
        ' The BasePage instance supplies GetSQLQuery and RunSQL. Every query and statement in this
        ' method goes through it, against the database named by the session's dbName entry.
        Dim helper As New BasePage

        ' Starts at 0, so the value stays 0 if no row reaches the tax lookup. Each row that finds
        ' its tax code later overwrites it, so the session keeps the rate of the last such row.
        Session.Item("taxrate") = 0

        ' With no rows there is nothing to update or discount, so the method stops before touching
        ' the database.
        If gvList.Rows.Count = 0 Then
            ShowPopupMessage("Kindly add an item before applying any changes.", "No Items in the list")
            Exit Sub
        End If

        ' The header default VAT-inclusive choice must be set before anything runs. The
        ' computations below read each row's own cboVATInc dropdown instead, so this check is only
        ' a gate.
        If cboDefVatInc.SelectedValue = "" Then
            ShowPopupMessage("Please select default vat inc.", "No default vat inc")
            Exit Sub
        End If

        ' The customer code is read once here for the defaults query. The later lookups re-read
        ' the text box directly.
        Dim customercode As String = txtCustomerCode.Text

        ' Each BPGroup value is matched against item names (itmnme) to find the item used for that
        ' group's discount line. A blank or spaces-only value switches the group off for both the
        ' deletes and the inserts.
        Dim BPGroup1 As String = ""
        Dim BPGroup2 As String = ""
        Dim BPGroup3 As String = ""
        Dim BPGroup4 As String = ""
        Dim BPGroup5 As String = ""
        Dim BPGroup6 As String = ""
        Dim BPGroup7 As String = ""
        Dim BPGroup8 As String = ""

        ' Discount percentages applied in tiers to every positive-quantity line. A value of 0 or
        ' less skips that tier entirely.
        Dim U_Disc1 As Double = 0
        Dim U_Disc2 As Double = 0
        Dim U_Disc3 As Double = 0
        Dim U_Disc4 As Double = 0

        ' Base style for each tier, compared after Trim and UCase. "GROSS" takes the percentage of
        ' the line's gross amount. "NET" takes it of what is left after earlier tiers. Any other
        ' value gives no discount for that tier.
        Dim U_Discbase1 As String = ""
        Dim U_Discbase2 As String = ""
        Dim U_Discbase3 As String = ""
        Dim U_Discbase4 As String = ""

        Dim dt As New DataTable

        ' Discount totals per group for the department currently being scanned. They are written
        ' out as discount lines at each department break and once more after the last line, and
        ' are reset to 0 after each break.
        Dim Grp1Amt As Double = 0
        Dim Grp2Amt As Double = 0
        Dim Grp3Amt As Double = 0
        Dim Grp4Amt As Double = 0
        Dim Grp5Amt As Double = 0
        Dim Grp6Amt As Double = 0
        Dim Grp7Amt As Double = 0
        Dim Grp8Amt As Double = 0
        Dim u_cost_center As String = ""
        Dim u_sales_empCode As String = ""
        Dim u_brand As String = ""
        Dim WTaxCode As String = ""
        Dim exchangeRate As Double = 0
        Dim lineCurrency As String = "E"

        'check default details
        SQLString = "SELECT c.BPGroup1, " & _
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
                    "       IFNULL((select s.U_SalesEmpCode from salesemp s join customer ct on ct.slpcode=s.sempcd where ct.code = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "'),'') as U_SalesEmpCode, " & _
                    "       'ALL' as u_brand" & _
                    " From customer c Where c.code = '" & MySqlHelper.EscapeString(customercode) & "'"

        ' Only the first returned row is read, because of the Exit For. If the customer code
        ' matches nothing, every group stays blank and every tier stays 0. In that case no lines
        ' are deleted and no discount lines are inserted.
        dt = helper.GetSQLQuery(SQLString, Session.Item("dbName"))
        For Each row In dt.Rows
            BPGroup1 = row("BPGroup1")
            BPGroup2 = row("BPGroup2")
            BPGroup3 = row("BPGroup3")
            BPGroup4 = row("BPGroup4")
            BPGroup5 = row("BPGroup5")
            BPGroup6 = row("BPGroup6")
            BPGroup7 = row("BPGroup7")
            BPGroup8 = row("BPGroup8")
            U_Disc1 = row("U_Disc1")
            U_Disc2 = row("U_Disc2")
            U_Disc3 = row("U_Disc3")
            U_Disc4 = row("U_Disc4")
            U_Discbase1 = row("U_Discbase1")
            U_Discbase2 = row("U_Discbase2")
            U_Discbase3 = row("U_Discbase3")
            U_Discbase4 = row("U_Discbase4")
            u_cost_center = row("u_cost_center")
            u_sales_empCode = row("U_SalesEmpCode")
            u_brand = row("u_brand")
            Exit For
        Next

        ' Removes the group 1 discount line left by an earlier run, so applying twice does not
        ' stack discounts. The delete is limited to the session's transaction, branch and user. It
        ' targets the earliest-added item whose name equals the group value. For a new document
        ' transNo is empty, so it matches the draft lines stored with an empty transNo.
        If Trim(BPGroup1) <> "" Then
            SQLString = "Delete from invoicel " & _
                        "Where transNo='" & Session.Item("transNo") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup1, "'", "''") & "' order by dtadded limit 1) "
            helper.RunSQL(SQLString, Session.Item("dbName"))
        End If

        ' Groups are handled independently. A blank group 1 does not stop the group 2 delete, and
        ' each non-blank group issues its own statement.
        If Trim(BPGroup2) <> "" Then
            SQLString = "Delete from invoicel " & _
                        "Where transNo='" & Session.Item("transNo") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup2, "'", "''") & "' order by dtadded limit 1) "
            helper.RunSQL(SQLString, Session.Item("dbName"))
        End If

        ' If two groups name the same item, the first delete removes the shared lines and the
        ' later one finds nothing more to remove.
        If Trim(BPGroup3) <> "" Then
            SQLString = "Delete from invoicel " & _
                        "Where transNo='" & Session.Item("transNo") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup3, "'", "''") & "' order by dtadded limit 1) "
            helper.RunSQL(SQLString, Session.Item("dbName"))
        End If

        ' Single quotes in the group name are doubled inside the literal, so a name containing an
        ' apostrophe still compares equal to itmnme.
        If Trim(BPGroup4) <> "" Then
            SQLString = "Delete from invoicel " & _
                        "Where transNo='" & Session.Item("transNo") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup4, "'", "''") & "' order by dtadded limit 1) "
            helper.RunSQL(SQLString, Session.Item("dbName"))
        End If

        ' The item lookup sorts by dtadded and keeps one row. When several items share the group's
        ' name, only the earliest-added item's code is matched.
        If Trim(BPGroup5) <> "" Then
            SQLString = "Delete from invoicel " & _
                        "Where transNo='" & Session.Item("transNo") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup5, "'", "''") & "' order by dtadded limit 1) "
            helper.RunSQL(SQLString, Session.Item("dbName"))
        End If

        If Trim(BPGroup6) <> "" Then
            SQLString = "Delete from invoicel " & _
                        "Where transNo='" & Session.Item("transNo") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup6, "'", "''") & "' order by dtadded limit 1) "
            helper.RunSQL(SQLString, Session.Item("dbName"))
        End If

        If Trim(BPGroup7) <> "" Then
            SQLString = "Delete from invoicel " & _
                        "Where transNo='" & Session.Item("transNo") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup7, "'", "''") & "' order by dtadded limit 1) "
            helper.RunSQL(SQLString, Session.Item("dbName"))
        End If

        ' All eight deletes finish before the grid loop. Because of this, the reload further down
        ' does not see the discount lines of earlier runs.
        If Trim(BPGroup8) <> "" Then
            SQLString = "Delete from invoicel " & _
                        "Where transNo='" & Session.Item("transNo") & "' " & _
                        "       and brCode = '" & Session.Item("brcode") & "'" & _
                        "       and usercd = '" & Session.Item("usercd") & "'" & _
                        "       and itemcd = (select itmcode from item where itmnme = '" & Replace(BPGroup8, "'", "''") & "' order by dtadded limit 1) "
            helper.RunSQL(SQLString, Session.Item("dbName"))
        End If


        'start updating the values
        For Each gRow As GridViewRow In gvList.Rows
            ' Header and footer rows of the grid are skipped. Only data rows carry the line
            ' controls read below.
            If gRow.RowType = DataControlRowType.DataRow Then
                ' The item code comes from the second cell's text. It is used only in the error
                ' messages below, with quotes stripped.
                Dim itemcd As String = gRow.Cells(1).Text
                ' Editable controls come in pairs: the TextBox or DropDownList holds what the user
                ' entered, and the matching Label holds the value the row was bound with. The
                ' change tests further down compare each pair.
                Dim txtgvDescription As TextBox = TryCast(gRow.Cells(0).FindControl("txtDescription"), TextBox)
                Dim lblgvDescription As Label = TryCast(gRow.Cells(0).FindControl("lblDescription"), Label)
                Dim txtUnitPrice As TextBox = TryCast(gRow.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim lblUnitPrice As Label = TryCast(gRow.Cells(0).FindControl("lblUnitPrice"), Label)
                Dim txtItemQty As TextBox = TryCast(gRow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemQty As Label = TryCast(gRow.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblBomClass As Label = TryCast(gRow.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(gRow.Cells(0).FindControl("lblBomID"), Label)
                Dim cboTaxCode As DropDownList = TryCast(gRow.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim lblTaxCode As Label = TryCast(gRow.Cells(0).FindControl("lblTaxCode"), Label)
                Dim cbogvUoM As DropDownList = TryCast(gRow.Cells(0).FindControl("cboGvUom"), DropDownList)
                Dim lblUoM As Label = TryCast(gRow.Cells(0).FindControl("lblUOM"), Label)
                Dim txtUoM As TextBox = gRow.Cells(0).FindControl("txtUOM")
                Dim lblItemsPerUnit As Label = gRow.Cells(0).FindControl("lblItemsPerUnit")
                Dim txtItemsPerUnit As TextBox = gRow.Cells(0).FindControl("txtItemsPerUnit")
                'get the warehouse
                Dim cboWhse As DropDownList = TryCast(gRow.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                ' The warehouse label is compared with the dropdown in the change tests. The
                ' dropdown's value is what gets stored in wrhse.
                Dim lblWrhse As Label = TryCast(gRow.Cells(0).FindControl("lblWrhse"), Label)
                Dim txtgvDiscount As TextBox = TryCast(gRow.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim lblgvDiscount As Label = TryCast(gRow.Cells(0).FindControl("lblDiscount"), Label)
                Dim txtgvDiscountAmount As TextBox = TryCast(gRow.Cells(0).FindControl("txtDiscountAmount"), TextBox)
                Dim lblDiscountAmount As Label = TryCast(gRow.Cells(0).FindControl("lblDiscountAmount"), Label)

                ' Keeps the discount percent and discount amount consistent before anything is
                ' saved. Both must be numeric, or neither is touched. The text values are
                ' converted implicitly to numbers for the comparisons and the arithmetic.
                If IsNumeric(txtgvDiscount.Text) AndAlso IsNumeric(txtgvDiscountAmount.Text) Then
                    If txtgvDiscount.Text > 0 Then
                        If txtgvDiscountAmount.Text = 0 OrElse txtgvDiscount.Text <> lblgvDiscount.Text Then
                            ' A new or changed percentage takes priority. With a unit price of 200
                            ' and 5 entered, the amount becomes 200 * (5 / 100) = 10.
                            txtgvDiscountAmount.Text = txtUnitPrice.Text * (txtgvDiscount.Text / 100)
                        Else
                            ' An unchanged percentage with a non-zero amount means the amount was
                            ' edited, so the percentage is recomputed. An amount of 15 on a price
                            ' of 200 gives 7.5.
                            txtgvDiscount.Text = (txtgvDiscountAmount.Text / txtUnitPrice.Text) * 100
                        End If
                    Else
                        ' With no percentage entered, an amount alone sets the percentage. An
                        ' amount of 20 on a price of 200 gives 10.
                        If txtgvDiscountAmount.Text > 0 Then
                            txtgvDiscount.Text = (txtgvDiscountAmount.Text / txtUnitPrice.Text) * 100
                        End If
                    End If
                End If

                ' These three labels are read from the sixteenth cell. lblID carries the invlID
                ' that both UPDATE statements use as their key.
                Dim itemGroup As Label = TryCast(gRow.Cells(15).FindControl("lblItemGroup"), Label)
                Dim inventoryUoM As Label = TryCast(gRow.Cells(15).FindControl("lblInventoryUoM"), Label)
                Dim lblID As Label = TryCast(gRow.Cells(15).FindControl("lblID"), Label)
                Dim rowID As String = lblID.Text

                'OCR
                Dim txtOCRCode As TextBox = TryCast(gRow.Cells(0).FindControl("txtOcrCode"), TextBox)
                ' Each line has five dimension codes. Each is compared with its label in the
                ' change tests and stored trimmed in ocrCode to ocrCode5. Only the first three
                ' later decide which department a discount line belongs to.
                Dim txtOCRCode2 As TextBox = TryCast(gRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOCRCode3 As TextBox = TryCast(gRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOCRCode4 As TextBox = TryCast(gRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOCRCode5 As TextBox = TryCast(gRow.Cells(0).FindControl("txtOcrCode5"), TextBox)
                Dim lblOCRCode1 As Label = TryCast(gRow.Cells(0).FindControl("lblOcrCode"), Label)
                Dim lblOCRCode2 As Label = TryCast(gRow.Cells(0).FindControl("lblOcrCode2"), Label)
                Dim lblOCRCode3 As Label = TryCast(gRow.Cells(0).FindControl("lblOcrCode3"), Label)
                Dim lblOCRCode4 As Label = TryCast(gRow.Cells(0).FindControl("lblOcrCode4"), Label)
                Dim lblOCRCode5 As Label = TryCast(gRow.Cells(0).FindControl("lblOcrCode5"), Label)

                ' A cboVATInc value of "Y" means the unit price already contains VAT, which
                ' switches the VAT, withholding and line total formulas below. A cboGvWtax value
                ' of "Y" turns withholding on for the line.
                Dim cboVatInc As DropDownList = TryCast(gRow.Cells(0).FindControl("cboVATInc"), DropDownList)
                Dim lblVatInc As Label = TryCast(gRow.Cells(0).FindControl("lblVATInc"), Label)
                Dim cboWtax As DropDownList = TryCast(gRow.Cells(0).FindControl("cboGvWtax"), DropDownList)
                Dim lblWtax As Label = TryCast(gRow.Cells(0).FindControl("lblGvWtax"), Label)

                '15 Aug 2018
                Dim txtADetail As TextBox = TryCast(gRow.Cells(0).FindControl("txtADetail"), TextBox)
                ' These two values are saved trimmed and escaped into U_ADetail and WarrntTmpl,
                ' with no validation.
                Dim lblADetail As Label = TryCast(gRow.Cells(0).FindControl("lblADetail"), Label)
                Dim txtWarranty As TextBox = TryCast(gRow.Cells(0).FindControl("txtWarranty"), TextBox)

                ' Collects "U_alias = 'value'," pieces for the line's custom fields. The string is
                ' spliced into the SET list just before ocrCode, so every piece must end in a
                ' comma.
                Dim txtUserFields As String = ""
                '19 July 2018
                Dim dtCustomFields As New DataTable
                ' Re-read for each grid row. Its rows supply dataType, validationType, aliasID and
                ' descr. The matching control is found by the name "txtU_" or "cboU_" followed by
                ' the alias.
                dtCustomFields = CustomFields(g_TableNameLine)

                ' A field whose dataType is neither "A" nor "N" adds no piece, so its column is
                ' left unchanged by the UPDATE.
                For Each dRow In dtCustomFields.Rows
                    ' Alphanumeric fields are stored as entered. Validation type "N" means a free
                    ' TextBox, and "V" means a DropDownList of allowed values.
                    If dRow.Item("dataType") = "A" Then
                        Select Case dRow("validationType")
                            Case "N"
                                Dim txtCF As TextBox = TryCast(gRow.Cells(0).FindControl("txtU_" & dRow("aliasID")), TextBox)
                                If Trim(txtUserFields) = "" Then
                                    ' For alias Ref with text " A1 ", the piece is U_Ref = 'A1',
                                    ' after trimming and escaping.
                                    txtUserFields = "U_" & dRow("aliasID") & " = '" & MySqlHelper.EscapeString(Trim(txtCF.Text)) & "',"
                                Else
                                    txtUserFields = txtUserFields & "U_" & dRow("aliasID") & " = '" & MySqlHelper.EscapeString(Trim(txtCF.Text)) & "',"
                                End If
                            Case "V"
                                Dim cboCF As DropDownList = TryCast(gRow.Cells(0).FindControl("cboU_" & dRow("aliasID")), DropDownList)
                                If Trim(txtUserFields) = "" Then
                                    ' The dropdown value is placed in the literal with its single
                                    ' quotes doubled, rather than passed through
                                    ' MySqlHelper.EscapeString.
                                    txtUserFields = "U_" & dRow("aliasID") & " = '" & Trim(Replace(cboCF.SelectedValue, "'", "''")) & "',"
                                Else
                                    txtUserFields = txtUserFields & "U_" & dRow("aliasID") & " = '" & Trim(Replace(cboCF.SelectedValue, "'", "''")) & "',"
                                End If

                        End Select

                    ElseIf dRow.Item("dataType") = "N" Then
                        ' Numeric fields go through CDbl and are written back as text, so an entry
                        ' of 7.50 is stored as '7.5'.
                        Select Case dRow("validationType")
                            Case "N"
                                Dim txtCF As TextBox = TryCast(gRow.Cells(0).FindControl("txtU_" & dRow("aliasID")), TextBox)
                                If IsNumeric(txtCF.Text) Then
                                    If Trim(txtUserFields) = "" Then
                                        txtUserFields = "U_" & dRow("aliasID") & " = '" & CDbl(txtCF.Text) & "',"
                                    Else
                                        txtUserFields = txtUserFields & "U_" & dRow("aliasID") & " = '" & CDbl(txtCF.Text) & "',"
                                    End If
                                Else
                                    ' Exiting here keeps the deletes and any earlier row updates
                                    ' already run. The description, with quotes stripped, names
                                    ' the field in the message.
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dRow("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If

                            Case "V"
                                Dim cboCF As DropDownList = TryCast(gRow.Cells(0).FindControl("cboU_" & dRow("aliasID")), DropDownList)
                                If IsNumeric(cboCF.SelectedValue) Then
                                    If Trim(txtUserFields) = "" Then
                                        ' This piece ends in a comma and a space. The SQL stays
                                        ' valid either way, because ocrCode follows the custom
                                        ' field pieces.
                                        txtUserFields = "U_" & dRow("aliasID") & " = '" & CDbl(cboCF.SelectedValue) & "', "
                                    Else
                                        txtUserFields = txtUserFields & "U_" & dRow("aliasID") & " = '" & CDbl(cboCF.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dRow("descr"), "'", ""), "Invalid entry")
                                End If

                        End Select
                    End If
                Next

                ' A blank or non-numeric quantity becomes 1 on Service documents. On Item
                ' documents it stops processing with a message.
                If Not IsNumeric(txtItemQty.Text) Then
                    If cboDocType.SelectedValue = "Service" Then
                        txtItemQty.Text = 1
                    Else
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcd, "'", ""), "Invalid quantity")
                        ' Rows before this one have already been written, so stopping here leaves
                        ' the document partly applied.
                        Exit Sub
                    End If
                End If

                Dim msg1 As String = ""
                Dim gv As GridView = gvList
                ' ValidateDimension returns False for the row when its check fails, and fills msg1
                ' with the text to show.
                Dim dimResult As Boolean = ValidateDimension(gRow, gv, msg1)
                gvList = gv
                If dimResult = False Then
                    ShowPopupMessage(msg1, "No Entry")
                    Exit Sub
                End If

                'check uom
                'if uomcode <> -1, then check the uom. else, check the inv uom
                If CDbl(txtItemQty.Text) > 0 Then
                    ' Only rows with a quantity above 0 reach this point. Rows with 0 or a
                    ' negative quantity are skipped, and nothing about them is saved. A row with a
                    ' BOM id above 0 and class FG is a finished-good header, whose component lines
                    ' are rescaled after its own update. Every other row takes the else branch.
                    If (CDbl(lblBomID.Text) > 0) And UCase(lblBomClass.Text) = "FG" Then
                        If Not IsNumeric(txtItemQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcd, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If

                        If Not IsNumeric(txtUnitPrice.Text) Then
                            ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemcd, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If

                        ' A zero unit price is rejected only for FG headers. The other branch
                        ' accepts it.
                        If CDbl(txtUnitPrice.Text) = 0 Then
                            ShowPopupMessage("You have entered zero in the Unit Price for item code " & Replace(itemcd, "'", ""), "Invalid unit price")
                            Exit Sub
                        End If

                        If Not IsNumeric(txtgvDiscount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemcd, "'", ""), "Invalid Discount %")
                            Exit Sub
                        End If

                        If Not IsNumeric(txtgvDiscountAmount.Text) Then
                            ShowPopupMessage("You have entered an invalid Discount Amount % for item code " & Replace(itemcd, "'", ""), "Invalid Discount Amount")
                            Exit Sub
                        End If

                        ' A UoM label of "-1" marks a line without a unit list, whose unit must be
                        ' typed into txtUOM. Service documents need no unit.
                        If lblUoM.Text = "-1" And txtUoM.Text = "" And cboDocType.SelectedValue <> "Service" Then
                            ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcd, "'", ""), "Invalid Unit of Measure")
                            Exit Sub
                        End If

                        ' A blank tax code stops the save. The code chosen here also decides,
                        ' through the TaxGroup lookup, whether VAT is computed.
                        If cboTaxCode.SelectedItem.Text = "" Then
                            ShowPopupMessage("You have entered/selected an invalid Tax Code for item code " & Replace(itemcd, "'", ""), "Invalid Tax Code")
                            Exit Sub
                        End If

                        ' For lines that have a unit list, the selected entry must have text.
                        If lblUoM.Text <> "-1" And cboDocType.SelectedValue <> "Service" Then
                            If cbogvUoM.SelectedItem.Text = "" Then
                                ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcd, "'", ""), "Invalid Unit of Measure")
                                Exit Sub
                            End If
                        End If

                        'others.. to update
                        If txtItemQty.Text <> lblItemQty.Text Or _
                                txtUnitPrice.Text <> lblUnitPrice.Text Or _
                                txtgvDiscount.Text <> lblgvDiscount.Text Or _
                                cboTaxCode.SelectedValue <> lblTaxCode.Text Or _
                                cbogvUoM.SelectedValue <> lblUoM.Text Or _
                                txtOCRCode.Text <> lblOCRCode1.Text Or _
                                txtOCRCode2.Text <> lblOCRCode2.Text Or _
                                txtOCRCode3.Text <> lblOCRCode3.Text Or _
                                txtOCRCode4.Text <> lblOCRCode4.Text Or txtOCRCode5.Text <> lblOCRCode5.Text Or _
                                Trim(txtgvDescription.Text) <> Trim(lblgvDescription.Text) Or _
                                cboWhse.SelectedValue <> lblWrhse.Text Or CDbl(txtItemQty.Text) > 0 Then

                            ' The change test just above ends with the quantity being above 0,
                            ' which the enclosing check already guarantees. So every FG header
                            ' that reaches it is rewritten, changed or not. The checks inside
                            ' repeat the earlier ones.
                            If Not IsNumeric(txtItemQty.Text) Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcd, "'", ""), "Invalid quantity")
                                Exit Sub
                            End If

                            If Not IsNumeric(txtUnitPrice.Text) Then
                                ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemcd, "'", ""), "Invalid unit price")
                                Exit Sub
                            End If

                            If Not IsNumeric(txtgvDiscount.Text) Then
                                ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemcd, "'", ""), "Invalid Discount %")
                                Exit Sub
                            End If

                            If lblUoM.Text = "-1" And txtUoM.Text = "" And cboDocType.SelectedValue <> "Service" Then
                                ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcd, "'", ""), "Invalid Unit of Measure")
                                Exit Sub
                            End If

                            If cboTaxCode.SelectedItem.Text = "" Then
                                ShowPopupMessage("You have entered/selected an invalid Tax Code for item code " & Replace(itemcd, "'", ""), "Invalid Tax Code")
                                Exit Sub
                            End If

                            If lblUoM.Text <> "-1" And cboDocType.SelectedValue <> "Service" Then
                                If cbogvUoM.SelectedItem.Text = "" Then
                                    ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcd, "'", ""), "Invalid Unit of Measure")
                                    Exit Sub
                                End If
                            End If

                            ' The PHP case needs no conversion. For any other currency, a
                            ' non-numeric or zero rate is replaced by 1 before use, so a foreign
                            ' price of 50 at a rate of 56 gives 2800 here. In the PHP case the
                            ' rate box is read as is further down, so it must already hold a
                            ' number.
                            Dim lineTotalPHP As Double = 0
                            If cboCurrency.SelectedValue = "PHP" Then
                                lineTotalPHP = CDbl(txtUnitPrice.Text)
                            Else
                                If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = "1"
                                If CDbl(txtExchangeRate.Text) = 0 Then txtExchangeRate.Text = "1"

                                lineTotalPHP = CDbl(txtUnitPrice.Text) * txtExchangeRate.Text
                            End If

                            ' Per-line result values, declared fresh for each row. currency stays
                            ' "PHP", and that is what goes into currencyCode.
                            Dim Uperunit As Double = 1
                            Dim Uom As String = ""
                            Dim inventUoM As String = ""
                            Dim gvDiscount As Double = 0
                            Dim lineTotal As Double = 0

                            'new fields
                            Dim taxCode As String = ""
                            Dim vatinc As String = ""
                            Dim taxamount As Double = 0
                            Dim wtaxamount As Double = 0
                            Dim currency As String = "PHP"
                            Dim lineTotalForeign As Double = 0
                            Dim fdisc As Double = 0
                            Dim wtax As String = ""
                            Dim rateWHT As Double = 0

                            'get tax info
                            Dim dtTaxInfo As New DataTable
                            ' One lookup returns the tax group's rate and the customer's
                            ' withholding code. ifnull turns a missing rate into 0 and a missing
                            ' code into an empty string.
                            SQLString = "select  ifnull(t.name,'') as taxName, " & _
                                        "         ifnull((SELECT wTCode from customer where code='" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "'),'') as wTCode, " & _
                                        "         ifnull(t.rate,'0') as rate " & _
                                        "From TaxGroup t where t.code = '" & Replace(Trim(cboTaxCode.SelectedValue), "'", "''") & "' "
                            dtTaxInfo = helper.GetSQLQuery(SQLString, Session.Item("dbName"))
                            ' If the tax code has no TaxGroup row, the loop body never runs and
                            ' taxCode stays empty. The line is then treated as VAT-exempt with
                            ' zero VAT, and the UPDATE stores an empty taxCode.
                            For Each row In dtTaxInfo.Rows
                                taxCode = cboTaxCode.SelectedValue
                                rateWHT = row("rate")
                                wtax = row("wTCode")
                                ' Overwritten by every row that finds its tax group, so after the
                                ' loop the session holds the last such row's rate.
                                Session.Item("taxrate") = rateWHT
                            Next

                            If Trim(taxCode) = "" Then
                                ' "E" (no tax group) forces zero VAT, while "L" allows VAT when
                                ' the rate is positive. This local value only gates the
                                ' computation; the vatinc column receives the row's dropdown value
                                ' instead.
                                vatinc = "E"
                            Else
                                vatinc = "L"
                            End If

                            ' Service lines carry no unit of measure and count one item per unit.
                            If cboDocType.SelectedValue = "Service" Then
                                Uom = ""
                                inventUoM = ""
                                Uperunit = 1
                            Else
                                If lblUoM.Text = "-1" Then 'N/A
                                    Uom = Trim(txtUoM.Text)
                                Else
                                    ' The dropdown value may carry extra text after a "<". Only
                                    ' the part before it is stored, so "BOX<12" is saved as "BOX".
                                    Dim cbogvUoMVal() As String = cbogvUoM.SelectedValue.Split("<")
                                    Uom = cbogvUoMVal(0)
                                End If
                                inventUoM = inventoryUoM.Text
                                ' Items per unit comes from the row's text box and is converted
                                ' implicitly to Double.
                                Uperunit = txtItemsPerUnit.Text
                            End If

                            ' Despite its name, this is the line's total discount: the per-unit
                            ' discount amount times the quantity. A discount of 10 on each of 3
                            ' units gives 30.
                            lineTotal = CDbl(txtgvDiscountAmount.Text) * txtItemQty.Text

                            'compute vat amount
                            If rateWHT > 0 And vatinc = "L" Then
                                ' VAT applies only when the tax group has a positive rate. The
                                ' base is the gross amount minus the total discount.
                                If UCase(cboVatInc.SelectedValue) = "Y" Then
                                    ' For VAT-inclusive prices, VAT is extracted from the
                                    ' discounted total. With price 100, quantity 3, discount 30
                                    ' and rate 12: 270 - 270 / 1.12 = 28.93.
                                    taxamount = (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - lineTotal) - ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - lineTotal) / (1 + (rateWHT / 100)))
                                Else
                                    ' For VAT-exclusive prices, VAT is added on top. The same line
                                    ' gives 270 * 0.12 = 32.4.
                                    taxamount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - lineTotal) * (rateWHT / 100)
                                End If
                            Else
                                taxamount = 0
                            End If

                            'compute wtax amount
                            If cboWtax.SelectedValue = "Y" Then
                                Dim taxDT As New DataTable


                                ' Picks the rate for the customer's withholding code that took
                                ' effect most recently before now. With no such row the loop does
                                ' not run, and withholding stays 0.
                                SQLString = "Select Rate, " & _
                                            "       category, " & _
                                            "       BaseType " & _
                                            "FRom withholdingtax " & _
                                            "Where wtcode = '" & Replace(wtax, "'", "''") & "'" & _
                                            "    and effecDate < now() " & _
                                            "Order by effecdate desc Limit 1"

                                taxDT = helper.GetSQLQuery(SQLString, Session.Item("dbName"))
                                For Each taxRow In taxDT.Rows
                                    ' Base type "N" withholds on the amount net of VAT. For an
                                    ' inclusive price: (270 - 28.93) * 2% = 4.82. For an exclusive
                                    ' price: 270 * 2% = 5.40.
                                    If Trim(taxRow("BaseType")) = "N" Then 'total + vatamt
                                        If UCase(cboVatInc.SelectedValue) = "Y" Then
                                            wtaxamount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - lineTotal - taxamount) * (CDbl(taxRow("rate")) / 100)
                                        Else
                                            wtaxamount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - lineTotal) * (CDbl(taxRow("rate")) / 100)
                                        End If

                                    Else  'total only
                                        ' Any other base type withholds on the VAT-inclusive
                                        ' amount. For an inclusive price: 270 * 2% = 5.40. For an
                                        ' exclusive price: (270 + 32.4) * 2% = 6.05.
                                        If UCase(cboVatInc.SelectedValue) = "Y" Then
                                            wtaxamount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - lineTotal) * (CDbl(taxRow("rate")) / 100)
                                        Else
                                            wtaxamount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - lineTotal + taxamount) * (CDbl(taxRow("rate")) / 100)
                                        End If
                                    End If

                                    If Trim(taxRow("category")) = "I" Then 'interim

                                    Else  'final

                                    End If

                                Next
                            Else
                                ' Withholding is off for this line.
                                wtaxamount = 0
                            End If

                            'against php
                            If UCase(cboVatInc.SelectedValue) = "Y" Then
                                ' Line total in the document currency after discount. An inclusive
                                ' price keeps 270, because VAT is already in it. An exclusive
                                ' price adds the VAT, giving 302.4.
                                lineTotalForeign = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - lineTotal
                            Else
                                lineTotalForeign = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - lineTotal + taxamount
                            End If

                            ' Converted with the header rate. 302.4 at a rate of 56 gives 16934.4.
                            ' At a rate of 1 the result equals the line total.
                            lineTotalPHP = lineTotalForeign * CDbl(txtExchangeRate.Text)

                            ' Rewrites the line found by its invlID, and the column names cross
                            ' here. lineTotalLocal receives the document-currency total, and
                            ' lineTotalForeign receives that total times the rate. currencyCode
                            ' gets the fixed "PHP", while lineCurrency gets the selected currency.
                            ' The custom field pieces sit between vatinc and ocrCode.
                            SQLString = "Update invoicel set" & _
                             "   itemnm = '" & MySqlHelper.EscapeString(Trim(txtgvDescription.Text)) & "', " & _
                             "   unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                             "   currencyCode  = '" & currency & "', " & _
                             "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                             "   qty = '" & CDbl(txtItemQty.Text) & "', " & _
                             "   wrhse = '" & MySqlHelper.EscapeString(cboWhse.SelectedValue) & "', " & _
                             "    UoMCode = '" & MySqlHelper.EscapeString(Uom) & "', " & _
                             "   discount = '" & CDbl(txtgvDiscount.Text) & "', " & _
                             "   discountamount = '" & CDbl(txtgvDiscountAmount.Text) & "', " & _
                             "   inventoryUOM = '" & MySqlHelper.EscapeString(inventUoM) & "', " & _
                             "   ItemsPerUnit = '" & Uperunit & "', " & _
                             "   taxCode = '" & MySqlHelper.EscapeString(taxCode) & "', " & _
                             "   taxAmount = '" & taxamount & "', " & _
                             "   lineTotalLocal = '" & lineTotalForeign & "', " & _
                             "   lineCurrency = '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                             "   lineTotalForeign = '" & lineTotalPHP & "', " & _
                             "   Wtax = '" & MySqlHelper.EscapeString(cboWtax.SelectedValue) & "', " & _
                             "   WtaxAmount = '" & wtaxamount & "', " & _
                             "   vatinc = '" & MySqlHelper.EscapeString(cboVatInc.SelectedValue) & "', " & _
                             "" & txtUserFields & "   ocrCode = '" & MySqlHelper.EscapeString(Trim(txtOCRCode.Text)) & "',  " & _
                              " ocrCode2 = '" & MySqlHelper.EscapeString(Trim(txtOCRCode2.Text)) & "',  " & _
                              " ocrCode3 = '" & MySqlHelper.EscapeString(Trim(txtOCRCode3.Text)) & "',  " & _
                              " ocrCode4 = '" & MySqlHelper.EscapeString(Trim(txtOCRCode4.Text)) & "',  " & _
                              " ocrCode5 = '" & MySqlHelper.EscapeString(Trim(txtOCRCode5.Text)) & "', " & _
                               "   U_ADetail = '" & MySqlHelper.EscapeString(Trim(txtADetail.Text)) & "', " & _
                               "   WarrntTmpl = '" & MySqlHelper.EscapeString(Trim(txtWarranty.Text)) & "'" & _
                            "where invlID = '" & MySqlHelper.EscapeString(rowID) & "' "
                            helper.RunSQL(SQLString, Session.Item("dbName"))

                            'update all components
                            SQLString = "Update invoicel ln " & _
                                        "JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode " & _
                                        " set   " & _
                                        "ln.qty = (" & CDbl(txtItemQty.Text) & " * b.qty) " & _
                                        "where ln.transno='" & Session.Item("transNo") & "' " & _
                                        "       and ln.brcode='" & Session.Item("brcode") & "' " & _
                                        "       and ln.usercd='" & Session.Item("usercd") & "' " & _
                                        "       and ln.bomID='" & MySqlHelper.EscapeString(lblBomID.Text) & "' " & _
                                        "       and ln.bomClass='RM' "

                            ' Rescales the finished good's component lines. Each RM line with the
                            ' same bomID whose item is among the BOM's raw materials gets the
                            ' parent quantity times the BOM quantity. A parent quantity of 4 with
                            ' a BOM quantity of 2.5 gives 10. Only quantities change; component
                            ' prices and totals are left as they were.
                            helper.RunSQL(SQLString, Session.Item("dbName"))
                        End If
                    Else
                        'other items, just update the rest of the values
                        If txtItemQty.Text <> lblItemQty.Text Or _
                                    txtUnitPrice.Text <> lblUnitPrice.Text Or _
                                    txtgvDiscount.Text <> lblgvDiscount.Text Or _
                                    cboTaxCode.SelectedValue <> lblTaxCode.Text Or _
                                    cboWhse.SelectedValue <> lblWrhse.Text Or _
                                    cbogvUoM.SelectedValue <> lblUoM.Text Or _
                                    txtOCRCode.Text <> lblOCRCode1.Text Or _
                                    txtOCRCode2.Text <> lblOCRCode2.Text Or _
                                    txtOCRCode3.Text <> lblOCRCode3.Text Or _
                                    txtOCRCode4.Text <> lblOCRCode4.Text Or txtOCRCode5.Text <> lblOCRCode5.Text Or _
                                    Trim(txtgvDescription.Text) <> Trim(lblgvDescription.Text) Or _
                                    CDbl(txtItemQty.Text) > 0 Then

                            ' Non-FG rows, including lines with no BOM. The change test above also
                            ' compares the warehouse, and it again ends with the positive-quantity
                            ' term, so every row reaching it is rewritten.
                            If Not IsNumeric(txtItemQty.Text) Then
                                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(itemcd, "'", ""), "Invalid quantity")
                                Exit Sub
                            End If

                            ' Items per unit is checked only on this path. On Service documents it
                            ' is set to 1 when it is not numeric.
                            If Not IsNumeric(txtItemsPerUnit.Text) Then
                                If cboDocType.SelectedValue = "Service" Then
                                    txtItemsPerUnit.Text = 1
                                Else
                                    ShowPopupMessage("You have entered an invalid Items per Unit for item code " & Replace(itemcd, "'", ""), "Invalid Items per Unit")
                                    Exit Sub
                                End If
                            End If
                                ' From here the checks match the FG path, except that a zero unit
                                ' price is accepted.
                                If Not IsNumeric(txtUnitPrice.Text) Then
                                    ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(itemcd, "'", ""), "Invalid unit price")
                                    Exit Sub
                                End If

                                If Not IsNumeric(txtgvDiscount.Text) Then
                                    ShowPopupMessage("You have entered an invalid Discount % for item code " & Replace(itemcd, "'", ""), "Invalid Discount %")
                                    Exit Sub
                                End If

                                If Not IsNumeric(txtgvDiscountAmount.Text) Then
                                    ShowPopupMessage("You have entered an invalid Discount Amount % for item code " & Replace(itemcd, "'", ""), "Invalid Discount Amount")
                                    Exit Sub
                                End If

                                If lblUoM.Text = "-1" And txtUoM.Text = "" And cboDocType.SelectedValue <> "Service" Then
                                    ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcd, "'", ""), "Invalid Unit of Measure")
                                    Exit Sub
                                End If

                                If cboTaxCode.SelectedItem.Text = "" Then
                                    ShowPopupMessage("You have entered/selected an invalid Tax Code for item code " & Replace(itemcd, "'", ""), "Invalid Tax Code")
                                    Exit Sub
                                End If

                                If lblUoM.Text <> "-1" And cboDocType.SelectedValue <> "Service" Then
                                    If cbogvUoM.SelectedItem.Text = "" Then
                                        ShowPopupMessage("You have entered/selected an invalid Unit of Measure for item code " & Replace(itemcd, "'", ""), "Invalid Unit of Measure")
                                        Exit Sub
                                    End If
                                End If

                            ' The computation and the UPDATE below follow the FG path step for
                            ' step, but no component rescaling follows them. A change to one
                            ' path's arithmetic needs the same change in the other.
                            Dim lineTotalPHP As Double = 0
                            If cboCurrency.SelectedValue = "PHP" Then
                                lineTotalPHP = CDbl(txtUnitPrice.Text)
                            Else
                                If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = "1"
                                If CDbl(txtExchangeRate.Text) = 0 Then txtExchangeRate.Text = "1"
                                lineTotalPHP = CDbl(txtUnitPrice.Text) * txtExchangeRate.Text
                            End If

                            Dim Uperunit As Double = 1
                            Dim Uom As String = ""
                            Dim inventUoM As String = ""
                            Dim gvDiscount As Double = 0
                            Dim lineTotal As Double = 0

                            'new fields
                            Dim taxCode As String = ""
                            Dim vatinc As String = ""
                            Dim taxamount As Double = 0
                            Dim wtaxamount As Double = 0
                            Dim currency As String = "PHP"
                            Dim lineTotalForeign As Double = 0
                            Dim fdisc As Double = 0
                            Dim wtax As String = ""
                            Dim rateWHT As Double = 0

                            'get tax info
                            Dim dtTaxInfo As New DataTable
                            ' Same tax and withholding-code lookup as the FG path. An unknown tax
                            ' code again leaves taxCode empty and VAT at 0.
                            SQLString = "select  ifnull(t.name,'') as taxName, " & _
                                            "         ifnull((SELECT wTCode from customer where code='" & MySqlHelper.EscapeString(txtCustomerCode.Text) & "'),'') as wTCode, " & _
                                            "         ifnull(t.rate,'0') as rate " & _
                                            "From TaxGroup t where t.code = '" & Replace(Trim(cboTaxCode.SelectedValue), "'", "''") & "' "
                            dtTaxInfo = helper.GetSQLQuery(SQLString, Session.Item("dbName"))
                            For Each row In dtTaxInfo.Rows
                                taxCode = cboTaxCode.SelectedValue
                                rateWHT = row("rate")
                                wtax = row("wTCode")
                                Session.Item("taxrate") = rateWHT
                            Next

                            If Trim(taxCode) = "" Then
                                vatinc = "E"
                            Else
                                vatinc = "L"
                            End If


                            ' As on the FG path, Service documents store no unit and one item per
                            ' unit.
                            If cboDocType.SelectedValue = "Service" Then
                                Uom = ""
                                inventUoM = ""
                                Uperunit = 1
                            Else
                                If lblUoM.Text = "-1" Then 'N/A
                                    Uom = Trim(txtUoM.Text)
                                Else
                                    Dim cbogvUoMVal() As String = cbogvUoM.SelectedValue.Split("<")
                                    Uom = cbogvUoMVal(0)
                                End If
                                inventUoM = inventoryUoM.Text
                                Uperunit = txtItemsPerUnit.Text
                            End If

                            ' Same total-discount rule: a per-unit amount of 10 times a quantity
                            ' of 3 gives 30.
                            lineTotal = CDbl(txtgvDiscountAmount.Text) * txtItemQty.Text

                            'compute vat amount
                            If rateWHT > 0 And vatinc = "L" Then
                                ' Same VAT split. The inclusive example gives 28.93 and the
                                ' exclusive example 32.4, for a discounted total of 270 at 12%.
                                If UCase(cboVatInc.SelectedValue) = "Y" Then
                                    taxamount = (CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - lineTotal) - ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - lineTotal) / (1 + (rateWHT / 100)))
                                Else
                                    taxamount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - lineTotal) * (rateWHT / 100)
                                End If
                            Else
                                taxamount = 0
                            End If

                            'compute wtax amount
                            If cboWtax.SelectedValue = "Y" Then
                                Dim taxDT As New DataTable


                                SQLString = "Select Rate, " & _
                                            "       category, " & _
                                            "       BaseType " & _
                                            "FRom withholdingtax " & _
                                            "Where wtcode = '" & Replace(wtax, "'", "''") & "'" & _
                                            "    and effecDate < now() " & _
                                            "Order by effecdate desc Limit 1"

                                ' Latest effective withholding rate for the customer's code. No
                                ' matching row leaves the withholding at 0.
                                taxDT = helper.GetSQLQuery(SQLString, Session.Item("dbName"))
                                For Each taxRow In taxDT.Rows
                                    If Trim(taxRow("BaseType")) = "N" Then 'total + vatamt
                                        If UCase(cboVatInc.SelectedValue) = "Y" Then
                                            wtaxamount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - lineTotal - taxamount) * (CDbl(taxRow("rate")) / 100)
                                        Else
                                            wtaxamount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - lineTotal) * (CDbl(taxRow("rate")) / 100)
                                        End If

                                    Else  'total only
                                        If UCase(cboVatInc.SelectedValue) = "Y" Then
                                            wtaxamount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - lineTotal) * (CDbl(taxRow("rate")) / 100)
                                        Else
                                            wtaxamount = ((CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text)) - lineTotal + taxamount) * (CDbl(taxRow("rate")) / 100)
                                        End If
                                    End If

                                    If Trim(taxRow("category")) = "I" Then 'interim

                                    Else  'final

                                    End If

                                Next
                            Else
                                wtaxamount = 0
                            End If

                            'against php
                            If UCase(cboVatInc.SelectedValue) = "Y" Then
                                ' Same line total rule: 270 for inclusive prices, 302.4 for
                                ' exclusive ones in the running example.
                                lineTotalForeign = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - lineTotal
                            Else
                                lineTotalForeign = CDbl(txtUnitPrice.Text) * CDbl(txtItemQty.Text) - lineTotal + taxamount
                            End If

                            lineTotalPHP = lineTotalForeign * CDbl(txtExchangeRate.Text)

                            ' Same column mapping as the FG update, keyed by the row's invlID.
                            ' lineTotalLocal again receives the document-currency total.
                            SQLString = "Update invoicel set" & _
                                        "   itemnm = '" & MySqlHelper.EscapeString(Trim(txtgvDescription.Text)) & "', " & _
                                        "   unitprice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                                        "   currencyCode  = '" & currency & "', " & _
                                        "   exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                        "   qty = '" & CDbl(txtItemQty.Text) & "', " & _
                                        "   wrhse = '" & MySqlHelper.EscapeString(cboWhse.SelectedValue) & "', " & _
                                        "    UoMCode = '" & MySqlHelper.EscapeString(Uom) & "', " & _
                                         "   discount = '" & CDbl(txtgvDiscount.Text) & "', " & _
                                        "   discountamount = '" & CDbl(txtgvDiscountAmount.Text) & "', " & _
                                        "   inventoryUOM = '" & MySqlHelper.EscapeString(inventUoM) & "', " & _
                                        "   ItemsPerUnit = '" & Uperunit & "', " & _
                                        "   taxCode = '" & MySqlHelper.EscapeString(taxCode) & "', " & _
                                        "   taxAmount = '" & taxamount & "', " & _
                                        "   lineTotalLocal = '" & lineTotalForeign & "', " & _
                                        "   lineCurrency = '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "   lineTotalForeign = '" & lineTotalPHP & "', " & _
                                        "   Wtax = '" & MySqlHelper.EscapeString(cboWtax.SelectedValue) & "', " & _
                                        "   WtaxAmount = '" & wtaxamount & "', " & _
                                        "   vatinc = '" & MySqlHelper.EscapeString(cboVatInc.SelectedValue) & "', " & _
                                        "" & txtUserFields & "   ocrCode = '" & MySqlHelper.EscapeString(Trim(txtOCRCode.Text)) & "',  " & _
                                        " ocrCode2 = '" & MySqlHelper.EscapeString(Trim(txtOCRCode2.Text)) & "',  " & _
                                        " ocrCode3 = '" & MySqlHelper.EscapeString(Trim(txtOCRCode3.Text)) & "',  " & _
                                        " ocrCode4 = '" & MySqlHelper.EscapeString(Trim(txtOCRCode4.Text)) & "',  " & _
                                        " ocrCode5 = '" & MySqlHelper.EscapeString(Trim(txtOCRCode5.Text)) & "', " & _
                                          "   U_ADetail = '" & MySqlHelper.EscapeString(Trim(txtADetail.Text)) & "', " & _
                                          "   WarrntTmpl = '" & MySqlHelper.EscapeString(Trim(txtWarranty.Text)) & "'" & _
                                        "where invlID = '" & MySqlHelper.EscapeString(rowID) & "' "
                            helper.RunSQL(SQLString, Session.Item("dbName"))

                        End If
                    End If
                End If

            End If
        Next

        'add the item on the first gridview
        If cboDocType.SelectedValue = "Item" Then
            ' Discount lines are built only for Item documents. Service documents finish with the
            ' grid updates.
            Dim dt3 As New DataTable
            ' An empty transNo means an unsaved document. Its lines are found by an empty transNo
            ' and an empty line status, plus the session's branch and user. A saved document's
            ' lines are found by transNo alone.
            If Session.Item("transNo") = "" Then
                ' Only top-level lines are read: lines with no BOM (bomID 0 or null) and FG
                ' headers, so component lines add nothing to the discounts. Sorting by the first
                ' three dimension codes puts each department's lines next to each other, and the
                ' break detection below depends on that. uprice and exchangeRate come back as text
                ' formatted to two decimals.
                SQLString = "select p.serNo, " & _
                            "       p.itemcd, " & _
                            "       i.itmnme as itemnm, " & _
                            "       p.qty, " & _
                            "       p.qty as openQty, " & _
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
                            "       p.invlID as id," & _
                            "       p.ocrCode , " & _
                            "       p.ocrCode2, " & _
                            "       p.ocrCode3" & _
                            " From invoicel p " & _
                            "Left Join Item I on p.itemcd = I.itmcode " & _
                            "where p.transno='' " & _
                            "       and p.lnstatus='' " & _
                            "       and p.brcode='" & Session.Item("brcode") & "'" & _
                            "       and p.usercd='" & Session.Item("usercd") & "' " & _
                            "       and ( " & _
                            "                (ifnull(p.bomID,'0') = 0) " & _
                            "                or " & _
                            "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                            "           ) " & _
                            "Order by p.ocrCode, p.ocrCode2, p.ocrCode3 "
            Else
                ' Same columns and the same BOM filter as the draft query, limited only by
                ' transNo.
                SQLString = "select p.serNo, " & _
                            "       p.itemcd, " & _
                            "       i.itmnme as itemnm, " & _
                            "       p.qty, " & _
                            "       p.qty as openQty, " & _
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
                            "       p.invlID as id," & _
                            "       p.ocrCode, " & _
                            "       p.ocrCode2, " & _
                            "       p.ocrCode3" & _
                            " From invoicel p " & _
                            "Left Join Item I on p.itemcd = I.itmcode " & _
                            "where p.transno='" & Session.Item("transNo") & "' " & _
                            "       and ( " & _
                            "                (ifnull(p.bomID,'0') = 0) " & _
                            "                or " & _
                            "                (ifnull(p.bomID,'0') <> 0) and ifnull(p.bomClass,'')='FG' " & _
                            "           ) " & _
                            "Order by p.ocrCode, p.ocrCode2, p.ocrCode3 "

            End If
            ' Loaded after the old discount lines were deleted and before new ones are inserted,
            ' so the scan sees only the real lines.
            dt3 = helper.GetSQLQuery(SQLString, Session.Item("dbName"))

            ' Dimension codes of the department being accumulated. They are written into each
            ' discount line inserted for it.
            Dim ocrCode As String = ""
            Dim ocrCode2 As String = ""
            Dim ocrCode3 As String = ""
            'each item add discounted item
            Dim ocrFirst As Boolean = True
            ' Each line feeds its tiered discounts into the group totals. When any of the three
            ' codes changes, the totals of the department just finished are inserted first.
            For Each iRow In dt3.Rows
                ' Both price variables start from the formatted unit price. The quantity is read
                ' unformatted.
                Dim uArprice As Double = iRow("uprice")
                Dim gvUnitPrice As Double = iRow("uprice")
                Dim gvQty As Double = iRow("qty")
                Dim gvDiscountAmt As Double = 0
                Dim totItem As Double = 0
                ' Gross amount of the line: a price of 100 and a quantity of 3 give 300.
                ' gvUnitPrice then starts at that amount and is reduced tier by tier.
                totItem = uArprice * gvQty
                gvUnitPrice = totItem

                'first row sets the current department
                If ocrFirst Then
                    ' The first line only records its department. Nothing is inserted yet.
                    ocrFirst = False
                    ocrCode = iRow("ocrCode")
                    ocrCode2 = iRow("ocrCode2")
                    ocrCode3 = iRow("ocrCode3")
                Else
                    ' Codes are compared after Trim, so "A " and "A" count as the same department.
                    ' Going from A/X/1 to A/X/2 is a break, and the totals gathered for A/X/1 are
                    ' inserted before this line's discounts are added.
                    If Trim(ocrCode) <> Trim(iRow("ocrCode")) Or Trim(ocrCode2) <> Trim(iRow("ocrCode2")) Or Trim(ocrCode3) <> Trim(iRow("ocrCode3")) Then
                        'new department, apply the discount of the previous
                        If Trim(BPGroup1) <> "" Then
                            ' Inserts one negative line for group 1, using the earliest-added item
                            ' named after the group. Its unit price is the group total, with
                            ' quantity -1, items per unit 1, bomID 0 and class FG. It takes the
                            ' header warehouse and currency and the previous department's first
                            ' three codes. If no item has that name, the SELECT returns nothing
                            ' and no line is added. A line is inserted whenever the group is set,
                            ' even when its total is 0.
                            SQLString = "Insert Into invoicel ( " & _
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
                                        " taxCode, taxAmount " & _
                                        " ) " & _
                                        "   SELECT         '" & Session.Item("transNo") & "', " & _
                                        "       '" & Session.Item("brcode") & "', " & _
                                        "       '" & Session.Item("usercd") & "', " & _
                                        "       itmcode, " & _
                                        "       itmcode, " & _
                                        "       '" & Replace(Trim(BPGroup1), "'", "''") & "', " & _
                                        "       '" & Grp1Amt & "', " & _
                                        "       '1', " & _
                                        "       '-1', " & _
                                        "       '', " & _
                                        "       '', " & _
                                        "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                                        "       now(), " & _
                                        "       '0', " & _
                                        "       'FG', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp1Amt * -1, Grp1Amt * -1 + Grp1Amt * ((exchangeRate * -1) / 100)) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp1Amt * -1, Grp1Amt * -1 + Grp1Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                                        "       '" & WTaxCode & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp1Amt * ((exchangeRate * -1) / 100)) & "' " & _
                                        "   From ITEM  " & _
                                        "   Where itmnme = '" & Replace(Trim(BPGroup1), "'", "''") & "'" & _
                                        " order by dtadded limit 1 " & _
                                        "  "
                            ' exchangeRate stays 0 and lineCurrency stays "E" in this method, so
                            ' each IIf above takes its first branch. A total of 30 gives
                            ' lineTotalLocal -30, lineTotalForeign -30 times the header rate
                            ' (-1680 at 56), and taxAmount 0.
                            helper.RunSQL(SQLString, Session.Item("dbName"))
                        End If

                        ' Group 2 gets its own line from Grp2Amt with the same layout. serno and
                        ' itemcd both take the matched item's code.
                        If Trim(BPGroup2) <> "" Then
                            SQLString = "Insert Into invoicel ( " & _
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
                                        " taxCode, taxAmount " & _
                                        " ) " & _
                                        "   SELECT         '" & Session.Item("transNo") & "', " & _
                                        "       '" & Session.Item("brcode") & "', " & _
                                        "       '" & Session.Item("usercd") & "', " & _
                                        "       itmcode, " & _
                                        "       itmcode, " & _
                                        "       '" & Replace(Trim(BPGroup2), "'", "''") & "', " & _
                                        "       '" & Grp2Amt & "', " & _
                                        "       '1', " & _
                                        "       '-1', " & _
                                        "       '', " & _
                                        "       '', " & _
                                        "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                                        "       now(), " & _
                                        "       '0', " & _
                                        "       'FG', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp2Amt * -1, Grp2Amt * -1 + Grp2Amt * ((exchangeRate * -1) / 100)) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp2Amt * -1, Grp2Amt * -1 + Grp2Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                                        "       '" & WTaxCode & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp2Amt * ((exchangeRate * -1) / 100)) & "' " & _
                                        "   From ITEM  " & _
                                        "   Where itmnme = '" & Replace(Trim(BPGroup2), "'", "''") & "'" & _
                                        " order by dtadded limit 1 " & _
                                        "  "

                            helper.RunSQL(SQLString, Session.Item("dbName"))
                        End If
                        'BP Group3
                        If Trim(BPGroup3) <> "" Then
                            ' The group 3 line carries tier 3, plus any tier 1 or 2 discounts that
                            ' skipped past blank lower groups.
                            SQLString = "Insert Into invoicel ( " & _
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
                                        " taxCode, taxAmount " & _
                                        " ) " & _
                                        "   SELECT         '" & Session.Item("transNo") & "', " & _
                                        "       '" & Session.Item("brcode") & "', " & _
                                        "       '" & Session.Item("usercd") & "', " & _
                                        "       itmcode, " & _
                                        "       itmcode, " & _
                                        "       '" & Replace(Trim(BPGroup3), "'", "''") & "', " & _
                                        "       '" & Grp3Amt & "', " & _
                                        "       '1', " & _
                                        "       '-1', " & _
                                        "       '', " & _
                                        "       '', " & _
                                        "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                                        "       now(), " & _
                                        "       '0', " & _
                                        "       'FG', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp3Amt * -1, Grp3Amt * -1 + Grp3Amt * ((exchangeRate * -1) / 100)) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp3Amt * -1, Grp3Amt * -1 + Grp3Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                                        "       '" & WTaxCode & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp3Amt * ((exchangeRate * -1) / 100)) & "' " & _
                                        "   From ITEM  " & _
                                        "   Where itmnme = '" & Replace(Trim(BPGroup3), "'", "''") & "'" & _
                                        " order by dtadded limit 1 " & _
                                        "  "
                            helper.RunSQL(SQLString, Session.Item("dbName"))
                        End If
                        'BP Group4
                        If Trim(BPGroup4) <> "" Then
                            ' Besides tier 4, the group 4 line can gather tiers 1 to 3 when groups
                            ' 1 to 3 are blank.
                            SQLString = "Insert Into invoicel ( " & _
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
                                        " taxCode, taxAmount " & _
                                        " ) " & _
                                        "   SELECT         '" & Session.Item("transNo") & "', " & _
                                        "       '" & Session.Item("brcode") & "', " & _
                                        "       '" & Session.Item("usercd") & "', " & _
                                        "       itmcode, " & _
                                        "       itmcode, " & _
                                        "       '" & Replace(Trim(BPGroup4), "'", "''") & "', " & _
                                        "       '" & Grp4Amt & "', " & _
                                        "       '1', " & _
                                        "       '-1', " & _
                                        "       '', " & _
                                        "       '', " & _
                                        "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                                        "       now(), " & _
                                        "       '0', " & _
                                        "       'FG', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp4Amt * -1, Grp4Amt * -1 + Grp4Amt * ((exchangeRate * -1) / 100)) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp4Amt * -1, Grp4Amt * -1 + Grp4Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                                        "       '" & WTaxCode & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp4Amt * ((exchangeRate * -1) / 100)) & "' " & _
                                        "   From ITEM  " & _
                                        "   Where itmnme = '" & Replace(Trim(BPGroup4), "'", "''") & "'" & _
                                        " order by dtadded limit 1 " & _
                                        "  "
                            helper.RunSQL(SQLString, Session.Item("dbName"))
                        End If
                        'BP Group5
                        If Trim(BPGroup5) <> "" Then
                            ' Groups 5 to 8 have no tier of their own. Their totals hold only
                            ' tiers passed down from blank lower groups, so with groups 1 to 4 all
                            ' set, these lines carry 0.
                            SQLString = "Insert Into invoicel ( " & _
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
                                        " taxCode, taxAmount " & _
                                        " ) " & _
                                        "   SELECT         '" & Session.Item("transNo") & "', " & _
                                        "       '" & Session.Item("brcode") & "', " & _
                                        "       '" & Session.Item("usercd") & "', " & _
                                        "       itmcode, " & _
                                        "       itmcode, " & _
                                        "       '" & Replace(Trim(BPGroup5), "'", "''") & "', " & _
                                        "       '" & Grp5Amt & "', " & _
                                        "       '1', " & _
                                        "       '-1', " & _
                                        "       '', " & _
                                        "       '', " & _
                                        "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                                        "       now(), " & _
                                        "       '0', " & _
                                        "       'FG', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp5Amt * -1, Grp5Amt * -1 + Grp5Amt * ((exchangeRate * -1) / 100)) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp5Amt * -1, Grp5Amt * -1 + Grp5Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                                        "       '" & WTaxCode & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp5Amt * ((exchangeRate * -1) / 100)) & "' " & _
                                        "   From ITEM  " & _
                                        "   Where itmnme = '" & Replace(Trim(BPGroup5), "'", "''") & "'" & _
                                        " order by dtadded limit 1 " & _
                                        "  "
                            helper.RunSQL(SQLString, Session.Item("dbName"))
                        End If
                        'BP Group6
                        If Trim(BPGroup6) <> "" Then
                            ' The group 6 line collects only what tiers left when every lower
                            ' group they search is blank.
                            SQLString = "Insert Into invoicel ( " & _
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
                                        " taxCode, taxAmount " & _
                                        " ) " & _
                                        "   SELECT         '" & Session.Item("transNo") & "', " & _
                                        "       '" & Session.Item("brcode") & "', " & _
                                        "       '" & Session.Item("usercd") & "', " & _
                                        "       itmcode, " & _
                                        "       itmcode, " & _
                                        "       '" & Replace(Trim(BPGroup6), "'", "''") & "', " & _
                                        "       '" & Grp6Amt & "', " & _
                                        "       '1', " & _
                                        "       '-1', " & _
                                        "       '', " & _
                                        "       '', " & _
                                        "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                                        "       now(), " & _
                                        "       '0', " & _
                                        "       'FG', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp6Amt * -1, Grp6Amt * -1 + Grp6Amt * ((exchangeRate * -1) / 100)) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp6Amt * -1, Grp6Amt * -1 + Grp6Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                                        "       '" & WTaxCode & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp6Amt * ((exchangeRate * -1) / 100)) & "' " & _
                                        "   From ITEM  " & _
                                        "   Where itmnme = '" & Replace(Trim(BPGroup6), "'", "''") & "'" & _
                                        " order by dtadded limit 1 " & _
                                        "  "
                            helper.RunSQL(SQLString, Session.Item("dbName"))
                        End If
                        'BP Group7
                        If Trim(BPGroup7) <> "" Then
                            ' The group 7 line is built in the same way. Its total is non-zero
                            ' only when groups 4 to 6 are blank and at least one tier reaches it.
                            SQLString = "Insert Into invoicel ( " & _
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
                                        " taxCode, taxAmount " & _
                                        " ) " & _
                                        "   SELECT         '" & Session.Item("transNo") & "', " & _
                                        "       '" & Session.Item("brcode") & "', " & _
                                        "       '" & Session.Item("usercd") & "', " & _
                                        "       itmcode, " & _
                                        "       itmcode, " & _
                                        "       '" & Replace(Trim(BPGroup7), "'", "''") & "', " & _
                                        "       '" & Grp7Amt & "', " & _
                                        "       '1', " & _
                                        "       '-1', " & _
                                        "       '', " & _
                                        "       '', " & _
                                        "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                                        "       now(), " & _
                                        "       '0', " & _
                                        "       'FG', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp7Amt * -1, Grp7Amt * -1 + Grp7Amt * ((exchangeRate * -1) / 100)) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp7Amt * -1, Grp7Amt * -1 + Grp7Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                                        "       '" & WTaxCode & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp7Amt * ((exchangeRate * -1) / 100)) & "' " & _
                                        "   From ITEM  " & _
                                        "   Where itmnme = '" & Replace(Trim(BPGroup7), "'", "''") & "'" & _
                                        " order by dtadded limit 1 " & _
                                        "  "
                            helper.RunSQL(SQLString, Session.Item("dbName"))
                        End If
                        'BP Group8
                        If Trim(BPGroup8) <> "" Then
                            ' Group 8 is the last stop for any tier. Only when groups 1 to 7 are
                            ' all blank does every tier end up here.
                            SQLString = "Insert Into invoicel ( " & _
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
                                        " taxCode, taxAmount " & _
                                        " ) " & _
                                        "   SELECT         '" & Session.Item("transNo") & "', " & _
                                        "       '" & Session.Item("brcode") & "', " & _
                                        "       '" & Session.Item("usercd") & "', " & _
                                        "       itmcode, " & _
                                        "       itmcode, " & _
                                        "       '" & Replace(Trim(BPGroup8), "'", "''") & "', " & _
                                        "       '" & Grp8Amt & "', " & _
                                        "       '1', " & _
                                        "       '-1', " & _
                                        "       '', " & _
                                        "       '', " & _
                                        "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                                        "       now(), " & _
                                        "       '0', " & _
                                        "       'FG', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp8Amt * -1, Grp8Amt * -1 + Grp8Amt * ((exchangeRate * -1) / 100)) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp8Amt * -1, Grp8Amt * -1 + Grp8Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                                        "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                                        "       '" & WTaxCode & "', " & _
                                        "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp8Amt * ((exchangeRate * -1) / 100)) & "' " & _
                                        "   From ITEM  " & _
                                        "   Where itmnme = '" & Replace(Trim(BPGroup8), "'", "''") & "'" & _
                                        " order by dtadded limit 1 " & _
                                        "  "
                            helper.RunSQL(SQLString, Session.Item("dbName"))
                        End If

                        ' Totals restart for the new department before this line's discounts are
                        ' added, so its amounts count toward the department it opens.
                        Grp1Amt = 0
                        Grp2Amt = 0
                        Grp3Amt = 0
                        Grp4Amt = 0
                        Grp5Amt = 0
                        Grp6Amt = 0
                        Grp7Amt = 0
                        Grp8Amt = 0
                        ' The new department's codes become current and are used by the next
                        ' break's inserts or by the final inserts.
                        ocrCode = CStr(iRow("ocrCode"))
                        ocrCode2 = CStr(iRow("ocrCode2"))
                        ocrCode3 = CStr(iRow("ocrCode3"))

                    End If
                End If

                ' Lines with zero or negative quantity add no discount, but they still open or
                ' close departments above.
                If gvQty > 0 Then
                    If U_Disc1 > 0 Then
                        ' The style is normalised once per tier, so "gross" and " Gross " both
                        ' match "GROSS".
                        Dim gvStyle As String = UCase(Trim(U_Discbase1))

                        Select Case gvStyle
                            Case "GROSS"
                                ' With tier 1 at 10% on a gross amount of 300, GROSS gives 30.
                                gvDiscountAmt = totItem * (U_Disc1 / 100)
                            Case "NET"
                                ' NET gives the same 30 for tier 1, because nothing has been taken
                                ' off yet. gvDiscountAmt starts each line at 0, so an unknown
                                ' style adds nothing.
                                gvDiscountAmt = gvUnitPrice * (U_Disc1 / 100)
                        End Select

                        ' The running amount keeps shrinking so that NET tiers compound: 300 less
                        ' 30 leaves 270.
                        gvUnitPrice = gvUnitPrice - gvDiscountAmt

                        'based on BP grouping
                        If Trim(BPGroup1) <> "" Then
                            ' Tier 1 goes to the first non-blank group from 1 to 8. If all eight
                            ' are blank it is dropped and only lowers the running amount.
                            Grp1Amt = Grp1Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup2) <> "" Then
                            Grp2Amt = Grp2Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup3) <> "" Then
                            Grp3Amt = Grp3Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup4) <> "" Then
                            Grp4Amt = Grp4Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup5) <> "" Then
                            Grp5Amt = Grp5Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup6) <> "" Then
                            Grp6Amt = Grp6Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup7) <> "" Then
                            Grp7Amt = Grp7Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup8) <> "" Then
                            Grp8Amt = Grp8Amt + gvDiscountAmt
                        End If

                    End If

                    If U_Disc2 > 0 Then
                        Dim gvStyle As String = UCase(Trim(U_Discbase2))
                        ' Resets the amount so that an unknown base style gives 0, rather than
                        ' adding the previous tier's amount again.
                        gvDiscountAmt = 0
                        Select Case gvStyle
                            Case "GROSS"
                                ' With tier 2 at 5%, GROSS takes 5% of the untouched 300, which is
                                ' 15.
                                gvDiscountAmt = totItem * (U_Disc2 / 100)
                            Case "NET"
                                ' NET takes 5% of the 270 left after tier 1, which is 13.5.
                                gvDiscountAmt = gvUnitPrice * (U_Disc2 / 100)
                        End Select

                        gvUnitPrice = gvUnitPrice - gvDiscountAmt

                        'based on BP grouping
                        If Trim(BPGroup2) <> "" Then
                            ' Tier 2 skips group 1 and goes to the first non-blank group from 2 to
                            ' 8. With only groups 1 and 3 set, tier 1 lands in group 1, and tiers
                            ' 2 and 3 both land in group 3.
                            Grp2Amt = Grp2Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup3) <> "" Then
                            Grp3Amt = Grp3Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup4) <> "" Then
                            Grp4Amt = Grp4Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup5) <> "" Then
                            Grp5Amt = Grp5Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup6) <> "" Then
                            Grp6Amt = Grp6Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup7) <> "" Then
                            Grp7Amt = Grp7Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup8) <> "" Then
                            Grp8Amt = Grp8Amt + gvDiscountAmt
                        End If

                    End If

                    If U_Disc3 > 0 Then
                        Dim gvStyle As String = UCase(Trim(U_Discbase3))
                        ' Reset for tier 3 for the same reason as tier 2.
                        gvDiscountAmt = 0
                        Select Case gvStyle
                            Case "GROSS"
                                gvDiscountAmt = totItem * (U_Disc3 / 100)
                            Case "NET"
                                ' NET compounds again. After tiers of 30 and 13.5, a 10% tier 3
                                ' takes 10% of 256.5, which is 25.65.
                                gvDiscountAmt = gvUnitPrice * (U_Disc3 / 100)
                        End Select

                        gvUnitPrice = gvUnitPrice - gvDiscountAmt

                        ' Tier 3 searches groups 3 to 8.
                        If Trim(BPGroup3) <> "" Then
                            Grp3Amt = Grp3Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup4) <> "" Then
                            Grp4Amt = Grp4Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup5) <> "" Then
                            Grp5Amt = Grp5Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup6) <> "" Then
                            Grp6Amt = Grp6Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup7) <> "" Then
                            Grp7Amt = Grp7Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup8) <> "" Then
                            Grp8Amt = Grp8Amt + gvDiscountAmt
                        End If

                    End If

                    If U_Disc4 > 0 Then
                        Dim gvStyle As String = UCase(Trim(U_Discbase4))
                        gvDiscountAmt = 0
                        Select Case gvStyle
                            Case "GROSS"
                                gvDiscountAmt = totItem * (U_Disc4 / 100)
                            Case "NET"
                                ' A NET tier 4 works on whatever tiers 1 to 3 left.
                                gvDiscountAmt = gvUnitPrice * (U_Disc4 / 100)
                        End Select

                        gvUnitPrice = gvUnitPrice - gvDiscountAmt

                        ' Tier 4 searches groups 4 to 8. With only groups 1 to 3 set, it is
                        ' dropped.
                        If Trim(BPGroup4) <> "" Then
                            Grp4Amt = Grp4Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup5) <> "" Then
                            Grp5Amt = Grp5Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup6) <> "" Then
                            Grp6Amt = Grp6Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup7) <> "" Then
                            Grp7Amt = Grp7Amt + gvDiscountAmt
                        ElseIf Trim(BPGroup8) <> "" Then
                            Grp8Amt = Grp8Amt + gvDiscountAmt
                        End If

                    End If

                End If
            Next

            'add last row item
            If Trim(BPGroup1) <> "" Then
                ' Inserts the last department's totals, since no following line triggers a break
                ' for it. If the query returned no lines, this still inserts a zero line for each
                ' set group, with empty dimension codes.
                SQLString = "Insert Into invoicel ( " & _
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
                            " taxCode, taxAmount " & _
                            " ) " & _
                            "   SELECT         '" & Session.Item("transNo") & "', " & _
                            "       '" & Session.Item("brcode") & "', " & _
                            "       '" & Session.Item("usercd") & "', " & _
                            "       itmcode, " & _
                            "       itmcode, " & _
                            "       '" & Replace(Trim(BPGroup1), "'", "''") & "', " & _
                            "       '" & Grp1Amt & "', " & _
                            "       '1', " & _
                            "       '-1', " & _
                            "       '', " & _
                            "       '', " & _
                            "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                            "       now(), " & _
                            "       '0', " & _
                            "       'FG', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp1Amt * -1, Grp1Amt * -1 + Grp1Amt * ((exchangeRate * -1) / 100)) & "', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp1Amt * -1, Grp1Amt * -1 + Grp1Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                            "       '" & WTaxCode & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp1Amt * ((exchangeRate * -1) / 100)) & "' " & _
                            "   From ITEM  " & _
                            "   Where itmnme = '" & Replace(Trim(BPGroup1), "'", "''") & "'" & _
                            " order by dtadded limit 1 " & _
                            "  "
                helper.RunSQL(SQLString, Session.Item("dbName"))
            End If

            ' Final line for group 2, with the same layout and sign rules as the group 1 line.
            If Trim(BPGroup2) <> "" Then
                SQLString = "Insert Into invoicel ( " & _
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
                            " taxCode, taxAmount " & _
                            " ) " & _
                            "   SELECT         '" & Session.Item("transNo") & "', " & _
                            "       '" & Session.Item("brcode") & "', " & _
                            "       '" & Session.Item("usercd") & "', " & _
                            "       itmcode, " & _
                            "       itmcode, " & _
                            "       '" & Replace(Trim(BPGroup2), "'", "''") & "', " & _
                            "       '" & Grp2Amt & "', " & _
                            "       '1', " & _
                            "       '-1', " & _
                            "       '', " & _
                            "       '', " & _
                            "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                            "       now(), " & _
                            "       '0', " & _
                            "       'FG', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp2Amt * -1, Grp2Amt * -1 + Grp2Amt * ((exchangeRate * -1) / 100)) & "', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp2Amt * -1, Grp2Amt * -1 + Grp2Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                            "       '" & WTaxCode & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp2Amt * ((exchangeRate * -1) / 100)) & "' " & _
                            "   From ITEM  " & _
                            "   Where itmnme = '" & Replace(Trim(BPGroup2), "'", "''") & "'" & _
                            " order by dtadded limit 1 " & _
                            "  "

                helper.RunSQL(SQLString, Session.Item("dbName"))
            End If
            'BP Group3
            If Trim(BPGroup3) <> "" Then
                ' Final line for group 3, using the codes of the last department scanned.
                SQLString = "Insert Into invoicel ( " & _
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
                            " taxCode, taxAmount " & _
                            " ) " & _
                            "   SELECT         '" & Session.Item("transNo") & "', " & _
                            "       '" & Session.Item("brcode") & "', " & _
                            "       '" & Session.Item("usercd") & "', " & _
                            "       itmcode, " & _
                            "       itmcode, " & _
                            "       '" & Replace(Trim(BPGroup3), "'", "''") & "', " & _
                            "       '" & Grp3Amt & "', " & _
                            "       '1', " & _
                            "       '-1', " & _
                            "       '', " & _
                            "       '', " & _
                            "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                            "       now(), " & _
                            "       '0', " & _
                            "       'FG', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp3Amt * -1, Grp3Amt * -1 + Grp3Amt * ((exchangeRate * -1) / 100)) & "', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp3Amt * -1, Grp3Amt * -1 + Grp3Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                            "       '" & WTaxCode & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp3Amt * ((exchangeRate * -1) / 100)) & "' " & _
                            "   From ITEM  " & _
                            "   Where itmnme = '" & Replace(Trim(BPGroup3), "'", "''") & "'" & _
                            " order by dtadded limit 1 " & _
                            "  "
                helper.RunSQL(SQLString, Session.Item("dbName"))
            End If
            'BP Group4
            If Trim(BPGroup4) <> "" Then
                ' Final line for group 4. Its total is whatever the last department routed to it.
                SQLString = "Insert Into invoicel ( " & _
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
                            " taxCode, taxAmount " & _
                            " ) " & _
                            "   SELECT         '" & Session.Item("transNo") & "', " & _
                            "       '" & Session.Item("brcode") & "', " & _
                            "       '" & Session.Item("usercd") & "', " & _
                            "       itmcode, " & _
                            "       itmcode, " & _
                            "       '" & Replace(Trim(BPGroup4), "'", "''") & "', " & _
                            "       '" & Grp4Amt & "', " & _
                            "       '1', " & _
                            "       '-1', " & _
                            "       '', " & _
                            "       '', " & _
                            "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                            "       now(), " & _
                            "       '0', " & _
                            "       'FG', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp4Amt * -1, Grp4Amt * -1 + Grp4Amt * ((exchangeRate * -1) / 100)) & "', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp4Amt * -1, Grp4Amt * -1 + Grp4Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                            "       '" & WTaxCode & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp4Amt * ((exchangeRate * -1) / 100)) & "' " & _
                            "   From ITEM  " & _
                            "   Where itmnme = '" & Replace(Trim(BPGroup4), "'", "''") & "'" & _
                            " order by dtadded limit 1 " & _
                            "  "
                helper.RunSQL(SQLString, Session.Item("dbName"))
            End If
            'BP Group5
            If Trim(BPGroup5) <> "" Then
                ' Final line for group 5. It is non-zero only when lower groups were blank for
                ' some tier.
                SQLString = "Insert Into invoicel ( " & _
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
                            " taxCode, taxAmount " & _
                            " ) " & _
                            "   SELECT         '" & Session.Item("transNo") & "', " & _
                            "       '" & Session.Item("brcode") & "', " & _
                            "       '" & Session.Item("usercd") & "', " & _
                            "       itmcode, " & _
                            "       itmcode, " & _
                            "       '" & Replace(Trim(BPGroup5), "'", "''") & "', " & _
                            "       '" & Grp5Amt & "', " & _
                            "       '1', " & _
                            "       '-1', " & _
                            "       '', " & _
                            "       '', " & _
                            "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                            "       now(), " & _
                            "       '0', " & _
                            "       'FG', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp5Amt * -1, Grp5Amt * -1 + Grp5Amt * ((exchangeRate * -1) / 100)) & "', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp5Amt * -1, Grp5Amt * -1 + Grp5Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                            "       '" & WTaxCode & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp5Amt * ((exchangeRate * -1) / 100)) & "' " & _
                            "   From ITEM  " & _
                            "   Where itmnme = '" & Replace(Trim(BPGroup5), "'", "''") & "'" & _
                            " order by dtadded limit 1 " & _
                            "  "
                helper.RunSQL(SQLString, Session.Item("dbName"))
            End If
            'BP Group6
            If Trim(BPGroup6) <> "" Then
                ' Final line for group 6, inserted whenever the group is set and an item with its
                ' name exists.
                SQLString = "Insert Into invoicel ( " & _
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
                            " taxCode, taxAmount " & _
                            " ) " & _
                            "   SELECT         '" & Session.Item("transNo") & "', " & _
                            "       '" & Session.Item("brcode") & "', " & _
                            "       '" & Session.Item("usercd") & "', " & _
                            "       itmcode, " & _
                            "       itmcode, " & _
                            "       '" & Replace(Trim(BPGroup6), "'", "''") & "', " & _
                            "       '" & Grp6Amt & "', " & _
                            "       '1', " & _
                            "       '-1', " & _
                            "       '', " & _
                            "       '', " & _
                            "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                            "       now(), " & _
                            "       '0', " & _
                            "       'FG', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp6Amt * -1, Grp6Amt * -1 + Grp6Amt * ((exchangeRate * -1) / 100)) & "', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp6Amt * -1, Grp6Amt * -1 + Grp6Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                            "       '" & WTaxCode & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp6Amt * ((exchangeRate * -1) / 100)) & "' " & _
                            "   From ITEM  " & _
                            "   Where itmnme = '" & Replace(Trim(BPGroup6), "'", "''") & "'" & _
                            " order by dtadded limit 1 " & _
                            "  "
                helper.RunSQL(SQLString, Session.Item("dbName"))
            End If
            'BP Group7
            If Trim(BPGroup7) <> "" Then
                ' Final line for group 7, with the same negative-quantity layout.
                SQLString = "Insert Into invoicel ( " & _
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
                            " taxCode, taxAmount " & _
                            " ) " & _
                            "   SELECT         '" & Session.Item("transNo") & "', " & _
                            "       '" & Session.Item("brcode") & "', " & _
                            "       '" & Session.Item("usercd") & "', " & _
                            "       itmcode, " & _
                            "       itmcode, " & _
                            "       '" & Replace(Trim(BPGroup7), "'", "''") & "', " & _
                            "       '" & Grp7Amt & "', " & _
                            "       '1', " & _
                            "       '-1', " & _
                            "       '', " & _
                            "       '', " & _
                            "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                            "       now(), " & _
                            "       '0', " & _
                            "       'FG', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp7Amt * -1, Grp7Amt * -1 + Grp7Amt * ((exchangeRate * -1) / 100)) & "', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp7Amt * -1, Grp7Amt * -1 + Grp7Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                            "       '" & WTaxCode & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp7Amt * ((exchangeRate * -1) / 100)) & "' " & _
                            "   From ITEM  " & _
                            "   Where itmnme = '" & Replace(Trim(BPGroup7), "'", "''") & "'" & _
                            " order by dtadded limit 1 " & _
                            "  "
                helper.RunSQL(SQLString, Session.Item("dbName"))
            End If
            'BP Group8
            If Trim(BPGroup8) <> "" Then
                ' Last insert. After it, each set group with a matching item has one line for the
                ' final department.
                SQLString = "Insert Into invoicel ( " & _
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
                            " taxCode, taxAmount " & _
                            " ) " & _
                            "   SELECT         '" & Session.Item("transNo") & "', " & _
                            "       '" & Session.Item("brcode") & "', " & _
                            "       '" & Session.Item("usercd") & "', " & _
                            "       itmcode, " & _
                            "       itmcode, " & _
                            "       '" & Replace(Trim(BPGroup8), "'", "''") & "', " & _
                            "       '" & Grp8Amt & "', " & _
                            "       '1', " & _
                            "       '-1', " & _
                            "       '', " & _
                            "       '', " & _
                            "       '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " & _
                            "       now(), " & _
                            "       '0', " & _
                            "       'FG', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp8Amt * -1, Grp8Amt * -1 + Grp8Amt * ((exchangeRate * -1) / 100)) & "', " & _
                            "       '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", Grp8Amt * -1, Grp8Amt * -1 + Grp8Amt * ((exchangeRate * -1) / 100)) * CDbl(txtExchangeRate.Text) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode2) & "', " & _
                            "       '" & MySqlHelper.EscapeString(ocrCode3) & "'," & _
                            "       '" & WTaxCode & "', " & _
                            "       '" & IIf(exchangeRate = 0 Or lineCurrency = "E", 0, Grp8Amt * ((exchangeRate * -1) / 100)) & "' " & _
                            "   From ITEM  " & _
                            "   Where itmnme = '" & Replace(Trim(BPGroup8), "'", "''") & "'" & _
                            " order by dtadded limit 1 " & _
                            "  "
                helper.RunSQL(SQLString, Session.Item("dbName"))
            End If

        End If

        ' Called only after every delete, update and insert above has run.
        PopulateItems(Nothing)
        ' Grid editing is switched off and the Edit button re-enabled. Apply and the exchange-rate
        ' box stay disabled until editing starts again.
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
        txtExchangeRate.Enabled = False
    End Sub

End Class
