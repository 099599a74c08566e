' Handles the editing, recalculation and lookup actions of the goods receipt form's item grid.
' Apply-changes writes edited quantities back to grpol rows: an FG header row scales its
' bill-of-materials component lines, and every other row gets its discount, tax and line totals
' recomputed from its stored values. It then reloads the grid and locks it through
' EnableDisableGvList, and Edit-list unlocks it again. The dimension search fills a popup grid,
' and the selected row writes a cost-center code into one of five OcrCode boxes on the grid row it
' names. The remaining handlers build print-layout links and add checked or barcode-matched items,
' saving session state before reloading the page.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Checks each data row and skips a row when its quantity text is unchanged. The first
    ''' non-numeric quantity shows a popup and exits the whole handler. Rows before it are already
    ''' written, and the grid stays editable because the lock at the end never runs. EnableEdit is
    ''' set before any validation, so it stays "True" even on that early exit.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Session("EnableEdit") = "True"
        Dim sql As String = ""
        Dim x As New BasePage
        For Each row As GridViewRow In gvList.Rows
            If row.RowType = DataControlRowType.DataRow Then
                ' The item code cell holds HTML-encoded text, so it is decoded before it is used
                ' in SQL and messages.
                Dim lItmCode As String = HttpUtility.HtmlDecode(row.Cells(1).Text)
                Dim lItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lCurrentQty As Label = TryCast(row.Cells(0).FindControl("lblItemQty"), Label)
                Dim lBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
                Dim lBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
                Dim lGrpolID As Label = TryCast(row.Cells(0).FindControl("lblGrpolID"), Label)
                ' A positive bomID with class FG (compared case-insensitively) takes the
                ' bill-of-materials path. Everything else, including RM component lines, is
                ' repriced below. And is not short-circuiting, so a non-numeric bomID label throws
                ' even when the class differs.
                If CDbl(lBomID.Text) > 0 And UCase(lBomClass.Text) = "FG" Then
                    ' The comparison is textual, so "5" against "5.00" counts as a change and the
                    ' row is rewritten.
                    If lItemQty.Text = lCurrentQty.Text Then
                    Else
                        If IsNumeric(lItemQty.Text) = False Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(lItmCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        Else
                            If CDbl(lBomID.Text) > 0 And UCase(lBomClass.Text) = "FG" Then
                                ' The header is matched by an empty transno, the session branch
                                ' and user, the item code, the bomID and class FG, rather than by
                                ' grpolID.
                                sql = "Update grpol set   " _
                                            & "qty = '" & CDbl(lItemQty.Text) & "' " _
                                            & "where transno='" & "" & "' " _
                                            & "       and brcode='" & Session("brcode") & "' " _
                                            & "       and usercd='" & Session("usercd") & "' " _
                                            & "       and itemcd='" & EscapeSqlValue(Trim(lItmCode)) & "' " _
                                            & "       and bomID='" & EscapeSqlValue(lBomID.Text) & "' " _
                                            & "       and bomClass='FG' "
                                x.RunSQL(sql, Session("dbName"))
                                ' Each RM line sharing the bomID is set to the new FG quantity
                                ' times its per-unit quantity in bomrawmaterials. For example, an
                                ' FG quantity of 3 and b.qty of 2.5 give 7.5. The inner join
                                ' leaves RM lines with no matching bomrawmaterials row untouched.
                                sql = "Update grpol ln JOIN bomrawmaterials b on b.bomID = ln.bomID and ln.itemcd= b.itemcode  set   " _
                                            & "ln.qty = (" & CDbl(lItemQty.Text) & " * b.qty) " _
                                            & "where ln.transno='" & "" & "' " _
                                            & "       and ln.brcode='" & Session("brcode") & "' " _
                                            & "       and ln.usercd='" & Session("usercd") & "' " _
                                            & "       and ln.bomID='" & EscapeSqlValue(lBomID.Text) & "' " _
                                            & "       and ln.bomClass='RM' "
                                x.RunSQL(sql, Session("dbName"))
                            End If
                        End If
                    End If
                Else
                    If lItemQty.Text = lCurrentQty.Text Then
                    Else
                        If IsNumeric(lItemQty.Text) = False Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(lItmCode, "'", ""), "Invalid quantity")
                            Exit Sub
                        Else
                            'Compute Details
                            Dim dt As New DataTable
                            ' These defaults stay in effect when the grpolID lookup returns no
                            ' row, so the totals then come out as zero.
                            Dim unitPrice As Double = 0
                            Dim exchangeRate As Double = 1
                            Dim ItemsPerUnit As Double = 1
                            Dim UoMCode As String = ""
                            Dim inventoryUOM As String = ""
                            Dim oDiscount As Double = 0
                            Dim ItmTaxCode As String = ""
                            Dim taxType As String = ""
                            Dim taxRate As Double = 0
                            Dim taxAmount As Double = 0
                            Dim currencyCode As String = "PHP"
                            Dim lineTotalLocal As Double = 0
                            Dim lineTotalForeign As Double = 0
                            ' If several rows came back, the last one's values would win. A DBNull
                            ' in any of the copied columns makes its assignment throw.
                            sql = "Select * from grpol where grpolID = '" & EscapeSqlValue(lGrpolID.Text) & "'"
                            dt = x.GetSQLQuery(sql, Session("dbName"))
                            For Each dr As DataRow In dt.Rows
                                unitPrice = dr("unitPrice")
                                exchangeRate = dr("exchangeRate")
                                ItemsPerUnit = dr("ItemsPerUnit")
                                UoMCode = dr("UoMCode")
                                inventoryUOM = dr("inventoryUOM")
                                oDiscount = dr("discount")
                                ItmTaxCode = dr("taxCode")
                                currencyCode = dr("currencyCode")
                            Next
                            'Get Tax Details
                            Dim dtTax As New DataTable
                            ' A missing rate becomes '0' through ifnull, and an unknown tax code
                            ' returns no row, which leaves taxRate at 0.
                            sql = "select  " _
                                        & "ifnull(t.name,'') as taxName, " _
                                        & "         ifnull(t.rate,'0') as rate " _
                                        & "From TaxGroup t where t.code = '" & EscapeSqlValue(Trim(ItmTaxCode)) & "' "
                            dtTax = x.GetSQLQuery(sql, Session("dbName"))
                            For Each rTax As DataRow In dtTax.Rows
                                taxRate = rTax("rate")
                            Next
                            ' A blank tax code gives type E and a non-blank one gives type L. Only
                            ' type L with a positive rate produces tax below.
                            If Trim(ItmTaxCode) = "" Then
                                taxType = "E"
                            Else
                                taxType = "L"
                            End If


                            ' Service documents ignore units of measure, so the price multiplies
                            ' the quantity directly.
                            If cboDocType.SelectedValue = "Service" Then
                                UoMCode = ""
                                inventoryUOM = ""
                                ItemsPerUnit = 1
                            End If
                            ' The percentage is kept here because oDiscount is overwritten with an
                            ' amount on the next line, and the percentage is what gets stored
                            ' back.
                            Dim lineDiscountPct As Double = oDiscount
                            ' Worked example: price 100, ItemsPerUnit 12, quantity 2 and discount
                            ' 10 give a gross of 2400 and a discount of 240. A rate of 12 then
                            ' gives tax of (2400 − 240) × 0.12 = 259.2.
                            oDiscount = (unitPrice * ItemsPerUnit * CDbl(lItemQty.Text) * (oDiscount / 100))
                            If taxRate > 0 And taxType = "L" Then
                                taxAmount = ((unitPrice * ItemsPerUnit * CDbl(lItemQty.Text)) - oDiscount) * (taxRate / 100)
                            Else
                                taxAmount = 0
                            End If

                            ' Continuing the example, the foreign total is 2400 − 240 + 259.2 =
                            ' 2419.2.
                            lineTotalForeign = (unitPrice * ItemsPerUnit * CDbl(lItemQty.Text)) - oDiscount + taxAmount
                            ' The exchange rate comes from the stored row, not from the
                            ' txtExchangeRate box, so an exchange rate of 1 leaves 2419.2 as the
                            ' local total.
                            lineTotalLocal = lineTotalForeign * exchangeRate
                            ' The discount column keeps the line's percentage used above.
                            sql = "Update grpol set   " _
                                            & "unitprice = '" & unitPrice & "', " _
                                            & "   currencyCode  = '" & EscapeSqlValue(currencyCode) & "', " _
                                            & "   exchangeRate = '" & exchangeRate & "', " _
                                            & "   qty = '" & CDbl(lItemQty.Text) & "', " _
                                            & "   UoMCode = '" & EscapeSqlValue(UoMCode) & "', " _
                                            & "   discount = '" & lineDiscountPct & "', " _
                                            & "   inventoryUOM = '" & EscapeSqlValue(inventoryUOM) & "', " _
                                            & "   ItemsPerUnit = '" & ItemsPerUnit & "', " _
                                            & "   taxCode = '" & EscapeSqlValue(ItmTaxCode) & "', " _
                                            & "   taxAmount = '" & taxAmount & "', " _
                                            & "   lineTotalLocal = '" & lineTotalLocal & "', " _
                                            & "   lineTotalForeign = '" & lineTotalForeign & "' " _
                                            & "where grpolID='" & EscapeSqlValue(lGrpolID.Text) & "' "
                            ' Every priced field is written back by grpolID in one statement.
                            x.RunSQL(sql, Session("dbName"))
                        End If
                    End If
                End If
            End If
        Next
        'End compute details
        PopulateItems()
        ' Returns the grid and buttons to view mode, the reverse of btnEditList_Click.
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
        txtExchangeRate.Enabled = False
    End Sub

    ''' <summary>
    ''' Toggles every row's quantity box and column 8 together. The add-item button appears only
    ''' when enabling and Q_GRPOShowAddItem is "Y"; disabling always hides it.
    ''' </summary>
    Sub EnableDisableGvList(ByVal mEnable As Boolean)
        If mEnable = True Then
            For Each row In gvList.Rows
                Dim lItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                lItemQty.Enabled = True
            Next
            ' The column is addressed by position, so reordering the grid's columns changes which
            ' one this toggles.
            gvList.Columns(8).Visible = True
            If Session("Q_GRPOShowAddItem") = "Y" Then
                btnAddItem.Visible = True
            Else
                btnAddItem.Visible = False
            End If
        Else
            For Each row In gvList.Rows
                Dim lItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                lItemQty.Enabled = False
            Next
            gvList.Columns(8).Visible = False
            btnAddItem.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Matches costcenter rows by a prcCode prefix or a prcName substring within the dimension in
    ''' txtDimCode, sorted by name. An empty search matches the whole dimension. txtRow is echoed as
    ''' the iRow column so each result row carries the target grid row index to the selection
    ''' handler.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As New DataTable
        Dim x As New BasePage
        Dim sql As String = ""
        ' Backslashes are doubled here and again inside EscapeSqlValue, so one typed backslash
        ' becomes four in the SQL text.
        sql = "select prcCode as prcCode, " _
                        & "       prcName, " _
                        & "       dimcode,  " _
                        & "       '" & EscapeSqlValue(txtRow.Text) & "' as iRow  From costcenter  where (prcCode like '" & EscapeSqlValue(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' " _
                        & "   or prcName like '%" & EscapeSqlValue(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%') " _
                        & "   and dimcode='" & EscapeSqlValue(txtDimCode.Text) & "' Order by prcName "
        dt = x.GetSQLQuery(sql, Session("dbName"))

        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ' Re-opens the popup on the client after the postback through ShowSearchDimension.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Reads the chosen code from cell 0, the target gvList row from lblGvRow and the box number
    ''' from lblGvDimcoded. The Select Case compares the label text numerically, so values outside
    ''' 1–5 leave every box unchanged.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim lcode As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim lDimCode As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lRowNo As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)
        ' The row index comes from txtRow at search time, so it points at the wrong row if the
        ' grid was rebound with a different order in between.
        Dim row As GridViewRow = Me.gvList.Rows(CInt(lRowNo.Text))
        Dim txtOcrCode1 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)

        Select Case lDimCode.Text
            Case 1
                txtOcrCode1.Text = lcode
            Case 2
                txtOcrCode2.Text = lcode
            Case 3
                txtOcrCode3.Text = lcode
            Case 4
                txtOcrCode4.Text = lcode
            Case 5
                txtOcrCode5.Text = lcode
        End Select

        ' Empties and hides the result grid, then closes the popup on the client.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Unlocks the grid for editing, the mirror of the end of btnApplyChanges_Click, and sets
    ''' EnableEdit to the opposite value.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        Session("EnableEdit") = "False"
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        txtExchangeRate.Enabled = True
    End Sub
    ''' <summary>
    ''' Lists active layouts for module 24 whose docType equals the first letter of the selected
    ''' document type; for example, "Service" gives "S". Each layout becomes a menu item that opens
    ''' PrintReportForm with the module, the layoutID and the session's grpotransNo. The list is
    ''' cleared first, so repeated calls do not duplicate entries.
    ''' </summary>
    Sub GetPrintLayout()
        Dim x As New BasePage
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim FullString As String = ""
        ulPrint.Controls.Clear()
        sql = "SELECT layoutID, " _
                    & "        layoutName FROM RPTLOUT Where isActive=1 " _
                    & "     and moduleID = '" & 24 & "' " _
                    & "     and docType = '" & EscapeSqlValue(Mid(cboDocType.SelectedValue, 1, 1)) & "' "
        dt = x.GetSQLQuery(sql, Session("dbName"))
        For Each dr As DataRow In dt.Rows
            FullString = "<li style='padding-6'> " _
                    & "       <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & 24 & "&l=" & dr("layoutID") & "&t=" & Session("grpotransNo") & """); return false;'>  " _
                    & "         <div class='dropdown-message small'>" & dr("layoutName") & "</div> " _
                    & "       </a> " _
                    & "       <div class='dropdown-divider'></div>  " _
                    & " </li> "
            ulPrint.Controls.Add(New LiteralControl(FullString))
        Next
    End Sub
    ''' <summary>
    ''' Adds each checked item by its decoded code, then saves the session and redirects to the same
    ''' URL. SaveSession has to run before Redirect because the redirect ends the response.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each row In gvItemList.Rows
            Dim chkId As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            Dim lItemCode As String = HttpUtility.HtmlDecode(row.Cells(1).Text)

            If chkId.Checked Then
                AddItem(lItemCode)
            End If
        Next
        txtSearchItem.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub
    ''' <summary>
    ''' A blank barcode is rejected. Otherwise only the earliest-added active sales item with that
    ''' barcode is added, and Exit For guards against more rows. When nothing matches, nothing is
    ''' added, but the page still saves and reloads.
    ''' </summary>
    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim sql As String = ""
        Dim x As New BasePage
        Dim dt As New DataTable
        If Trim(txtItemSerialNo.Text) = "" Then
            ShowPopupMessage("Please enter barcode", "No barcode")
            Exit Sub
        End If

        sql = "Select itmcode From Item where barcode = '" & EscapeSqlValue(Trim(txtItemSerialNo.Text)) & "'  " _
                 & " and isactive =1   " _
                 & " and salesItem = 1 Order by dtadded Limit 1"
        dt = x.GetSQLQuery(sql, Session("dbName"))
        For Each dr As DataRow In dt.Rows
            AddItem(dr("itmcode"))
            Exit For
        Next
        txtSearchItem.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes so values sit inside quoted SQL literals; for example,
    ''' O'Neil\ becomes O''Neil\\.
    ''' </summary>
    Private Function EscapeSqlValue(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

End Class
