' Handles line-grid editing on the reserve invoice page. It switches the main item grid into edit
' mode, expands a parent line to show its raw-material child lines with a subtotal, runs the
' cost-center dimension search popup, and adds checked items from the item search grid.
' btnEditList_Click calls EnableDisableGvList(True), which walks every gvList row and sets each
' control's enabled state and CSS class, including custom-field controls described by
' CustomFields(g_TableNameLine). Show_Hide_ChildGrid reads btnApplyChanges.Enabled, so the
' raw-material price boxes follow the edit state set by the edit button. Queries are built as
' strings with MySqlHelper.EscapeString and run through BasePage.GetSQLQuery against the database
' named in Session("dbName").
Imports Newtonsoft.Json
Imports System.Web.Services
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic
Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Puts the page into edit mode by unlocking the line-grid controls. It disables the edit
    ''' button so it can't be pressed twice and enables apply changes, whose Enabled flag
    ''' Show_Hide_ChildGrid later reads to decide whether raw-material prices are editable.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        Call EnableDisableGvList(True)

        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True

        ' The exchange rate becomes editable together with the lines.
        txtExchangeRate.Enabled = True
    End Sub

    ''' <summary>
    ''' Click handler for the expand/collapse image in a gvList row. The image's CommandArgument
    ''' holds its state ("Show" means currently collapsed), and each click flips it along with the
    ''' plus/minus icon.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        ' The image sits inside a grid row, so its NamingContainer is the GridViewRow whose
        ' DataKeys entry identifies the parent line.
        Dim row As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)
        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"

            ' The row's data key is the parent line's serNo, and raw-material lines point back to
            ' it through bomID.
            Dim serNo As String = gvList.DataKeys(row.RowIndex).Value.ToString()
            Dim gvRawmaterials As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
            Dim dt As New DataTable
            Dim objBase As New BasePage
            Dim strSQL As String = ""

            ' A key of "0" means the row has no children, so the panel is shown but the child grid
            ' stays unbound.
            If serNo <> "0" Then
                ' An empty transNo means the lines are still a draft, so they are matched by blank
                ' transno and lnstatus for the current branch and user; otherwise they are matched
                ' by transaction number. In VB a missing session value also compares equal to "".
                If Session("transNo") = "" Then
                    ' lineTotal takes the local total when lineCurrency is PHP and the foreign
                    ' total otherwise. MySQL format returns prices and totals as two-decimal
                    ' strings, and bomQty falls back to 0 when bomrawmaterials has no matching
                    ' row.
                    strSQL = "select p.serNo, " &
                                    "       p.itemcd, " &
                                    "       p.itemnm, " &
                                    "       p.qty, " &
                                    "       p.qty as openQty, " &
                                    "       ifnull(p.UoMCode,'') as UoMCode, " &
                                    "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " &
                                    "       format(ifnull(p.unitPrice,0),2) as uprice, " &
                                    "       ifnull(p.bomID,'0') as bomID, " &
                                    "       ifnull(p.bomClass,'') as bomClass, " &
                                    "       p.discount, " &
                                    "       p.inventoryUoM, " &
                                    "       p.ItemsPerUnit, " &
                                    "       p.taxCode, " &
                                    "       p.taxAmount, " &
                                    "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " &
                                    "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty, " &
                                    "       p.lineCurrency, " &
                                    "       p.currencyCode, " &
                                    "       p.wrhse, " &
                                    "       p.invlID as id" &
                                    " From invoicel p Left Join Item I on p.itemcd = I.itmcode" &
                                    " where p.transno='' " &
                                    "       and p.lnstatus='' " &
                                    "       and p.brcode='" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'" &
                                    "       and p.usercd='" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "' " &
                                    "       and ifnull(p.bomID,'0') = '" & MySqlHelper.EscapeString(serNo) & "' " &
                                    "       and ifnull(p.bomClass,'')='RM' " &
                                    "Order by id "
                Else
                    ' Uses the same column list as the draft query, filtered by the saved
                    ' transaction number plus the parent serNo and the RM class.
                    strSQL = "select p.serNo, " &
                                    "       p.itemcd, " &
                                    "       p.itemnm, " &
                                    "       p.qty, " &
                                    "       p.qty as openQty, " &
                                    "       ifnull(p.UoMCode,'') as UoMCode, " &
                                    "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " &
                                    "       format(ifnull(p.unitPrice,0),2) as uprice, " &
                                    "       ifnull(p.bomID,'0') as bomID, " &
                                    "       ifnull(p.bomClass,'') as bomClass, " &
                                    "       p.discount, " &
                                    "       p.inventoryUoM, " &
                                    "       p.ItemsPerUnit, " &
                                    "       p.taxCode, " &
                                    "       p.taxAmount, " &
                                    "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " &
                                    "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty, " &
                                    "       p.lineCurrency, " &
                                    "       p.currencyCode, " &
                                    "       p.wrhse, " &
                                    "       p.invlID as id" &
                                    " From invoicel p Left Join Item I on p.itemcd = I.itmcode" &
                                    " where p.transno='" & MySqlHelper.EscapeString(Convert.ToString(Session("transNo"))) & "' " &
                                    "       and ifnull(p.bomID,'0') = '" & MySqlHelper.EscapeString(serNo) & "' " &
                                    "       and ifnull(p.bomClass,'')='RM' " &
                                    "Order by id "
                End If

                ' The child grid keeps the parent serNo in its ToolTip.
                dt = objBase.GetSQLQuery(strSQL, Session("dbName"))
                gvRawmaterials.ToolTip = serNo
                gvRawmaterials.DataSource = dt
                gvRawmaterials.DataBind()
                Dim dblLineTotal As Double = 0
                ' Adds up the formatted lineTotal strings through late-bound conversion to Double.
                ' For example, rows "10.00" and "2.50" give 12.5.
                For Each dr In dt.Rows
                    dblLineTotal = dblLineTotal + dr("lineTotal")
                Next

                ' The footer is written only when child rows exist, because an empty grid has no
                ' footer row to fill. FormatNumber with six digits shows 12.5 as 12.500000.
                If dt.Rows.Count > 0 Then
                    gvRawmaterials.FooterRow.Cells(5).Text = " Subtotal:"
                    gvRawmaterials.FooterRow.Cells(6).Text = FormatNumber(dblLineTotal, 6)
                    gvRawmaterials.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If


                ' Finds the same child grid again through the row's first cell. Its unit-price
                ' boxes are enabled only while btnApplyChanges is enabled, that is, after Edit was
                ' clicked.
                Dim gvRawmaterialsList As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)
                For Each myrow As GridViewRow In gvRawmaterialsList.Rows
                    If myrow.RowType = DataControlRowType.DataRow Then
                        Dim txtRMUnitPrice As TextBox = CType(myrow.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        txtRMUnitPrice.Enabled = btnApplyChanges.Enabled
                    End If
                Next
            End If

        Else
            ' Collapsing only hides the panel. The child grid is queried and rebound on the next
            ' expand.
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the trimmed class is "FG" and the BOM id is positive. ("FG ", 12)
    ''' gives True, while ("FG", 0) and ("RM", 5) give False.
    ''' </summary>
    Public Function IsFG(ByVal mBomClass As String, mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Applies mEnable to a fixed set of controls in every gvList row and to that row's
    ''' custom-field controls. Enabling then layers per-row rules, normalizes numeric text and sets
    ''' the gvTextEdit class, while disabling sets gvText. Afterwards column 15 follows mEnable, and
    ''' the item-adding controls are turned off in both cases. Each named control is expected to
    ''' exist in every row.
    ''' </summary>
    Public Sub EnableDisableGvList(mEnable As Boolean)
        For Each row In gvList.Rows
            ' Cells(0) is not a naming container, so FindControl searches the whole row and finds
            ' controls in any column.
            Dim mGvTxtDescription As TextBox = TryCast(row.Cells(0).FindControl("txtDescription"), TextBox)
            Dim mGvTxtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim mgvTxtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim mGvlblBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
            Dim mGvlblBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
            Dim mGvCboTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
            Dim mGvCboWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
            Dim mGvlDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)
            Dim mGvlOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim mGvlOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim mGvlOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim mGvlOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim mGvlOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)
            Dim mgvCboUom As DropDownList = TryCast(row.Cells(0).FindControl("cboGvUom"), DropDownList)
            Dim mgvTxtUom As TextBox = TryCast(row.Cells(0).FindControl("txtUOM"), TextBox)
            Dim mgvlblUom As Label = TryCast(row.Cells(0).FindControl("lblUOM"), Label)
            Dim mgvTxtItemPerUnit As TextBox = TryCast(row.Cells(0).FindControl("txtItemsPerUnit"), TextBox)
            Dim mgvCboVatInc As DropDownList = TryCast(row.Cells(0).FindControl("cboVATInc"), DropDownList)
            Dim mgvCboWtax As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWtax"), DropDownList)

            mgvCboVatInc.Enabled = mEnable
            mgvCboWtax.Enabled = mEnable
            mgvCboUom.Enabled = mEnable
            mGvlOcrCode.Enabled = mEnable
            mGvlOcrCode2.Enabled = mEnable
            mGvlOcrCode3.Enabled = mEnable
            mGvlOcrCode4.Enabled = mEnable
            mGvlOcrCode5.Enabled = mEnable
            mgvTxtUom.Enabled = mEnable
            mGvTxtDescription.Enabled = mEnable
            mgvTxtItemPerUnit.Enabled = mEnable
            mGvTxtUnitPrice.Enabled = mEnable
            mgvTxtItemQty.Enabled = mEnable
            mGvCboTaxCode.Enabled = mEnable
            mGvCboWarehouse.Enabled = mEnable
            mGvlDiscount.Enabled = mEnable

            '---START 20170324
            Dim dtCustField As DataTable = New DataTable
            ' Custom line fields with validationType "N" are rendered as TextBox txtU_<aliasID>
            ' and those with "V" as DropDownList cboU_<aliasID>; other types are skipped. The
            ' table is fetched again for each row.
            dtCustField = CustomFields(g_TableNameLine)
            For Each drCustField In dtCustField.Rows
                Dim mAliasID As Object = drCustField("validationType")
                If mAliasID = "N" Then
                    Dim cboGvUv As TextBox = row.FindControl("txtU_" & drCustField("aliasID"))
                    cboGvUv.Enabled = mEnable

                ElseIf mAliasID = "V" Then
                    Dim cboGvUv As DropDownList = row.FindControl("cboU_" & drCustField("aliasID"))
                    cboGvUv.Enabled = mEnable
                End If
            Next

            ' The enable branch refines the blanket Enabled assignments made above.
            If mEnable = True Then
                For Each drCustField In dtCustField.Rows
                    Dim mAliasID As Object = drCustField("validationType")
                    If mAliasID = "N" Then
                        Dim cboGvUv As TextBox = row.FindControl("txtU_" & drCustField("aliasID"))
                        cboGvUv.CssClass = "gvTextEdit"

                    ElseIf mAliasID = "V" Then
                        Dim cboGvUv As DropDownList = row.FindControl("cboU_" & drCustField("aliasID"))
                        cboGvUv.CssClass = "gvTextEdit"
                    End If
                Next

                ' Unit price ends up enabled whether or not the row is a finished good.
                If mGvlblBomClass.Text = "FG" And mGvlblBomID.Text > 0 Then
                    mGvTxtUnitPrice.Enabled = mEnable
                Else
                    mGvTxtUnitPrice.Enabled = mEnable
                End If

                ' The description is editable only on Service documents; for any other document
                ' type it stays locked even in edit mode.
                If cboDocType.SelectedValue = "Service" Then
                    mGvTxtDescription.Enabled = mEnable
                Else
                    mGvTxtDescription.Enabled = False
                End If

                ' Items-per-unit is editable only when the row's UoM label is "-1"; any other UoM
                ' keeps it locked.
                If Trim(mgvlblUom.Text) = "-1" Then
                    mgvTxtItemPerUnit.Enabled = True
                Else
                    mgvTxtItemPerUnit.Enabled = False
                End If

                ' Non-numeric text is replaced with 0 so that the CDbl calls below get a number
                ' even from blank boxes.
                If IsNumeric(mGvTxtUnitPrice.Text) = False Then
                    mGvTxtUnitPrice.Text = 0
                End If

                If IsNumeric(mgvTxtItemPerUnit.Text) = False Then
                    mgvTxtItemPerUnit.Text = 0
                End If

                If IsNumeric(mgvTxtItemQty.Text) = False Then
                    mgvTxtItemQty.Text = 0
                End If

                If IsNumeric(mGvlDiscount.Text) = False Then
                    mGvlDiscount.Text = 0
                End If

                ' Re-displays numbers with thousands separators and up to six decimals, dropping
                ' trailing zeros. For example, 1234.5 becomes "1,234.5" and 0 becomes "0".
                mGvTxtUnitPrice.Text = String.Format("{0:###,##0.######}", CDbl(mGvTxtUnitPrice.Text))
                mgvTxtItemPerUnit.Text = String.Format("{0:###,##0.######}", CDbl(mgvTxtItemPerUnit.Text))
                mgvTxtItemQty.Text = String.Format("{0:###,##0.######}", CDbl(mgvTxtItemQty.Text))
                mGvlDiscount.Text = String.Format("{0:###,##0.######}", CDbl(mGvlDiscount.Text))


                ' The gvTextEdit class marks the controls that were just made editable; the
                ' disable branch below resets them to gvText.
                mgvTxtItemQty.CssClass = "gvTextEdit"
                mgvCboVatInc.CssClass = "gvTextEdit"
                mgvTxtItemQty.CssClass = "gvTextEdit"
                mGvCboTaxCode.CssClass = "gvTextEdit"
                mGvCboWarehouse.CssClass = "gvTextEdit"
                mGvlDiscount.CssClass = "gvTextEdit"

                mgvCboUom.CssClass = "gvTextEdit"
                mGvlOcrCode.CssClass = "gvTextEdit"
                mGvlOcrCode2.CssClass = "gvTextEdit"
                mGvlOcrCode3.CssClass = "gvTextEdit"
                mGvlOcrCode4.CssClass = "gvTextEdit"
                mGvlOcrCode5.CssClass = "gvTextEdit"
                mgvTxtUom.CssClass = "gvTextEdit"
                mgvTxtItemPerUnit.CssClass = "gvTextEdit"
                mGvTxtUnitPrice.CssClass = "gvTextEdit"
                mGvTxtDescription.CssClass = "gvTextEdit"
                mgvCboWtax.CssClass = "gvTextEdit"

            Else
                ' Disabling only resets styling; the numeric text is left as it is.
                For Each drCustField In dtCustField.Rows
                    Dim mAliasID As Object = drCustField("validationType")
                    If mAliasID = "N" Then
                        Dim cboGvUv As TextBox = row.FindControl("txtU_" & drCustField("aliasID"))
                        cboGvUv.CssClass = "gvText"

                    ElseIf mAliasID = "V" Then
                        Dim cboGvUv As DropDownList = row.FindControl("cboU_" & drCustField("aliasID"))
                        cboGvUv.CssClass = "gvText"
                    End If
                Next

                mgvTxtItemQty.CssClass = "gvText"
                mgvCboVatInc.CssClass = "gvText"
                mgvTxtItemQty.CssClass = "gvText"
                mGvCboTaxCode.CssClass = "gvText"
                mGvCboWarehouse.CssClass = "gvText"
                mGvlDiscount.CssClass = "gvText"

                mgvCboUom.CssClass = "gvText"
                mGvlOcrCode.CssClass = "gvText"
                mGvlOcrCode2.CssClass = "gvText"
                mGvlOcrCode3.CssClass = "gvText"
                mGvlOcrCode4.CssClass = "gvText"
                mGvlOcrCode5.CssClass = "gvText"
                mgvTxtUom.CssClass = "gvText"
                mgvTxtItemPerUnit.CssClass = "gvText"
                mGvTxtUnitPrice.CssClass = "gvText"
                mGvTxtDescription.CssClass = "gvText"
                mgvCboWtax.CssClass = "gvText"
            End If
        Next

        ' Column 15 is shown only in edit mode, and adding items directly or by serial number is
        ' turned off either way.
        gvList.Columns(15).Visible = mEnable
        btnAddItem.Visible = False
        txtItemSerialNo.Enabled = False
        btnAddItemBySerial.Enabled = False

        '---END 20170324
    End Sub


    ''' <summary>
    ''' Searches cost centers within the dimension in txtDimCode whose prcCode starts with, or whose
    ''' prcName contains, the trimmed search text. Each result carries txtRow's text as column iRow.
    ''' After binding, it registers ShowSearchDimension() so the popup reopens after the postback.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As DataTable = New DataTable
        Dim objBase As New BasePage
        Dim strSQL As String = ""

        strSQL = "select prcCode as prcCode," &
                 "       prcName," &
                 "       dimcode, " &
                 "        '" & MySqlHelper.EscapeString(txtRow.Text) & "' as iRow " &
                 " From costcenter " &
                 " where (prcCode like '" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%'   " &
                 " or prcName like '%" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%')   " &
                 " and dimcode='" & MySqlHelper.EscapeString(txtDimCode.Text) & "'" &
                 " Order by prcName "
        dt = objBase.GetSQLQuery(strSQL, CStr(Session("dbName")))

        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True


        ' The script block runs on the client once this postback's response loads.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Passes each checked gvItemList row's item code to AddItem. The code is HTML-decoded because
    ''' bound cell text is rendered encoded, so codes with characters such as &amp; reach AddItem
    ''' unchanged. Then the search box is cleared and PopulateItems(Nothing) is called.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each row In gvItemList.Rows
            Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            Dim txtItemCode As String = HttpUtility.HtmlDecode(CType(row.Cells(1).Text, String))
            If chkRow.Checked = True Then
                AddItem(txtItemCode)
            End If
        Next
        txtSearchItem.Text = ""

        PopulateItems(Nothing)
    End Sub

End Class
