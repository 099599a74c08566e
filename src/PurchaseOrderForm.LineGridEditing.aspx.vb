' Handles the purchase order line grid: switching it into edit mode, expanding a line to show its
' raw-material sub-lines, searching cost centers for a dimension, and adding the items checked in
' the item search grid. The edit button calls EnableDisableGvList(True) and enables
' btnApplyChanges. Show_Hide_ChildGrid later reads btnApplyChanges.Enabled, so raw-material unit
' prices can be edited only when a line is expanded after edit mode has started. Every query is
' built as a string with its inputs passed through SqlEscape, then run by BasePage.GetSQLQuery
' against the database named in Session("dbName").
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Imports VB = Microsoft.VisualBasic
Imports CrysRptDoc = CrystalDecisions.CrystalReports.Engine.ReportDocument
Imports CrysFormulaField = CrystalDecisions.CrystalReports.Engine.FormulaFieldDefinition
Imports CrysRptTable = CrystalDecisions.CrystalReports.Engine.Table
Imports CrysRptFieldDef = CrystalDecisions.CrystalReports.Engine.FieldDefinition
Imports CrysDatabase = CrystalDecisions.CrystalReports.Engine.Database

Partial Public Class PurchaseOrderForm
    Inherits System.Web.UI.Page

#Region " Button Events "

    ''' <summary>
    ''' Enters edit mode: it unlocks the grid and swaps which of the edit and apply buttons is
    ''' usable. btnApplyChanges.Enabled set here is what Show_Hide_ChildGrid copies onto each
    ''' raw-material unit price box.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As System.EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        txtExchangeRate.Enabled = True
    End Sub

#End Region

#Region " Controls Event "

    ''' <summary>
    ''' Click handler for the expand image in a gvList row. CommandArgument holds the next action,
    ''' "Show" or "Hide", and flips on each click along with the plus or minus image, so the same
    ''' button both opens and closes the row's child panel.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(sender As Object, e As EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)
        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"

            ' The row's data key is compared with each line's bomID, so the child grid lists the
            ' lines whose bomID equals this parent's key and whose bomClass is 'RM'.
            Dim transNo As String = gvList.DataKeys(row.RowIndex).Value.ToString()
            Dim gvRawmaterials As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)

            Dim dtOrder As New DataTable
            Dim pBasePage As New BasePage
            Dim strQuery As String = ""

            If transNo <> "0" Then

                ' With no transaction number the document is still a draft. Its lines are found by
                ' an empty transno and lnstatus and are limited to the session's branch and user,
                ' so each user sees only their own unsaved lines.
                If Trim(txtTransNo.Text) = "" Then
                    '----------For Query strings-------------
                    strQuery = "select p.serNo," _
                            & "        p.itemcd," _
                            & "        p.itemnm," _
                            & "        p.qty," _
                            & "        p.qty as openQty," _
                            & "        ifnull(p.UoMCode,'') as UoMCode," _
                            & "        format(ifnull(p.exchangeRate,0),2) as exchangeRate," _
                            & "        format(ifnull(p.unitPrice,0),2) as uprice," _
                            & "        ifnull(p.bomID,'0') as bomID," _
                            & "        ifnull(p.bomClass,'') as bomClass," _
                            & "        p.discount," _
                            & "        p.inventoryUoM," _
                            & "        p.ItemsPerUnit," _
                            & "        p.taxCode," _
                            & "        p.taxAmount," _
                            & "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal," _
                            & "        ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty," _
                            & "        p.lineCurrency," _
                            & "        p.currencyCode," _
                            & "        p.wrhse," _
                            & "        p.polid" _
                            & " From purchaseorderl p" _
                            & " Left Join Item I on p.itemcd = I.itmcode" _
                            & " where p.transno=''" _
                            & "        and p.lnstatus=''" _
                            & "        and p.brcode='" & SqlEscape(Session("brcode")) & "'" _
                            & "       and p.usercd='" & SqlEscape(Session("usercd")) & "' " _
                            & "       and ifnull(p.bomID,'0') = '" & SqlEscape(transNo) & "' " _
                            & "       and ifnull(p.bomClass,'')='RM' " _
                            & "Order by polid "
                Else
                    ' Saved documents are looked up by transaction number alone. Here lineTotal
                    ' and taxAmount are formatted to 2 decimals, while the draft query gives
                    ' lineTotal 6 decimals. In both queries lineTotal uses the local total when
                    ' lineCurrency is 'PHP' and the foreign total otherwise.
                    strQuery = "select p.serNo," _
                            & "        p.itemcd," _
                            & "        p.itemnm," _
                            & "        p.qty," _
                            & "        p.qty as openQty," _
                            & "        ifnull(p.UoMCode,'') as UoMCode," _
                            & "        format(ifnull(p.exchangeRate,0),2) as exchangeRate," _
                            & "        format(ifnull(p.unitPrice,0),2) as uprice," _
                            & "        ifnull(p.bomID,'0') as bomID," _
                            & "        ifnull(p.bomClass,'') as bomClass," _
                            & "        p.discount," _
                            & "        p.inventoryUoM," _
                            & "        p.ItemsPerUnit," _
                            & "        p.taxCode," _
                            & "        format(ifnull(p.taxAmount,0),2) as taxAmount," _
                            & "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal," _
                            & "        ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty," _
                            & "        p.lineCurrency," _
                            & "        p.currencyCode," _
                            & "        p.wrhse," _
                            & "        p.polid" _
                            & " From purchaseorderl p" _
                            & " Left Join Item I on p.itemcd = I.itmcode" _
                            & " where p.transno='" & SqlEscape(Trim(txtTransNo.Text)) & "'" _
                            & "        and ifnull(p.bomID,'0') = '" & SqlEscape(transNo) & "'" _
                            & "        and ifnull(p.bomClass,'')='RM' " _
                            & "Order by polid "
                End If
                '----------------------------------------

                dtOrder = pBasePage.GetSQLQuery(strQuery, Session("dbName"))

                ' Stores the parent key on the child grid itself, so the bound grid carries which
                ' parent line it belongs to.
                gvRawmaterials.ToolTip = transNo
                gvRawmaterials.DataSource = dtOrder
                gvRawmaterials.DataBind()

                ' Adds up the formatted lineTotal values of the rows just bound, for example
                ' 100.00 and 250.50 give a footer of 350.50.
                Dim subtotal As Double = 0
                For Each row0 In dtOrder.Rows
                    subtotal += row0.Item("lineTotal")
                Next
                ' FooterRow is written only when rows came back; cells 5 and 6 are fixed positions
                ' in the child grid's column layout.
                If dtOrder.Rows.Count > 0 Then
                    gvRawmaterials.FooterRow.Cells(5).Text = " Subtotal:"
                    gvRawmaterials.FooterRow.Cells(6).Text = FormatNumber(subtotal, 2)
                    gvRawmaterials.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right

                End If

                ' Resolves the same child grid again through the row's first cell, so the loop
                ' below walks the rows that were just bound.
                Dim gvChildList As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)

                For Each row1 As GridViewRow In gvChildList.Rows

                    If row1.RowType = DataControlRowType.DataRow Then
                        ' Each raw-material unit price box follows btnApplyChanges.Enabled, so it
                        ' is editable only while edit mode is on.
                        Dim child_txtUnitPrice As TextBox = CType(row1.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        child_txtUnitPrice.Enabled = btnApplyChanges.Enabled
                    End If

                Next
            Else
                ' A key of "0" means the line has no BOM: nothing is queried, but the panel stays
                ' visible and the button has already switched to "Hide".
                Exit Sub
            End If
        Else
            ' Collapsing only hides the panel and resets the button; the bound child rows are not
            ' cleared.
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
        End If
    End Sub

    ''' <summary>
    ''' True only when the trimmed class is exactly "FG" and the BOM id is positive, for example
    ''' ("FG ", 3) gives True while ("FG", 0) and ("RM", 5) give False. VB's And evaluates both
    ''' sides.
    ''' </summary>
    Function IsFG(mBomClass As String, mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region " Sub Routine "

    ''' <summary>
    ''' Turns editing on or off for every line of gvList: it sets Enabled on the row's fixed
    ''' controls and on its user-defined field controls, then applies the matching CSS class. Each
    ''' FindControl result is used without a Nothing check, so every row template must contain all
    ''' of these IDs or a NullReferenceException is thrown.
    ''' </summary>
    Sub EnableDisableGvList(mEnable As Boolean)
        '------------------For Detail------------------------
        For Each row In gvList.Rows
            Dim txtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim txtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim gvLblBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
            Dim gvLblBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
            Dim gvTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
            Dim gvUoMCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvUom"), DropDownList)
            Dim gvWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
            Dim gvDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)
            Dim gvDiscountAmount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscountAmount"), TextBox)
            Dim gvWarranty As TextBox = TryCast(row.Cells(0).FindControl("txtWarranty"), TextBox)
            Dim gvOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim gvOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim gvOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim gvOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim gvOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)
            Dim gvDescription As TextBox = TryCast(row.Cells(0).FindControl("txtDescription"), TextBox)
            Dim gvLblDescription As Label = TryCast(row.Cells(0).FindControl("lblDescription"), Label)
            Dim gvUOM As TextBox = TryCast(row.Cells(0).FindControl("txtUOM"), TextBox)
            Dim gvLblUOM As Label = TryCast(row.Cells(0).FindControl("lblUOM"), Label)
            Dim gvItemsPerUnit As TextBox = TryCast(row.Cells(0).FindControl("txtItemsPerUnit"), TextBox)
            Dim gvVatInc As DropDownList = TryCast(row.Cells(0).FindControl("cboVATInc"), DropDownList)

            ' These blanket assignments come first so that the per-field rules in the enable
            ' branch below can override them.
            gvVatInc.Enabled = mEnable

            txtItemQty.Enabled = mEnable
            gvTaxCode.Enabled = mEnable
            gvWarehouse.Enabled = mEnable
            gvDiscount.Enabled = mEnable
            gvDiscountAmount.Enabled = mEnable
            gvUoMCode.Enabled = mEnable
            gvDescription.Enabled = mEnable
            gvOcrCode.Enabled = mEnable
            gvOcrCode2.Enabled = mEnable
            gvOcrCode3.Enabled = mEnable
            gvOcrCode4.Enabled = mEnable
            gvOcrCode5.Enabled = mEnable
            gvUOM.Enabled = mEnable
            gvItemsPerUnit.Enabled = mEnable
            gvWarranty.Enabled = mEnable

            txtUnitPrice.Enabled = mEnable

            '----------------------Disabled drop down list and textbox of udf------------------------
            Dim dt As New DataTable
            ' The custom field definitions are fetched again for each grid row. A "N" definition
            ' maps to a textbox with ID txtU_ plus its aliasID, and a "V" definition maps to a
            ' dropdown with ID cboU_ plus its aliasID. For example, aliasID "Color" with type "V"
            ' gives cboU_Color. Other validation types are skipped.
            dt = CustomFields(g_TableNameLine)
            For Each drRow In dt.Rows
                Select Case drRow("validationType")
                    Case "N"
                        Dim txt As TextBox = row.FindControl("txtU_" & drRow("aliasID"))
                        txt.Enabled = mEnable
                    Case "V"
                        Dim cbo As DropDownList = row.FindControl("cboU_" & drRow("aliasID"))
                        cbo.Enabled = mEnable
                End Select
            Next

            '--------------------------------------------------------------------------
            '------------------------css editable textboxes------------------------
            If mEnable = True Then
                For Each drRow In dt.Rows
                    Select Case drRow("validationType")
                        Case "N"
                            Dim txt As TextBox = row.FindControl("txtU_" & drRow("aliasID"))
                            txt.CssClass = "gvTextEdit"
                        Case "V"
                            Dim cbo As DropDownList = row.FindControl("cboU_" & drRow("aliasID"))
                            cbo.CssClass = "gvTextEdit"
                    End Select
                Next

                '------------------------non-editable(disabled) textboxes------------------------
                If Trim(gvLblUOM.Text) = "-1" Then
                    gvItemsPerUnit.Enabled = True
                Else
                    gvItemsPerUnit.Enabled = False
                End If

                ' Descriptions are editable only on Service documents; this also overrides the
                ' blanket assignment above.
                If cboDocType.SelectedValue = "Service" Then
                    gvDescription.Enabled = mEnable
                Else
                    gvDescription.Enabled = False
                End If

                ' Non-numeric entries are reset to 0 first so that the CDbl conversions below
                ' cannot throw.
                If Not IsNumeric(txtUnitPrice.Text) Then
                    txtUnitPrice.Text = 0
                End If
                If Not IsNumeric(gvItemsPerUnit.Text) Then
                    gvItemsPerUnit.Text = 0
                End If
                If Not IsNumeric(txtItemQty.Text) Then
                    txtItemQty.Text = 0
                End If
                If Not IsNumeric(gvDiscount.Text) Then
                    gvDiscount.Text = 0
                End If
                If Not IsNumeric(gvDiscountAmount.Text) Then
                    gvDiscountAmount.Text = 0
                End If

                ' The pattern adds thousands grouping and keeps up to six decimals, dropping
                ' trailing zeros: 1234.5 becomes "1,234.5" and 0 becomes "0". Values are
                ' reformatted only when editing is turned on.
                txtUnitPrice.Text = String.Format("{0:###,##0.######}", CDbl(txtUnitPrice.Text))
                gvItemsPerUnit.Text = String.Format("{0:###,##0.######}", CDbl(gvItemsPerUnit.Text))
                txtItemQty.Text = String.Format("{0:###,##0.######}", CDbl(txtItemQty.Text))
                gvDiscount.Text = String.Format("{0:###,##0.######}", CDbl(gvDiscount.Text))
                gvDiscountAmount.Text = String.Format("{0:###,##0.######}", CDbl(gvDiscountAmount.Text))

                txtItemQty.CssClass = "gvTextEdit"
                gvVatInc.CssClass = "gvTextEdit"
                txtItemQty.CssClass = "gvTextEdit"
                gvTaxCode.CssClass = "gvTextEdit"
                gvWarehouse.CssClass = "gvTextEdit"
                gvDiscount.CssClass = "gvTextEdit"
                gvDiscountAmount.CssClass = "gvTextEdit"
                gvUoMCode.CssClass = "gvTextEdit"
                gvOcrCode.CssClass = "gvTextEdit"
                gvOcrCode2.CssClass = "gvTextEdit"
                gvOcrCode3.CssClass = "gvTextEdit"
                gvOcrCode4.CssClass = "gvTextEdit"
                gvOcrCode5.CssClass = "gvTextEdit"
                gvUOM.CssClass = "gvTextEdit"
                gvItemsPerUnit.CssClass = "gvTextEdit"
                txtUnitPrice.CssClass = "gvTextEdit"
                gvWarranty.CssClass = "gvTextEdit"
            Else
                ' Turning editing off changes only the CSS class; the values are left as they are.
                txtItemQty.CssClass = "gvText"
                gvVatInc.CssClass = "gvText"
                txtItemQty.CssClass = "gvText"
                gvTaxCode.CssClass = "gvText"
                gvWarehouse.CssClass = "gvText"
                gvDiscount.CssClass = "gvText"
                gvDiscountAmount.CssClass = "gvText"
                gvUoMCode.CssClass = "gvText"
                gvOcrCode.CssClass = "gvText"
                gvOcrCode2.CssClass = "gvText"
                gvOcrCode3.CssClass = "gvText"
                gvOcrCode4.CssClass = "gvText"
                gvOcrCode5.CssClass = "gvText"
                gvUOM.CssClass = "gvText"
                gvItemsPerUnit.CssClass = "gvText"
                txtUnitPrice.CssClass = "gvText"
                gvWarranty.CssClass = "gvText"

                For Each drRow In dt.Rows
                    Select Case drRow("validationType")
                        Case "N"
                            Dim txt As TextBox = row.FindControl("txtU_" & drRow("aliasID"))
                            txt.CssClass = "gvText"
                        Case "V"
                            Dim cbo As DropDownList = row.FindControl("cboU_" & drRow("aliasID"))
                            cbo.CssClass = "gvText"
                    End Select
                Next

            End If
        Next
        ' Column 16 and the add-item controls, both by hand and by serial number, appear or work
        ' only while editing is on.
        gvList.Columns(16).Visible = mEnable
        btnAddItem.Visible = mEnable
        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable


    End Sub

    ''' <summary>
    ''' Converts the value with CStr and appends "", so a Nothing value, such as a missing session
    ''' key, becomes an empty string. The result is then escaped with MySqlHelper.EscapeString for
    ''' use inside a quoted SQL literal.
    ''' </summary>
    Private Function SqlEscape(value As Object) As String
        Return MySqlHelper.EscapeString(CStr(value) & "")
    End Function

#End Region

#Region " Search Modal "

    ''' <summary>
    ''' Cost center search: the code must start with the typed text, or the name must contain it,
    ''' and results are limited to the dimension in txtDimCode. Backslashes are doubled before
    ''' escaping so a typed one matches literally: "A\B" becomes "A\\B", the escape makes "A\\\\B",
    ''' MySQL reads that as "A\\B", and LIKE matches "A\B". Typed % or _ still act as wildcards.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As New DataTable
        Dim basePage As New BasePage

        Dim strQuery As String = ""
        ' txtRow is echoed back as the constant column iRow, so every result row carries the value
        ' of the row that opened the search.
        strQuery = "select prcCode as prcCode," _
                & "        prcName," _
                & "        dimcode, " _
                & "        '" & SqlEscape(txtRow.Text) & "' as iRow " _
                & " From costcenter " _
                & " where (prcCode like '" & SqlEscape(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%'" _
                & "    or prcName like '%" & SqlEscape(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%')" _
                & "    and dimcode='" & SqlEscape(txtDimCode.Text) & "'" _
                & " Order by prcName "

        dt = basePage.GetSQLQuery(strQuery, Session("dbName"))

        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ' Runs ShowSearchDimension() on the client after this postback, so the search modal
        ' appears again showing the newly bound results.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchDimension();", True)

    End Sub

    ''' <summary>
    ''' Passes each checked row's item code to AddItem, one at a time in grid order; unchecked rows
    ''' are ignored.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click

        For Each row In gvItemList.Rows

            Dim ckhRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            ' The bound cell text is HTML-encoded, so it is decoded back to the raw item code, for
            ' example "A&amp;B" becomes "A&B".
            Dim itemcd As String = HttpUtility.HtmlDecode(row.Cells(1).Text)

            If ckhRow.Checked = True Then
                AddItem(itemcd)
            End If

        Next

        ' After adding, the search text is cleared and the item list is filled again with
        ' PopulateItems(Nothing).
        txtSearchItem.Text = ""
        PopulateItems(Nothing)


    End Sub

#End Region

End Class
