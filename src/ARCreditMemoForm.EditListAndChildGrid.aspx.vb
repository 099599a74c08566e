' Drives the edit mode of a credit memo's line grid (gvList), the nested raw-material grid that
' opens under each line, and a cost-center search popup. The edit button calls
' EnableDisableGvList(True), which goes through every gvList row and switches its input controls,
' user-defined field controls and CSS classes together, and in edit mode also rewrites numeric
' text into one display format. Show_Hide_ChildGrid uses each row's image button as a two-state
' toggle. When a row opens, it loads the raw-material lines for that row's key from the database
' and binds them, then writes a subtotal. It enables their price boxes only if btnApplyChanges is
' enabled, so rows opened before edit mode stay read-only. btnSearchDimension_Click fills a
' cost-center list and opens its popup through client script.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class ARCreditMemoForm
    Inherits System.Web.UI.Page

#Region "Methods"
    ''' <summary>
    ''' Enters edit mode for the whole list. btnApplyChanges.Enabled becomes the flag that
    ''' Show_Hide_ChildGrid reads later, so only child grids opened after this click get editable
    ''' raw-material prices. Grids that are already open are not touched here.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        txtExchangeRate.Enabled = True
    End Sub
    ''' <summary>
    ''' The sender must be an ImageButton placed inside a gvList row, because its NamingContainer is
    ''' cast to GridViewRow. The button's CommandArgument holds the toggle state, either "Show" or
    ''' "Hide", and this method flips it on every click.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(sender As Object, e As EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)
        Dim keyValue As String, grid As GridView, mData As New DataTable
        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"

            ' The parent row's DataKey is used as the bomID filter for the child lines. A key of
            ' "0" still shows the panel, but no query runs and the child grid is left as it was
            ' last bound.
            keyValue = gvList.DataKeys(row.RowIndex).Value.ToString()
            grid = TryCast(row.FindControl("gvRawmaterials"), GridView)

            ' A BasePage instance is created only to reach its GetSQLQuery helper.
            Dim mBase As New BasePage, mQuery As String = ""
            If keyValue <> "0" Then
                ' An empty Session("transNo") selects draft lines that have an empty transno and
                ' lnstatus, limited to the current branch and user. Otherwise the lines of the
                ' saved transaction are read. Both queries keep only 'RM' lines whose bomID
                ' matches the parent key.
                If Session("transNo") = "" Then
                    ' lineTotal takes lineTotalLocal when lineCurrency is 'PHP' and
                    ' lineTotalForeign otherwise. MySQL FORMAT turns it into a text value with two
                    ' decimals. bomQty is looked up from bomrawmaterials for the same bomID and
                    ' item, and defaults to 0 when no match exists.
                    mQuery = "select p.serNo," & vbCrLf &
                             "       p.itemcd," & vbCrLf &
                             "       p.itemnm," & vbCrLf &
                             "       p.qty," & vbCrLf &
                             "       p.qty as openQty," & vbCrLf &
                             "       ifnull(p.UoMCode,'') as UoMCode," & vbCrLf &
                             "       format(ifnull(p.exchangeRate,0),2) as exchangeRate," & vbCrLf &
                             "       format(ifnull(p.unitPrice,0),2) as uprice," & vbCrLf &
                             "       ifnull(p.bomID,'0') as bomID," & vbCrLf &
                             "       ifnull(p.bomClass,'') as bomClass," & vbCrLf &
                             "       p.discount," & vbCrLf &
                             "       p.discountamount," & vbCrLf &
                             "       p.inventoryUoM," & vbCrLf &
                             "       p.ItemsPerUnit," & vbCrLf &
                             "       p.taxCode," & vbCrLf &
                             "       p.taxAmount," & vbCrLf &
                             "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & vbCrLf &
                             " else p.lineTotalForeign end),0)),2) as lineTotal," & vbCrLf &
                             "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty," & vbCrLf &
                             "       p.lineCurrency," & vbCrLf &
                             "       p.currencyCode," & vbCrLf &
                             "       p.wrhse," & vbCrLf &
                             "       p.invlID as id " &
                             "From arcreditmemol p " &
                             "Left Join Item I on p.itemcd = I.itmcode " &
                             "where p.transno=''" & vbCrLf &
                             "       and p.lnstatus=''" & vbCrLf &
                             "       and p.brcode='" & MySqlHelper.EscapeString(CStr(Session("brcode"))) & "'" & vbCrLf &
                             "       and p.usercd='" & MySqlHelper.EscapeString(CStr(Session("usercd"))) & "' " & vbCrLf &
                             "       and ifnull(p.bomID,'0') = '" & MySqlHelper.EscapeString(keyValue) & "' " & vbCrLf &
                             "       and ifnull(p.bomClass,'')='RM' " &
                             "Order by id "
                Else
                    ' Returns the same columns as the draft query, except that discountamount is
                    ' not selected. Rows are matched by transaction number only, without the
                    ' branch or user filter.
                    mQuery = "select p.serNo," & vbCrLf &
                             "       p.itemcd," & vbCrLf &
                             "       p.itemnm," & vbCrLf &
                             "       p.qty," & vbCrLf &
                             "       p.qty as openQty," & vbCrLf &
                             "       ifnull(p.UoMCode,'') as UoMCode," & vbCrLf &
                             "       format(ifnull(p.exchangeRate,0),2) as exchangeRate," & vbCrLf &
                             "       format(ifnull(p.unitPrice,0),2) as uprice," & vbCrLf &
                             "       ifnull(p.bomID,'0') as bomID," & vbCrLf &
                             "       ifnull(p.bomClass,'') as bomClass," & vbCrLf &
                             "       p.discount," & vbCrLf &
                             "       p.inventoryUoM," & vbCrLf &
                             "       p.ItemsPerUnit," & vbCrLf &
                             "       p.taxCode," & vbCrLf &
                             "       p.taxAmount," & vbCrLf &
                             "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & vbCrLf &
                             " else p.lineTotalForeign end),0)),2) as lineTotal," & vbCrLf &
                             "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty," & vbCrLf &
                             "       p.lineCurrency," & vbCrLf &
                             "       p.currencyCode," & vbCrLf &
                             "       p.wrhse," & vbCrLf &
                             "       p.invlID as id " &
                             "From arcreditmemol p " &
                             "Left Join Item I on p.itemcd = I.itmcode " &
                             "where p.transno='" & MySqlHelper.EscapeString(CStr(Session("transNo"))) & "' " & vbCrLf &
                             "       and ifnull(p.bomID,'0') = '" & MySqlHelper.EscapeString(keyValue) & "' " & vbCrLf &
                             "       and ifnull(p.bomClass,'')='RM' " &
                             "Order by id "
                End If
                mData = mBase.GetSQLQuery(mQuery, Session("dbName"))

                ' Keeps the parent bomID on the child grid itself, so code that only has the grid
                ' can tell which parent line it belongs to.
                grid.ToolTip = keyValue
                grid.DataSource = mData
                grid.DataBind()


                ' The subtotal adds up the formatted lineTotal text through late-bound conversion.
                ' For example, rows of 100.00 and 250.50 give 350.5.
                Dim mSum As Double = 0

                For Each mRow As Object In mData.Rows
                    mSum = mSum + mRow("lineTotal")
                Next
                ' The footer is written only when rows came back. Cells 5 and 6 depend on the
                ' child grid's column layout. FormatNumber(350.5, 6) displays as 350.500000.
                If mData.Rows.Count > 0 Then
                    grid.FooterRow.Cells(5).Text = " Subtotal:"
                    grid.FooterRow.Cells(6).Text = FormatNumber(mSum, 6)
                    grid.FooterRow.Cells(6).HorizontalAlign =
                        HorizontalAlign.Right
                End If
                '--------------------Edit Price of RM--------------------------------------------------------
                Dim grid1 As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)
                ' Each data row's txtRMUnitPrice follows btnApplyChanges.Enabled, so raw-material
                ' prices can be edited only while the list is in edit mode.
                For Each mRow As GridViewRow In grid1.Rows
                    If mRow.RowType = DataControlRowType.DataRow Then
                        Dim mgvtxtRMUnitPrice As TextBox = mRow.Cells(5).FindControl("txtRMUnitPrice")
                        mgvtxtRMUnitPrice.Enabled = btnApplyChanges.Enabled
                    End If
                Next
            End If
        Else
            ' Hiding only collapses the panel and resets the toggle. The bound child data stays in
            ' place until the next time the row is opened.
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when the trimmed class is "FG" and the id is positive. For example, ("FG
    ''' ", 12) gives True, while ("FG", 0) and ("RM", 5) give False.
    ''' </summary>
    Function IsFG(mBomClass As String, mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Applies one enabled state to every gvList row and to the add-item controls. Every
    ''' FindControl lookup is expected to succeed, because properties are set on each result without
    ''' a null check.
    ''' </summary>
    Public Sub EnableDisableGvList(mEnable As Boolean)
        For Each row In gvList.Rows
            Dim gvtxtDescription As TextBox = TryCast(row.Cells(0).FindControl("txtDescription"), TextBox)
            Dim gvtxtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim gvtxtQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim gvlblBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
            Dim gvlblBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)

            Dim gvcboGvTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
            Dim gvcboGvWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)

            Dim gvtxtDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)
            Dim gvtxtDiscountAmount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscountAmount"), TextBox)
            '-----------------------------------------------------------------------------
            Dim gvtxtOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim gvtxtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim gvtxtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim gvtxtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim gvtxtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)
            Dim gvcboUom As DropDownList = TryCast(row.Cells(0).FindControl("cboGvUom"), DropDownList)
            Dim gvtxtUom As TextBox = TryCast(row.Cells(0).FindControl("txtUOM"), TextBox)
            Dim gvlblUom As Label = TryCast(row.Cells(0).FindControl("lblUOM"), Label)
            Dim gvtxtGvItemsPerUnit As TextBox = TryCast(row.Cells(0).FindControl("txtItemsPerUnit"), TextBox)
            Dim gvcboGvVatInc As DropDownList = TryCast(row.Cells(0).FindControl("cboVATInc"), DropDownList)
            Dim gvcboGvWTax As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWtax"), DropDownList)


            ' These first assignments apply mEnable to all controls. The edit-mode branch below
            ' then narrows some of them again, such as the description and items-per-unit boxes.
            gvcboGvVatInc.Enabled = mEnable
            gvcboGvWTax.Enabled = mEnable
            gvcboUom.Enabled = mEnable
            gvtxtOcrCode.Enabled = mEnable
            gvtxtOcrCode2.Enabled = mEnable
            gvtxtOcrCode3.Enabled = mEnable
            gvtxtOcrCode4.Enabled = mEnable
            gvtxtOcrCode5.Enabled = mEnable
            gvtxtUom.Enabled = mEnable
            gvtxtDescription.Enabled = mEnable
            gvtxtGvItemsPerUnit.Enabled = mEnable
            gvtxtUnitPrice.Enabled = mEnable
            gvtxtQty.Enabled = mEnable
            gvcboGvTaxCode.Enabled = mEnable
            gvcboGvWarehouse.Enabled = mEnable

            gvtxtDiscount.Enabled = mEnable
            gvtxtDiscountAmount.Enabled = mEnable
            '-------------    User Input Fields      --------------------------------------------------------------------------
            Dim UDF As DataTable = New DataTable
            ' The user-defined field definitions are fetched again for each row. A validationType
            ' of "N" maps to a textbox with ID txtU_ followed by aliasID, and "V" maps to a
            ' dropdown with ID cboU_ followed by aliasID. Any other type is skipped.
            UDF = CustomFields(g_TableNameLine)
            For Each MRow In UDF.Rows
                Dim mValidationType = MRow("validationType")
                Select Case mValidationType
                    Case "N"
                        Dim TextBoxU As TextBox = row.FindControl("txtU_" & MRow("aliasID"))
                        TextBoxU.Enabled = mEnable
                    Case "V"
                        Dim DropDownListU As DropDownList = row.FindControl("cboU_" & MRow("aliasID"))
                        DropDownListU.Enabled = mEnable
                End Select
            Next
            'IF you modify this edit also in SetGvListWithUserInputValues
            If mEnable = True Then
                For Each MRow In UDF.Rows

                    Dim mValidationType = MRow("validationType")
                    Select Case mValidationType
                        Case "N"
                            Dim TextBoxU As TextBox = row.FindControl("txtU_" & MRow("aliasID"))
                            TextBoxU.CssClass = "gvTextEdit"
                        Case "V"
                            Dim DropDownListU As DropDownList = row.FindControl("cboU_" & MRow("aliasID"))
                            DropDownListU.CssClass = "gvTextEdit"
                    End Select
                Next
                If gvlblBomClass.Text = "FG" And gvlblBomID.Text > 0 Then
                    gvtxtUnitPrice.Enabled = mEnable
                Else
                    gvtxtUnitPrice.Enabled = mEnable
                End If
                ' The description can be edited only on Service documents. For other document
                ' types it stays disabled even in edit mode, which overrides the earlier
                ' assignment.
                If cboDocType.SelectedValue = "Service" Then
                    gvtxtDescription.Enabled = mEnable
                Else
                    gvtxtDescription.Enabled = False
                End If
                ' Items-per-unit can be edited only when lblUOM holds "-1". In every other case it
                ' stays disabled during edit mode.
                If Trim(gvlblUom.Text) = "-1" Then
                    gvtxtGvItemsPerUnit.Enabled = True
                Else
                    gvtxtGvItemsPerUnit.Enabled = False
                End If

                ' Text that is not numeric, including an empty box, is reset to 0 first, so the
                ' CDbl calls below cannot throw.
                If Not IsNumeric(gvtxtUnitPrice.Text) Then
                    gvtxtUnitPrice.Text = 0
                End If
                If Not IsNumeric(gvtxtGvItemsPerUnit.Text) Then
                    gvtxtGvItemsPerUnit.Text = 0
                End If
                If Not IsNumeric(gvtxtQty.Text) Then
                    gvtxtQty.Text = 0
                End If
                If Not IsNumeric(gvtxtDiscount.Text) Then
                    gvtxtDiscount.Text = 0
                End If
                If Not IsNumeric(gvtxtDiscountAmount.Text) Then
                    gvtxtDiscountAmount.Text = 0
                End If
                ' The pattern groups thousands, keeps at least one integer digit and shows up to
                ' six decimals without trailing zeros. For example, 1234.5 becomes "1,234.5", 0
                ' becomes "0", and 1234.56789012 becomes "1,234.56789". Text formatted this way
                ' still passes IsNumeric on the next pass.
                gvtxtUnitPrice.Text = String.Format("{0:###,##0.######}", CDbl(gvtxtUnitPrice.Text))
                gvtxtGvItemsPerUnit.Text = String.Format("{0:###,##0.######}", CDbl(gvtxtGvItemsPerUnit.Text))
                gvtxtQty.Text = String.Format("{0:###,##0.######}", CDbl(gvtxtQty.Text))
                gvtxtDiscount.Text = String.Format("{0:###,##0.######}", CDbl(gvtxtDiscount.Text))
                gvtxtDiscountAmount.Text = String.Format("{0:###,##0.######}", CDbl(gvtxtDiscountAmount.Text))

                ' "gvTextEdit" gives the editable look. The read-only branch below sets the same
                ' controls back to "gvText".
                gvtxtQty.CssClass = "gvTextEdit"
                gvcboGvVatInc.CssClass = "gvTextEdit"
                gvtxtQty.CssClass = "gvTextEdit"
                gvcboGvTaxCode.CssClass = "gvTextEdit"
                gvcboGvWarehouse.CssClass = "gvTextEdit"
                gvtxtDiscount.CssClass = "gvTextEdit"
                gvtxtDiscountAmount.CssClass = "gvTextEdit"

                gvcboUom.CssClass = "gvTextEdit"
                gvtxtOcrCode.CssClass = "gvTextEdit"
                gvtxtOcrCode2.CssClass = "gvTextEdit"
                gvtxtOcrCode3.CssClass = "gvTextEdit"
                gvtxtOcrCode4.CssClass = "gvTextEdit"
                gvtxtOcrCode5.CssClass = "gvTextEdit"
                gvtxtUom.CssClass = "gvTextEdit"
                gvtxtGvItemsPerUnit.CssClass = "gvTextEdit"
                gvtxtUnitPrice.CssClass = "gvTextEdit"
                gvtxtDescription.CssClass = "gvTextEdit"
                gvcboGvWTax.CssClass = "gvTextEdit"
            Else
                ' Leaving edit mode only restores the "gvText" classes. Values are not checked or
                ' reformatted in this branch.
                For Each MRow In UDF.Rows

                    Dim mValidationType = MRow("validationType")
                    Select Case mValidationType
                        Case "N"
                            Dim TextBoxU As TextBox = row.FindControl("txtU_" & MRow("aliasID"))
                            TextBoxU.CssClass = "gvText"
                        Case "V"
                            Dim DropDownListU As DropDownList = row.FindControl("cboU_" & MRow("aliasID"))
                            DropDownListU.CssClass = "gvText"
                    End Select
                Next
                gvtxtQty.CssClass = "gvText"
                gvcboGvVatInc.CssClass = "gvText"
                gvtxtQty.CssClass = "gvText"
                gvcboGvTaxCode.CssClass = "gvText"
                gvcboGvWarehouse.CssClass = "gvText"
                gvtxtDiscount.CssClass = "gvText"
                gvtxtDiscountAmount.CssClass = "gvText"
                gvcboUom.CssClass = "gvText"
                gvtxtOcrCode.CssClass = "gvText"
                gvtxtOcrCode2.CssClass = "gvText"
                gvtxtOcrCode3.CssClass = "gvText"
                gvtxtOcrCode4.CssClass = "gvText"
                gvtxtOcrCode5.CssClass = "gvText"
                gvtxtUom.CssClass = "gvText"
                gvtxtGvItemsPerUnit.CssClass = "gvText"
                gvtxtUnitPrice.CssClass = "gvText"
                gvtxtDescription.CssClass = "gvText"
                gvcboGvWTax.CssClass = "gvText"
            End If

        Next
        ' Column 14 follows the edit state, and this index depends on gvList's markup. The
        ' add-item button and the add-by-serial controls are shown or enabled only in edit mode.
        gvList.Columns(14).Visible = mEnable
        btnAddItem.Visible = mEnable
        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable
    End Sub
#End Region

    ''' <summary>
    ''' Finds cost centers in the dimension given by txtDimCode whose code starts with the search
    ''' text or whose name contains it, ordered by name. txtRow.Text is returned as iRow on every
    ''' result, so each result carries the row that opened the search.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim mTable As DataTable = New DataTable
        Dim mBase As New BasePage
        Dim mQuery As String = ""
        ' Backslashes are doubled before escaping, so a typed backslash is matched literally by
        ' LIKE. A typed % or _ still works as a wildcard.
        mQuery = "select prcCode as prcCode," & vbCrLf &
        "       prcName," & vbCrLf &
        "       dimcode, " & vbCrLf &
        "        '" & MySqlHelper.EscapeString(txtRow.Text) & "' as iRow " &
        " From costcenter " & vbCrLf &
        " where (prcCode like '" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' " & vbCrLf &
        "   or prcName like '%" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%') " & vbCrLf &
        "   and dimcode='" & MySqlHelper.EscapeString(txtDimCode.Text) & "'" & vbCrLf &
        "Order by prcName "
        ' A search with no matches still binds, and the list shows zero rows.
        mTable = mBase.GetSQLQuery(mQuery, Session("dbName"))
        gvDimensionList.DataSource = mTable
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ' After the postback, the client-side ShowSearchDimension function runs to open the popup.
        ' The "Popup" key keeps the script from being registered more than once per page.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub
End Class
