' Code-behind for the AR invoice page's line grid (gvList): it switches the grid between read-only
' and edit mode, and it expands or collapses a nested grid of raw-material lines under a parent
' line. Clicking Edit List calls EnableDisableGvList(True) and enables Apply Changes.
' Show_Hide_ChildGrid later reads btnApplyChanges.Enabled, so the child grid's unit-price boxes
' open in the same mode as the parent grid. The child grid's query is built from session values
' (transNo, brcode, usercd, dbName), each passed through SqlLiteral before it goes into the SQL
' text. Custom line fields come from CustomFields(g_TableNameLine) and are enabled or disabled
' alongside the fixed editors.
Imports clsCommonFunctions
Imports clsMainSP
Imports clsAR_
Imports QCore.Helper
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI
Imports QCore.WebControls
Imports System.Linq
Imports System.Web.Script.Serialization
Imports System.Web
Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Math
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Partial Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Table name passed to CustomFields in EnableDisableGvList to get the user-defined line fields
    ''' whose editors are switched with each row.
    ''' </summary>
    Dim g_TableNameLine As String

    ''' <summary>
    ''' Puts the list into edit mode: every row's editors are unlocked and Apply Changes is enabled.
    ''' Show_Hide_ChildGrid later reads the Apply Changes flag to decide whether child unit prices
    ''' are editable.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As System.EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        txtExchangeRate.Enabled = True
    End Sub


    ''' <summary>
    ''' Handler for the expand/collapse image button in a gvList row. The button's CommandArgument
    ''' holds the state: "Show" means the row is collapsed and the click should expand it. On
    ''' expand, the raw-material ("RM") lines whose bomID equals the parent row's data key are
    ''' loaded into that row's nested gvRawmaterials grid, and a subtotal goes in its footer.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)

        Dim dr As Object


        ' Flipping CommandArgument and the icon together keeps the next click toggling the other
        ' way; the grid is requeried on each expand.
        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"

            ' The parent row's data key is used as the BOM id filter for the child lines.
            Dim strPODNo As String = gvList.DataKeys(row.RowIndex).Value.ToString()

            Dim gv As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)

            Dim stSQL As String

            Dim dt As New DataTable
            Dim BaseObj As BasePage = New BasePage

            stSQL = ""
            ' A key of "0" means the parent line has no BOM. The panel is still made visible, but
            ' no query runs, so the nested grid stays as it was.
            If Not strPODNo = "0" Then


                ' An empty transNo selects unsaved draft lines (transno and lnstatus both empty),
                ' narrowed to the current branch and user. A missing session value also compares
                ' equal to "" under VB's late-bound string comparison, so it takes this branch
                ' too.
                If Session("transNo") = "" Then
                    stSQL = "select p.serNo," & _
                                "        p.itemcd," & _
                                "        p.itemnm," & _
                                "        p.qty," & _
                                "        p.qty as openQty," & _
                                "        ifnull(p.UoMCode,'') as UoMCode," & _
                                "        format(ifnull(p.exchangeRate,0),2) as exchangeRate," & _
                                "        format(ifnull(p.unitPrice,0),2) as uprice," & _
                                "        ifnull(p.bomID,'0') as bomID," & _
                                "        ifnull(p.bomClass,'') as bomClass," & _
                                "        p.discount," & _
                                "        p.discountamount," & _
                                "        p.inventoryUoM," & _
                                "        p.ItemsPerUnit," & _
                                "        p.taxCode," & _
                                "        p.taxAmount," & _
                                "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                                " else p.lineTotalForeign end),0)),2) as lineTotal," & _
                                "        ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty," & _
                                "        p.lineCurrency," & _
                                "        p.currencyCode," & _
                                "        p.wrhse," & _
                                "        p.invlID as id " & _
                                "From invoicel p Left Join Item I on p.itemcd = I.itmcode " & _
                                "where p.transno=''" & _
                                "        and p.lnstatus=''" & _
                                "        and p.brcode='" & SqlLiteral(Session("brcode")) & "'" & _
                                "       and p.usercd='" & SqlLiteral(Session("usercd")) & "' " & _
                                "       and ifnull(p.bomID,'0') = '" & SqlLiteral(strPODNo) & "' " & _
                                "       and ifnull(p.bomClass,'')='RM' " & _
                                "Order by id "
                Else
                    ' A saved invoice is matched by its transaction number alone, without the
                    ' branch and user filters of the draft query.
                    stSQL = "select p.serNo," & _
                                "        p.itemcd," & _
                                "        p.itemnm," & _
                                "        p.qty," & _
                                "        p.qty as openQty," & _
                                "        ifnull(p.UoMCode,'') as UoMCode," & _
                                "        format(ifnull(p.exchangeRate,0),2) as exchangeRate," & _
                                "        format(ifnull(p.unitPrice,0),2) as uprice," & _
                                "        ifnull(p.bomID,'0') as bomID," & _
                                "        ifnull(p.bomClass,'') as bomClass," & _
                                "        p.discount," & _
                                "        p.discountamount," & _
                                "        p.inventoryUoM," & _
                                "        p.ItemsPerUnit," & _
                                "        p.taxCode," & _
                                "        p.taxAmount," & _
                                "        format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                                " else p.lineTotalForeign end),0)),2) as lineTotal," & _
                                "        ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty," & _
                                "        p.lineCurrency," & _
                                "        p.currencyCode," & _
                                "        p.wrhse," & _
                                "        p.invlID as id " & _
                                "From invoicel p Left Join Item I on p.itemcd = I.itmcode " & _
                                "where p.transno='" & SqlLiteral(Session("transNo")) & "' " & _
                                "       and ifnull(p.bomID,'0') = '" & SqlLiteral(strPODNo) & "' " & _
                                "       and ifnull(p.bomClass,'')='RM' " & _
                                "Order by id "
                End If

                ' The grid's ToolTip keeps the BOM id, so the child grid carries the parent key it
                ' was loaded for.
                dt = BaseObj.GetSQLQuery(stSQL, CStr(Session("dbName")))
                gv.ToolTip = strPODNo
                gv.DataSource = dt
                gv.DataBind()

                ' Sums the per-line totals. lineTotal is already the local or foreign amount,
                ' picked per row by lineCurrency in the query.
                Dim subtotal As Double = 0
                For Each dr In dt.Rows
                    subtotal = subtotal + dr("lineTotal")
                Next

                ' FooterRow is filled only when rows exist. Cell 5 takes the label and cell 6 the
                ' sum, shown with six decimals.
                If dt.Rows.Count > 0 Then
                    gv.FooterRow.Cells(5).Text = " Subtotal:"
                    gv.FooterRow.Cells(6).Text = FormatNumber(subtotal, 6)
                    gv.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If


                ' This finds the same nested grid as gv, this time looked up through the row's
                ' first cell.
                Dim childGridView As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)

                For Each childRow As GridViewRow In childGridView.Rows
                    If childRow.RowType = DataControlRowType.DataRow Then
                        Dim txtRMUnitPrice As TextBox = DirectCast(childRow.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        ' Child unit prices are editable only while the parent list is in edit
                        ' mode (Apply Changes enabled).
                        txtRMUnitPrice.Enabled = btnApplyChanges.Enabled
                    End If
                Next
            End If
        Else
            ' Collapsing only hides the panel; the bound child rows are left in place until the
            ' next expand requeries them.
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
        End If
    End Sub

    ''' <summary>
    ''' Turns a session or key value into text for a single-quoted MySQL literal. Nothing and DBNull
    ''' become an empty string, so a missing value matches empty columns rather than failing;
    ''' anything else is escaped with MySqlHelper.EscapeString.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return MySqlHelper.EscapeString(value.ToString())
    End Function

#Region "DETAILS formatting"
    ''' <summary>
    ''' True only for a finished-good line with a positive BOM id, after trimming the class. For
    ''' example, (" FG ", 12) gives True, ("FG", 0) gives False and ("RM", 12) gives False.
    ''' </summary>
    Function IsFG(ByVal mBomClass As String, mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Switches every gvList row between edit and read-only. It sets Enabled on the fixed editors
    ''' and the custom-field editors, then sets CssClass to gvTextEdit or gvText. In edit mode it
    ''' also applies per-row locks and reformats numeric text. At the end it shows or hides the
    ''' grid-level add controls.
    ''' </summary>
    Public Sub EnableDisableGvList(ByVal mEnable As Boolean)

        For Each row As Object In gvList.Rows

            ' None of these lookups is checked for Nothing, so every row template must contain all
            ' of these controls, or the assignments below throw.
            Dim mtxtDescription As TextBox = TryCast(row.Cells(0).FindControl("txtDescription"), TextBox)
            Dim mtxtADescription As TextBox = TryCast(row.Cells(0).FindControl("txtADetail"), TextBox)
            Dim mtxtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim mtxtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim mlblBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
            Dim mlblBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
            Dim mcboGvTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
            Dim mcboGvWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
            Dim mtxtDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)
            Dim mtxtOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim mtxtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim mtxtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim mtxtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim mtxtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)
            Dim mcboGvUom As DropDownList = TryCast(row.Cells(0).FindControl("cboGvUom"), DropDownList)
            Dim mtxtDiscountAmount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscountAmount"), TextBox)
            Dim mtxtWarranty As TextBox = TryCast(row.Cells(0).FindControl("txtWarranty"), TextBox)
            Dim mtxtUOM As TextBox = TryCast(row.Cells(0).FindControl("txtUOM"), TextBox)
            Dim mlblUOM As Label = TryCast(row.Cells(0).FindControl("lblUOM"), Label)
            Dim mtxtItemsPerUnit As TextBox = TryCast(row.Cells(0).FindControl("txtItemsPerUnit"), TextBox)
            Dim mcbogvVATInc As DropDownList = TryCast(row.Cells(0).FindControl("cboVATInc"), DropDownList)
            Dim mcbogvWtax As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWtax"), DropDownList)
            Dim mlblBasedLineId As Label = row.Cells(0).FindControl("lblBasedLineID")

            ' Baseline: every fixed editor follows mEnable. The edit-mode branch below then
            ' tightens some of them per row.
            mcbogvVATInc.Enabled = mEnable
            mcbogvWtax.Enabled = mEnable
            mcboGvUom.Enabled = mEnable
            mtxtOcrCode.Enabled = mEnable
            mtxtOcrCode2.Enabled = mEnable
            mtxtOcrCode3.Enabled = mEnable
            mtxtOcrCode4.Enabled = mEnable
            mtxtOcrCode5.Enabled = mEnable
            mtxtUOM.Enabled = mEnable
            mtxtDescription.Enabled = mEnable
            mtxtItemsPerUnit.Enabled = mEnable
            mtxtUnitPrice.Enabled = mEnable
            mtxtItemQty.Enabled = mEnable
            mcboGvTaxCode.Enabled = mEnable
            mcboGvWarehouse.Enabled = mEnable
            mtxtDiscount.Enabled = mEnable
            mtxtADescription.Enabled = mEnable
            mtxtDiscountAmount.Enabled = mEnable
            mtxtWarranty.Enabled = mEnable



            ' CustomFields is called once per row, so its rows must list every custom line field.
            ' validationType "N" maps to a txtU_<aliasID> text box and "V" to a cboU_<aliasID>
            ' drop-down; any other type is left untouched.
            Dim dt As New DataTable
            dt = CustomFields(g_TableNameLine)

            For Each dr In dt.Rows
                Dim mvalidationType As Object = dr("validationType")
                If mvalidationType = "N" Then
                    Dim txtBox As TextBox = row.FindControl("txtU_" & dr("aliasID"))
                    txtBox.Enabled = mEnable
                ElseIf mvalidationType = "V" Then
                    Dim cboDropDown As DropDownList = row.FindControl("cboU_" & dr("aliasID"))
                    cboDropDown.Enabled = mEnable
                End If
            Next


            ' Edit mode: styles the custom editors as editable, then applies the row rules.
            If mEnable Then
                For Each dr In dt.Rows
                    Dim mvalidationType As Object = dr("validationType")
                    If mvalidationType = "N" Then
                        Dim txtBox As TextBox = row.FindControl("txtU_" & dr("aliasID"))
                        txtBox.CssClass = "gvTextEdit"
                    ElseIf mvalidationType = "V" Then
                        Dim cboDropDown As DropDownList = row.FindControl("cboU_" & dr("aliasID"))
                        cboDropDown.CssClass = "gvTextEdit"
                    End If
                Next

                ' A line with a nonempty, nonzero lblBasedLineID is copied from another document.
                ' Its quantity, UoM, items-per-unit, warehouse and unit price are locked at this
                ' point.
                If Not mlblBasedLineId.Text = "0" And Not mlblBasedLineId.Text = "" Then
                    mtxtItemsPerUnit.Enabled = False
                    mtxtItemQty.Enabled = False
                    mcboGvUom.Enabled = False
                    mcboGvWarehouse.Enabled = False
                    mtxtUOM.Enabled = False
                    mtxtUnitPrice.Enabled = False
                Else
                    ' For a line not based on another document, items per unit is editable only
                    ' when lblUOM is "-1"; any other UoM leaves it locked.
                    If Trim(mlblUOM.Text) = "-1" Then
                        mtxtItemsPerUnit.Enabled = True
                    Else
                        mtxtItemsPerUnit.Enabled = False
                    End If

                    ' Non-numeric text is reset to 0 before CDbl, so the formatting cannot fail.
                    ' The format keeps group separators and up to six decimals with no trailing
                    ' zeros: 1234.5 shows as "1,234.5" and 0 as "0".
                    If Not IsNumeric(mtxtItemQty.Text) Then mtxtItemQty.Text = 0
                    If Not IsNumeric(mtxtItemsPerUnit.Text) Then mtxtItemsPerUnit.Text = 0
                    mtxtItemsPerUnit.Text = String.Format("{0:###,##0.######}", CDbl(mtxtItemsPerUnit.Text))
                    mtxtItemQty.Text = String.Format("{0:###,##0.######}", CDbl(mtxtItemQty.Text))

                    mcboGvUom.CssClass = "gvTextEdit"
                    mtxtItemQty.CssClass = "gvTextEdit"
                    mcboGvWarehouse.CssClass = "gvTextEdit"
                    mtxtItemsPerUnit.CssClass = "gvTextEdit"
                    mtxtUOM.CssClass = "gvTextEdit"

                End If


                If mlblBomClass.Text = "FG" And mlblBomID.Text > 0 Then
                    mtxtUnitPrice.Enabled = mEnable
                Else
                    mtxtUnitPrice.Enabled = mEnable
                End If


                ' The description is editable only for the "Service" document type; for other
                ' types it stays locked even in edit mode.
                If cboDocType.SelectedValue = "Service" Then
                    mtxtDescription.Enabled = mEnable
                Else
                    mtxtDescription.Enabled = False
                End If

                ' The same reset-and-format step for the price and discount boxes, which applies
                ' to every row, including based lines.
                If Not IsNumeric(mtxtUnitPrice.Text) Then mtxtUnitPrice.Text = 0
                If Not IsNumeric(mtxtItemsPerUnit.Text) Then mtxtItemsPerUnit.Text = 0
                If Not IsNumeric(mtxtDiscount.Text) Then mtxtDiscount.Text = 0
                If Not IsNumeric(mtxtDiscountAmount.Text) Then mtxtDiscountAmount.Text = 0

                mtxtUnitPrice.Text = String.Format("{0:###,##0.######}", CDbl(mtxtUnitPrice.Text))
                mtxtDiscount.Text = String.Format("{0:###,##0.######}", CDbl(mtxtDiscount.Text))
                mtxtDiscountAmount.Text = String.Format("{0:###,##0.######}", CDbl(mtxtDiscountAmount.Text))

                mcbogvVATInc.CssClass = "gvTextEdit"
                mtxtItemQty.CssClass = "gvTextEdit"

                mcboGvTaxCode.CssClass = "gvTextEdit"
                mtxtDiscount.CssClass = "gvTextEdit"
                mtxtDiscountAmount.CssClass = "gvTextEdit"
                mtxtOcrCode.CssClass = "gvTextEdit"
                mtxtOcrCode2.CssClass = "gvTextEdit"
                mtxtOcrCode3.CssClass = "gvTextEdit"
                mtxtOcrCode4.CssClass = "gvTextEdit"
                mtxtOcrCode5.CssClass = "gvTextEdit"
                mtxtUnitPrice.CssClass = "gvTextEdit"
                mtxtDescription.CssClass = "gvTextEdit"
                mcboGvWtax.CssClass = "gvTextEdit"
                mtxtADescription.CssClass = "gvTextEdit"
                mtxtWarranty.CssClass = "gvTextEdit"

            Else

                ' Read-only mode: Enabled was already set to False above, so this branch only
                ' restyles the editors with gvText.
                For Each dr In dt.Rows
                    Dim mvalidationType As Object = dr("validationType")
                    If mvalidationType = "N" Then
                        Dim txtBox As TextBox = row.FindControl("txtU_" & dr("aliasID"))
                        txtBox.CssClass = "gvText"
                    ElseIf mvalidationType = "V" Then
                        Dim cboDropDown As DropDownList = row.FindControl("cboU_" & dr("aliasID"))
                        cboDropDown.CssClass = "gvText"
                    End If
                Next

                mtxtItemQty.CssClass = "gvText"
                mcbogvVATInc.CssClass = "gvText"
                mtxtItemQty.CssClass = "gvText"
                mcboGvTaxCode.CssClass = "gvText"
                mcboGvWarehouse.CssClass = "gvText"
                mtxtDiscount.CssClass = "gvText"
                mtxtDiscountAmount.CssClass = "gvText"
                mcboGvUom.CssClass = "gvText"
                mtxtOcrCode.CssClass = "gvText"
                mtxtOcrCode2.CssClass = "gvText"
                mtxtOcrCode3.CssClass = "gvText"
                mtxtOcrCode4.CssClass = "gvText"
                mtxtOcrCode5.CssClass = "gvText"
                mtxtUOM.CssClass = "gvText"
                mtxtItemsPerUnit.CssClass = "gvText"
                mtxtUnitPrice.CssClass = "gvText"
                mtxtDescription.CssClass = "gvText"
                mcboGvWtax.CssClass = "gvText"
                mtxtADescription.CssClass = "gvText"
                mtxtWarranty.CssClass = "gvText"
            End If

        Next

        ' Column 17 and the add-item and serial-entry controls are shown or enabled only in edit
        ' mode.
        gvList.Columns(17).Visible = mEnable

        btnAddItem.Visible = mEnable
        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable

    End Sub

#End Region


End Class
