' Lets the user put the invoice line grid into edit mode and expand a child grid of raw-material
' lines under any line that has a BOM. btnEditList_Click calls EnableDisableGvList(True) and then
' enables btnApplyChanges and btnApplyDP. EnableDisableGvList switches each row's custom-field and
' fixed controls between enabled with the "gvTextEdit" style and disabled with the "gvText" style,
' and shows or hides column 8. Show_Hide_ChildGrid loads raw-material lines for the row's BOM,
' either from the current user's unsaved draft or from the saved transaction, and writes their
' subtotal in the child grid's footer. The child price boxes copy btnApplyChanges.Enabled at the
' moment a row is expanded, so edit mode only reaches child grids that are expanded after Edit
' List is clicked.
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.UI
Imports VB = Microsoft.VisualBasic
Imports System.Web.HttpContext
Partial Class ARDownpaymentInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Enters edit mode and then disables its own button so edit mode cannot be entered twice.
    ''' Show_Hide_ChildGrid later reads btnApplyChanges.Enabled to decide whether child price boxes
    ''' are editable.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        Call EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        btnApplyDP.Enabled = True
    End Sub
    ''' <summary>
    ''' Click handler for the plus/minus ImageButton in each gvList row. CommandArgument holds the
    ''' toggle state: "Show" means the panel is collapsed and this click expands it, "Hide" means
    ''' this click collapses it.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(sender As Object, e As EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)

        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"
            ' The parent row's data key is the BOM id. A key of "0" means the line has no BOM, so
            ' the panel opens but nothing is queried or bound.
            Dim bomID As String = gvList.DataKeys(row.RowIndex).Value.ToString
            Dim gv As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
            Dim oDt As New DataTable
            Dim oBase As New BasePage
            Dim SQL As String = ""
            Dim mSubTotal As Double = 0
            ' Doubles backslashes and then single quotes so session values and the BOM id can sit
            ' inside quoted SQL literals. For example, O'Ne\x becomes O''Ne\\x.
            Dim SqlValue As Func(Of Object, String) = Function(v) Replace(Replace(CStr(v), "\", "\\"), "'", "''")
            If bomID <> "0" Then
                ' An empty transNo means the document has not been saved yet. Draft lines carry an
                ' empty transno and lnstatus, so they are also filtered by the current branch and
                ' user to show only this user's draft.
                If Session("transNo") = "" Then
                    ' Picks only RM-class lines under this BOM. lineTotal takes the local total
                    ' when the line currency is PHP and the foreign total otherwise, formatted to
                    ' 6 decimals. bomQty is the quantity from bomrawmaterials for this BOM and
                    ' item, or 0 when there is no match.
                    SQL = "select p.serNo," & _
                        "        p.itemcd," & _
                        "        p.itemnm," & _
                        "        p.qty," & _
                        "        p.qty as openQty," & _
                        "        ifnull(p.UoMCode,'') as UoMCode," & _
                        "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                        "        format(ifnull(p.unitPrice,0),6) as uprice," & _
                        "        ifnull(p.bomID,'0') as bomID," & _
                        "        ifnull(p.bomClass,'') as bomClass," & _
                        "        p.discount," & _
                        "        p.inventoryUoM," & _
                        "        p.ItemsPerUnit," & _
                        "        p.taxCode," & _
                        "        p.taxAmount," & _
                        "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                        " else p.lineTotalForeign end),0)),6) as lineTotal," & _
                        "        ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty," & _
                        "        p.lineCurrency," & _
                        "        p.currencyCode," & _
                        "        p.wrhse," & _
                        "        p.invlID as id " & _
                        "From ardownpaymentinvoicel p " & _
                        "Left Join Item I on p.itemcd = I.itmcode " & _
                        "where p.transno=''        and p.lnstatus=''        and p.brcode='" & SqlValue(Session("brcode")) & "'" & _
                        "       and p.usercd='" & SqlValue(Session("usercd")) & "' " & _
                        "       and ifnull(p.bomID,'0') = '" & SqlValue(bomID) & "' " & _
                        "       and ifnull(p.bomClass,'')='RM' " & _
                        "Order by id "

                Else
                    ' A saved document is matched by transaction number alone, with no branch or
                    ' user filter, so any user sees the same raw-material lines.
                    SQL = "select p.serNo," & _
                        "        p.itemcd," & _
                        "        p.itemnm," & _
                        "        p.qty," & _
                        "        p.qty as openQty," & _
                        "        ifnull(p.UoMCode,'') as UoMCode," & _
                        "        format(ifnull(p.exchangeRate,0),6) as exchangeRate," & _
                        "        format(ifnull(p.unitPrice,0),6) as uprice," & _
                        "        ifnull(p.bomID,'0') as bomID," & _
                        "        ifnull(p.bomClass,'') as bomClass," & _
                        "        p.discount," & _
                        "        p.inventoryUoM," & _
                        "        p.ItemsPerUnit," & _
                        "        p.taxCode," & _
                        "        p.taxAmount," & _
                        "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                        " else p.lineTotalForeign end),0)),6) as lineTotal," & _
                        "        ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty," & _
                        "        p.lineCurrency," & _
                        "        p.currencyCode," & _
                        "        p.wrhse," & _
                        "        p.invlID as id " & _
                        "From ardownpaymentinvoicel p " & _
                        "Left Join Item I on p.itemcd = I.itmcode " & _
                        "where p.transno='" & SqlValue(Session("transNo")) & "' " & _
                        "       and ifnull(p.bomID,'0') = '" & SqlValue(bomID) & "' " & _
                        "       and ifnull(p.bomClass,'')='RM' " & _
                        "Order by id "
                End If
                ' Runs the query through BasePage against the database named in the session.
                oDt = oBase.GetSQLQuery(SQL, Session("dbName"))
                ' Keeps the BOM id on the child grid itself, so the grid carries it without a
                ' lookup in the parent row.
                gv.ToolTip = bomID
                gv.DataSource = oDt
                gv.DataBind()
                ' Adds up every child line's lineTotal through late-bound conversion to Double.
                ' For example, 100.500000 plus 20.250000 gives 120.75, which the footer shows as
                ' 120.750000.
                For Each dr In oDt.Rows
                    mSubTotal = mSubTotal + dr("lineTotal")
                Next
                ' The footer is only filled when the query returned rows. An empty bind leaves no
                ' data rows, and the subtotal would be zero anyway.
                If oDt.Rows.Count > 0 Then
                    ' Cell 5 holds the caption and cell 6 holds the amount. These indexes depend
                    ' on the column order of gvRawmaterials and must change with it.
                    CType(gv.FooterRow.Cells(5), TableCell).Text = " Subtotal:"
                    CType(gv.FooterRow.Cells(6), TableCell).Text = VB.FormatNumber(mSubTotal, 6)

                    CType(gv.FooterRow.Cells(6), TableCell).HorizontalAlign = HorizontalAlign.Right
                End If
                ' Finds the same child grid again, this time through the row's first cell. Its
                ' price boxes follow btnApplyChanges.Enabled: a grid expanded before Edit List
                ' keeps disabled boxes until it is collapsed and expanded again.
                Dim GridView1 As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)
                For Each gvRow As GridViewRow In GridView1.Rows
                    If gvRow.RowType = DataControlRowType.DataRow Then
                        Dim ctrl As TextBox = DirectCast(gvRow.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        ctrl.Enabled = btnApplyChanges.Enabled
                    End If
                Next
            End If
        Else
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when the trimmed class is "FG" and the id is positive. For example, ("FG
    ''' ", 5) gives True, while ("FG", 0) and ("RM", 5) give False.
    ''' </summary>
    Function IsFG(mBomClass As String, mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then Return True Else Return False
    End Function
    ''' <summary>
    ''' Toggles every gvList row between editable and read-only. It runs one pass that sets Enabled
    ''' on user-defined fields, then a second pass that styles the user-defined fields and enables
    ''' or disables and styles the fixed line controls.
    ''' </summary>
    Public Sub EnableDisableGvList(ByVal mEnable As Boolean)
        Dim dt As New DataTable
        For Each row In gvList.Rows
            ' Fetches the line table's custom-field definitions again for each row. After the
            ' loop, dt holds the last fetch, and both later passes reuse it. When gvList has no
            ' rows, dt stays an empty table and the later passes do nothing.
            dt = CustomFields(g_TableNameLine)
            For Each dr In dt.Rows

                ' A validationType of "N" maps to a textbox named "txtU_" plus aliasID, and "V"
                ' maps to a dropdown named "cboU_" plus aliasID. Any other type has no control
                ' here and is skipped.
                Select Case dr("validationType")
                    Case "N"
                        Dim txtControl As TextBox = row.FindControl("txtU_" & dr("aliasID"))
                        txtControl.Enabled = mEnable
                    Case "V"
                        Dim cboControl As DropDownList = row.FindControl("cboU_" & dr("aliasID"))
                        cboControl.Enabled = mEnable
                End Select
            Next
        Next
        ' Edit pass: restyles the custom fields and enables the fixed per-row controls, using the
        ' same name-based lookups as the first pass.
        If mEnable Then
            For Each row In gvList.Rows
                For Each dr In dt.Rows
                    Select Case dr("validationType")
                        Case "N"
                            Dim txtControl As TextBox = row.FindControl("txtU_" & dr("aliasID"))
                            txtControl.CssClass = "gvTextEdit"
                        Case "V"
                            Dim cboControl As DropDownList = row.FindControl("cboU_" & dr("aliasID"))
                            cboControl.CssClass = "gvTextEdit"
                    End Select
                Next
                ' Controls are found by ID through the first cell. FindControl searches the row's
                ' naming container, so the template field they sit in does not matter.
                Dim mPriceCtrl As TextBox = (TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox))
                Dim mQtyCtrl As TextBox = (TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox))
                Dim mBomClassCtrl As Label = (TryCast(row.Cells(0).FindControl("lblBomClass"), Label))
                Dim mBomIDCtrl As Label = (TryCast(row.Cells(0).FindControl("lblBomID"), Label))
                Dim taxCodeCtrl As DropDownList = (TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList))
                Dim cboGvWarehouseCtrl As DropDownList = (TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList))
                Dim DiscountCtrl As TextBox = (TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox))
                Dim txtDiscountAmountCtrl As TextBox = (TryCast(row.Cells(0).FindControl("txtDiscountAmount"), TextBox))
                Dim OcrCodeCtrl As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox))
                Dim OcrCodeCtrl2 As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox))
                Dim OcrCodeCtrl3 As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox))
                Dim OcrCodeCtrl4 As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox))
                Dim OcrCodeCtrl5 As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox))
                Dim VatIncCtrl As DropDownList = (TryCast(row.Cells(0).FindControl("cboVATInc"), DropDownList))
                Dim WtaxCodeCtrl As DropDownList = (TryCast(row.Cells(0).FindControl("cboGvWtax"), DropDownList))
                ' Enables the VAT-inclusive and withholding-tax dropdowns, the five OcrCode boxes,
                ' quantity, tax code, warehouse and both discount fields for every row.
                VatIncCtrl.Enabled = True
                WtaxCodeCtrl.Enabled = True
                OcrCodeCtrl.Enabled = True
                OcrCodeCtrl2.Enabled = True
                OcrCodeCtrl3.Enabled = True
                OcrCodeCtrl4.Enabled = True
                OcrCodeCtrl5.Enabled = True
                mQtyCtrl.Enabled = True
                taxCodeCtrl.Enabled = True
                cboGvWarehouseCtrl.Enabled = True
                DiscountCtrl.Enabled = True
                txtDiscountAmountCtrl.Enabled = True
                If (mBomClassCtrl.Text = "FG" And CDbl(mBomIDCtrl.Text) > 0) Then
                    mPriceCtrl.Enabled = True
                Else
                    mPriceCtrl.Enabled = True

                End If

                mQtyCtrl.CssClass = "gvTextEdit"
                VatIncCtrl.CssClass = "gvTextEdit"
                mQtyCtrl.CssClass = "gvTextEdit"
                taxCodeCtrl.CssClass = "gvTextEdit"
                cboGvWarehouseCtrl.CssClass = "gvTextEdit"
                DiscountCtrl.CssClass = "gvTextEdit"
                OcrCodeCtrl.CssClass = "gvTextEdit"
                OcrCodeCtrl2.CssClass = "gvTextEdit"
                OcrCodeCtrl3.CssClass = "gvTextEdit"
                OcrCodeCtrl4.CssClass = "gvTextEdit"
                OcrCodeCtrl5.CssClass = "gvTextEdit"
                ' txtUoM and txtDescription are page-level controls, not row controls. They are
                ' restyled on every pass through the loop, and with no rows they keep their
                ' previous style.
                txtUoM.CssClass = "gvTextEdit"
                mPriceCtrl.CssClass = "gvTextEdit"
                txtDescription.CssClass = "gvTextEdit"
                WtaxCodeCtrl.CssClass = "gvTextEdit"
            Next
            ' Column 8 is visible only in edit mode. AddItemLink is hidden in both modes, so
            ' entering or leaving edit mode never brings it back.
            gvList.Columns(8).Visible = True
            AddItemLink.Visible = False

        Else
            ' Read-only pass: mirrors the edit pass but disables the controls and applies the
            ' "gvText" style instead.
            For Each row In gvList.Rows
                For Each dr In dt.Rows
                    Select Case dr("validationType")
                        Case "N"
                            Dim txtControl As TextBox = row.FindControl("txtU_" & dr("aliasID"))
                            txtControl.CssClass = "gvText"
                        Case "V"
                            Dim cboControl As DropDownList = row.FindControl("cboU_" & dr("aliasID"))
                            cboControl.CssClass = "gvText"
                    End Select
                Next
                Dim mPriceCtrl As TextBox = (TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox))
                Dim mQtyCtrl As TextBox = (TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox))
                Dim taxCodeCtrl As DropDownList = (TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList))
                Dim cboGvWarehouseCtrl As DropDownList = (TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList))
                Dim DiscountCtrl As TextBox = (TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox))
                Dim txtDiscountAmountCtrl As TextBox = (TryCast(row.Cells(0).FindControl("txtDiscountAmount"), TextBox))
                Dim OcrCodeCtrl As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox))
                Dim OcrCodeCtrl2 As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox))
                Dim OcrCodeCtrl3 As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox))
                Dim OcrCodeCtrl4 As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox))
                Dim OcrCodeCtrl5 As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox))
                Dim VatIncCtrl As DropDownList = (TryCast(row.Cells(0).FindControl("cboVATInc"), DropDownList))
                Dim WtaxCodeCtrl As DropDownList = (TryCast(row.Cells(0).FindControl("cboGvWtax"), DropDownList))
                VatIncCtrl.Enabled = False
                WtaxCodeCtrl.Enabled = False
                OcrCodeCtrl.Enabled = False
                OcrCodeCtrl2.Enabled = False
                OcrCodeCtrl3.Enabled = False
                OcrCodeCtrl4.Enabled = False
                OcrCodeCtrl5.Enabled = False
                mQtyCtrl.Enabled = False
                ' In read-only mode the price box is always disabled, whatever the row's BOM
                ' class.
                mPriceCtrl.Enabled = False
                taxCodeCtrl.Enabled = False
                cboGvWarehouseCtrl.Enabled = False
                DiscountCtrl.Enabled = False
                txtDiscountAmountCtrl.Enabled = False
                mQtyCtrl.CssClass = "gvText"
                VatIncCtrl.CssClass = "gvText"
                mQtyCtrl.CssClass = "gvText"
                taxCodeCtrl.CssClass = "gvText"
                cboGvWarehouseCtrl.CssClass = "gvText"
                DiscountCtrl.CssClass = "gvText"
                OcrCodeCtrl.CssClass = "gvText"
                OcrCodeCtrl2.CssClass = "gvText"
                OcrCodeCtrl3.CssClass = "gvText"
                OcrCodeCtrl4.CssClass = "gvText"
                OcrCodeCtrl5.CssClass = "gvText"
                txtUoM.CssClass = "gvText"
                mPriceCtrl.CssClass = "gvText"
                txtDescription.CssClass = "gvText"
                WtaxCodeCtrl.CssClass = "gvText"
            Next
            ' Hides column 8 again when leaving edit mode, matching the edit pass.
            gvList.Columns(8).Visible = False
            AddItemLink.Visible = False

        End If

    End Sub
End Class
