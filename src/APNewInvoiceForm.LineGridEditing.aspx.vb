' Supports line-item editing on the invoice entry page. It switches the main line grid between
' read-only and edit mode, expands finished-good rows to show their raw-material lines, and runs
' the cost-center search popup. btnEditList_Click enters edit mode through EnableDisableGvList and
' enables btnApplyChanges. Show_Hide_ChildGrid later reads btnApplyChanges.Enabled to decide
' whether child unit prices can be edited. Queries read the session keys transNo, brcode, usercd
' and dbName, so those must be set before any handler runs.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports QCore
Imports Newtonsoft.Json
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page



    ''' <summary>
    ''' Enters edit mode. The order matters: grid controls are unlocked first, then btnApplyChanges
    ''' is enabled, and that button's Enabled state serves as the edit-mode flag that child grids
    ''' opened afterwards copy.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)

        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        txtExchangeRate.Enabled = True
    End Sub

    ''' <summary>
    ''' Toggles the raw-material panel under a gvList row. The image button's CommandArgument holds
    ''' the next action, "Show" or "Hide", and each click swaps it together with the plus/minus
    ''' icon.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(sender As Object, e As EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)

        Dim gvRow As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)

        If imgShowHide.CommandArgument = "Show" Then
            gvRow.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"

            Dim bomId As String
            ' The row's data key is its BOM id, and "0" marks a line with no BOM, so no child
            ' query runs for it.
            bomId = gvList.DataKeys(gvRow.RowIndex).Value.ToString()

            Dim gvRawmaterials As GridView
            gvRawmaterials = TryCast(gvRow.FindControl("gvRawmaterials"), GridView)

            Dim dtRawmaterials As DataTable
            dtRawmaterials = New DataTable()

            Dim qry As String
            Dim dbHandler As New BasePage
            qry = ""

            If bomId <> "0" Then
                ' An empty transNo means an unsaved invoice. Its draft lines have an empty transno
                ' and lnstatus, so they are narrowed to the current branch and user to keep other
                ' users' drafts out. A session value that was never set also compares equal to ""
                ' under Visual Basic's string comparison.
                If Session("transNo") = "" Then
                    qry = "select p.serNo," & _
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
                        "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal," & _
                        "        ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty," & _
                        "        p.lineCurrency," & _
                        "        p.currencyCode," & _
                        "        p.wrhse," & _
                        "        p.id as id " & _
                        "From apinvoicel p " & _
                        "Left Join Item I on p.itemcd = I.itmcode " & _
                        "where p.transno=''" & _
                        "        and p.lnstatus=''" & _
                        "        and p.brcode='" & Session("brcode") & "'" & _
                        "       and p.usercd='" & Session("usercd") & "' " & _
                        "       and ifnull(p.bomID,'0') = '" & MySqlHelper.EscapeString(bomId) & "' " & _
                        "       and ifnull(p.bomClass,'')='RM' " & _
                        "Order by id "
                Else
                    ' A saved invoice is found by its transno alone. In both queries only rows
                    ' with bomClass 'RM' under the clicked BOM are returned. lineTotal takes the
                    ' local total when lineCurrency is 'PHP' and the foreign total otherwise.
                    qry = "select p.serNo," & _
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
                        "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal," & _
                        "        ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty," & _
                        "        p.lineCurrency," & _
                        "        p.currencyCode," & _
                        "        p.wrhse," & _
                        "        p.id as id " & _
                        "From apinvoicel p " & _
                        "Left Join Item I on p.itemcd = I.itmcode " & _
                        "where p.transno='" & Session("transNo") & "' " & _
                        "       and ifnull(p.bomID,'0') = '" & MySqlHelper.EscapeString(bomId) & "' " & _
                        "       and ifnull(p.bomClass,'')='RM' " & _
                        "Order by id "
                End If


                dtRawmaterials = dbHandler.GetSQLQuery(qry, Session("dbName"))

                ' Keeps the BOM id on the child grid itself, so code that holds only the grid can
                ' tell which BOM it lists.
                gvRawmaterials.ToolTip = bomId
                gvRawmaterials.DataSource = dtRawmaterials
                gvRawmaterials.DataBind()

                ' Sums the formatted lineTotal strings as numbers. For example, rows "10.500000"
                ' and "2.250000" give 12.75, which is shown as "12.750000".
                Dim lineTotal As Double = 0
                For Each row In dtRawmaterials.Rows
                    lineTotal += row("lineTotal")
                Next

                ' The footer is only filled when rows exist. Cell 5 holds the label and cell 6
                ' holds the subtotal, right-aligned to line up with the amounts.
                If dtRawmaterials.Rows.Count > 0 Then
                    gvRawmaterials.FooterRow.Cells(5).Text = " Subtotal:"
                    gvRawmaterials.FooterRow.Cells(6).Text = FormatNumber(lineTotal, 6)
                    gvRawmaterials.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If

                ' Looks up the same child grid again, then loops over its rows.
                Dim dgLine As GridView = TryCast(gvRow.Cells(0).FindControl("gvRawmaterials"), GridView)

                For Each dgItem As GridViewRow In dgLine.Rows

                    If dgItem.RowType = DataControlRowType.DataRow Then

                        Dim mUprice As TextBox
                        mUprice = DirectCast(dgItem.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        ' Child unit-price boxes follow the page's edit mode. They are editable
                        ' only while btnApplyChanges is enabled, as set by btnEditList_Click.
                        mUprice.Enabled = btnApplyChanges.Enabled

                    End If

                Next

            End If
        Else
            ' Collapsing only hides the panel. The child grid keeps whatever was last bound, and
            ' it is re-queried on the next "Show".
            gvRow.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
        End If
    End Sub

    ''' <summary>
    ''' True only when the trimmed class is "FG" and the id is positive. For example, (" FG ", 3)
    ''' gives True, while ("FG", 0) and ("RM", 5) give False.
    ''' </summary>
    Public Function IsFG(ByVal mBomClass As String, ByVal mBomID As Double) As Boolean
        If (Trim(mBomClass) = "FG") And (mBomID > 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Applies read-only or edit state to every gvList row. Every named control must exist in each
    ''' row, because a missing one makes the TryCast result Nothing and the later property set
    ''' fails.
    ''' </summary>
    Sub EnableDisableGvList(ByVal mEnable As Boolean)

        For Each row In gvList.Rows
            Dim tDescription As TextBox
            tDescription = TryCast(row.Cells(0).FindControl("txtDescription"), TextBox)

            Dim txtUnitPrice As TextBox
            txtUnitPrice = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)

            Dim txtQty As TextBox
            txtQty = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)

            Dim txtBomClass As Label
            txtBomClass = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)

            Dim txtBomID As Label
            txtBomID = TryCast(row.Cells(0).FindControl("lblBomID"), Label)

            Dim cboGvTaxCode As DropDownList
            cboGvTaxCode = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)

            Dim cboGvWarehouse As DropDownList
            cboGvWarehouse = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)

            Dim txtDiscount As TextBox
            txtDiscount = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)

            Dim txtOcrCode As TextBox
            txtOcrCode = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)

            Dim txtOcrCode2 As TextBox
            txtOcrCode2 = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)

            Dim txtOcrCode3 As TextBox
            txtOcrCode3 = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)

            Dim txtOcrCode4 As TextBox
            txtOcrCode4 = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)

            Dim txtOcrCode5 As TextBox
            txtOcrCode5 = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)

            Dim cboGvUom As DropDownList
            cboGvUom = TryCast(row.Cells(0).FindControl("cboGvUom"), DropDownList)

            Dim txtUom As TextBox
            txtUom = TryCast(row.Cells(0).FindControl("txtUOM"), TextBox)

            Dim lblUom As Label
            lblUom = TryCast(row.Cells(0).FindControl("lblUOM"), Label)

            Dim txtItemsPerUnit As TextBox
            txtItemsPerUnit = TryCast(row.Cells(0).FindControl("txtItemsPerUnit"), TextBox)

            Dim cboVATInc As DropDownList
            cboVATInc = TryCast(row.Cells(0).FindControl("cboVATInc"), DropDownList)

            Dim cboGvWtax As DropDownList
            cboGvWtax = TryCast(row.Cells(0).FindControl("cboGvWtax"), DropDownList)

            Dim mBasedLineID As Label
            mBasedLineID = row.Cells(0).FindControl("lblBasedLineID")

            ' Every field first takes mEnable. The edit branch below then overrides some of them,
            ' so these broad assignments must stay before the per-row rules.
            cboVATInc.Enabled = mEnable
            cboGvWtax.Enabled = mEnable
            cboGvUom.Enabled = mEnable
            txtOcrCode.Enabled = mEnable
            txtOcrCode2.Enabled = mEnable
            txtOcrCode3.Enabled = mEnable
            txtOcrCode4.Enabled = mEnable
            txtOcrCode5.Enabled = mEnable
            txtUom.Enabled = mEnable
            tDescription.Enabled = mEnable
            txtItemsPerUnit.Enabled = mEnable
            txtUnitPrice.Enabled = mEnable

            txtQty.Enabled = mEnable
            cboGvTaxCode.Enabled = mEnable
            cboGvWarehouse.Enabled = mEnable
            txtDiscount.Enabled = mEnable

            ' User-defined line fields come from CustomFields for g_TableNameLine. Each field's
            ' control id is "txtU_" or "cboU_" followed by its aliasID.
            Dim tempUserDefined As DataTable
            tempUserDefined = New DataTable
            tempUserDefined = CustomFields(g_TableNameLine)

            For Each dRow In tempUserDefined.Rows

                ' Validation type "N" maps to a text box and "V" to a drop-down. Any other type
                ' has no control here and is skipped.
                Select Case dRow("validationType")
                    Case Is = "N"
                        Dim mTextBox As TextBox
                        mTextBox = DirectCast(row.FindControl("txtU_" & dRow("aliasID")), TextBox)

                        mTextBox.Enabled = mEnable
                    Case Is = "V"
                        Dim mCombobox As DropDownList
                        mCombobox = DirectCast(row.FindControl("cboU_" & dRow("aliasID")), DropDownList)

                        mCombobox.Enabled = mEnable
                    Case Else
                End Select

            Next


            ' Edit mode also restyles controls to gvTextEdit and normalises numeric text. Read
            ' mode only swaps styles back to gvText and leaves values untouched.
            If mEnable = True Then


                For Each dRow In tempUserDefined.Rows

                    Select Case dRow("validationType")
                        Case Is = "N"
                            Dim mTextBox As TextBox
                            mTextBox = DirectCast(row.FindControl("txtU_" & dRow("aliasID")), TextBox)

                            mTextBox.CssClass = "gvTextEdit"
                        Case Is = "V"
                            Dim mCombobox As DropDownList
                            mCombobox = DirectCast(row.FindControl("cboU_" & dRow("aliasID")), DropDownList)

                            mCombobox.CssClass = "gvTextEdit"
                        Case Else
                    End Select

                Next

                ' A line with a based-line id other than "0" or empty was copied from another
                ' document. Its quantity, unit of measure, warehouse, items-per-unit and price
                ' stay locked, even in edit mode.
                If mBasedLineID.Text <> "0" And mBasedLineID.Text <> "" Then
                    txtItemsPerUnit.Enabled = False
                    txtQty.Enabled = False
                    cboGvUom.Enabled = False
                    cboGvWarehouse.Enabled = False
                    txtUom.Enabled = False
                    txtUnitPrice.Enabled = False
                Else
                    ' Items per unit can only be typed when the UoM label is "-1". For any other
                    ' unit the value is fixed.
                    If Trim(lblUom.Text) = "-1" Then
                        txtItemsPerUnit.Enabled = True
                    Else
                        txtItemsPerUnit.Enabled = False
                    End If
                    ' Non-numeric text becomes 0 before CDbl so the conversion cannot throw. The
                    ' format then adds group separators and keeps up to six decimals, so "1234.5"
                    ' becomes "1,234.5" and "abc" becomes "0".
                    If Not IsNumeric(txtQty.Text) Then txtQty.Text = 0
                    If Not IsNumeric(txtItemsPerUnit.Text) Then txtItemsPerUnit.Text = 0
                    txtItemsPerUnit.Text = String.Format("{0:###,##0.######}", CDbl(txtItemsPerUnit.Text))
                    txtQty.Text = String.Format("{0:###,##0.######}", CDbl(txtQty.Text))
                    cboGvUom.CssClass = "gvTextEdit"
                    txtQty.CssClass = "gvTextEdit"
                    cboGvWarehouse.CssClass = "gvTextEdit"
                    txtItemsPerUnit.CssClass = "gvTextEdit"
                    txtUom.CssClass = "gvTextEdit"
                End If
                If txtBomClass.Text = "FG" And CDbl(txtBomID.Text) > 0 Then
                    txtUnitPrice.Enabled = mEnable
                Else
                    txtUnitPrice.Enabled = mEnable
                End If
                ' Free-text descriptions are editable only on "Service" documents. Item lines keep
                ' the description that came with the item.
                If cboDocType.SelectedValue = "Service" Then
                    tDescription.Enabled = mEnable
                Else
                    tDescription.Enabled = False
                End If
                ' Price and discount are normalised for every editable row, including based lines.
                ' This keeps their text numeric even where the inputs stay locked.
                If Not IsNumeric(txtUnitPrice.Text) Then txtUnitPrice.Text = 0
                If Not IsNumeric(txtItemsPerUnit.Text) Then txtItemsPerUnit.Text = 0
                If Not IsNumeric(txtDiscount.Text) Then txtDiscount.Text = 0
                txtUnitPrice.Text = String.Format("{0:###,##0.######}", CDbl(txtUnitPrice.Text))
                txtDiscount.Text = String.Format("{0:###,##0.######}", CDbl(txtDiscount.Text))
                cboVATInc.CssClass = "gvTextEdit"
                txtQty.CssClass = "gvTextEdit"
                cboGvTaxCode.CssClass = "gvTextEdit"
                txtDiscount.CssClass = "gvTextEdit"

                txtOcrCode.CssClass = "gvTextEdit"
                txtOcrCode2.CssClass = "gvTextEdit"
                txtOcrCode3.CssClass = "gvTextEdit"
                txtOcrCode4.CssClass = "gvTextEdit"
                txtOcrCode5.CssClass = "gvTextEdit"

                txtUnitPrice.CssClass = "gvTextEdit"
                tDescription.CssClass = "gvTextEdit"
                cboGvWtax.CssClass = "gvTextEdit"

            Else


                ' Read mode resets the user-defined fields to the plain gvText style, using the
                ' same type-to-control mapping as above.
                For Each dRow In tempUserDefined.Rows

                    Select Case dRow("validationType")
                        Case Is = "N"
                            Dim mTextBox As TextBox
                            mTextBox = DirectCast(row.FindControl("txtU_" & dRow("aliasID")), TextBox)

                            mTextBox.CssClass = "gvText"
                        Case Is = "V"
                            Dim mCombobox As DropDownList
                            mCombobox = DirectCast(row.FindControl("cboU_" & dRow("aliasID")), DropDownList)

                            mCombobox.CssClass = "gvText"
                        Case Else
                    End Select

                Next

                txtQty.CssClass = "gvText"
                cboVATInc.CssClass = "gvText"
                txtQty.CssClass = "gvText"
                cboGvTaxCode.CssClass = "gvText"
                cboGvWarehouse.CssClass = "gvText"
                txtDiscount.CssClass = "gvText"
                cboGvUom.CssClass = "gvText"
                txtOcrCode.CssClass = "gvText"
                txtOcrCode2.CssClass = "gvText"
                txtOcrCode3.CssClass = "gvText"
                txtOcrCode4.CssClass = "gvText"
                txtOcrCode5.CssClass = "gvText"
                txtUom.CssClass = "gvText"

                txtItemsPerUnit.CssClass = "gvText"
                txtUnitPrice.CssClass = "gvText"
                tDescription.CssClass = "gvText"
                cboGvWtax.CssClass = "gvText"


            End If
        Next
        ' Grid column 13, the add-item button and serial-number entry appear or become usable only
        ' in edit mode, since they all add or change lines.
        gvList.Columns(13).Visible = mEnable
        btnAddItem.Visible = mEnable
        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Toggles the tax-amount boxes of the gridWT rows, together with column 0 and the apply button
    ''' of that grid. Each row must contain a txtTaxAmount control.
    ''' </summary>
    Sub EnableDisableWTList(ByVal mEnable As Boolean)
        For Each row In gridWT.Rows

            Dim txtTaxamount As TextBox
            txtTaxamount = TryCast(row.Cells(0).FindControl("txtTaxAmount"), TextBox)

            txtTaxamount.Enabled = mEnable
        Next
        gridWT.Columns(0).Visible = mEnable
        btnApplyWTAdd.Visible = mEnable


    End Sub

    ''' <summary>
    ''' Fills the cost-center search popup for the dimension named in txtDimCode, then opens the
    ''' popup on the client.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim tempTable As DataTable
        tempTable = New DataTable

        Dim dbHandler As New BasePage
        Dim mSQL As String
        mSQL = ""

        ' The search term matches a code prefix or any part of a name. Backslashes are doubled
        ' before escaping so that a typed backslash matches itself under LIKE, which treats
        ' backslash as its own escape. txtRow is echoed back as iRow, so each result row carries
        ' the grid row that the chosen code belongs to.
        mSQL = "select prcCode as prcCode," & _
            "        prcName," & _
            "        dimcode, " & _
            "        '" & MySqlHelper.EscapeString(txtRow.Text) & "' as iRow " & _
            " From costcenter " & _
            " where (prcCode like '" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%'" & _
            "    or prcName like '%" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%')" & _
            "    and dimcode='" & MySqlHelper.EscapeString(txtDimCode.Text) & "'" & _
            " Order by prcName "
        ' Rebinding makes gvDimensionList visible with the new results. An empty result still
        ' binds and shows an empty list.
        tempTable = dbHandler.GetSQLQuery(mSQL, Session("dbName"))
        gvDimensionList.DataSource = tempTable
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ' Registers a call to ShowSearchDimension() that runs when the page reloads after the
        ' postback, so the popup reopens showing the new results.
        ScriptManager.RegisterClientScriptBlock(Page,
                                                GetType(Page),
                                        "Popup",
                                        "ShowSearchDimension();",
                                        True)
    End Sub


End Class
