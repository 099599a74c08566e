Imports System.Data
Imports System.Drawing
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Linq
Imports System.Web
Imports Newtonsoft.Json

Partial Public Class LayawayForm
    Inherits System.Web.UI.Page

#Region "Global Variables"

#End Region

    ''' <summary>
    ''' Switches the line grid into edit mode. btnApplyChanges.Enabled also acts as the edit-mode
    ''' flag that Show_Hide_ChildGrid reads to decide whether raw-material prices can be edited.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click

        EnableDisableGvList(True)

        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True

    End Sub

    ''' <summary>
    ''' Toggles a gvList row's raw-material panel, using the image button's CommandArgument as the
    ''' state ("Show" opens it, anything else closes it) and swapping the plus/minus icon to match.
    ''' On opening, the row's data key is used as a BOM ID, and the invoicel lines with that bomID
    ''' and bomClass 'RM' are bound to the row's gvRawmaterials grid.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(ByVal sender As Object, ByVal e As EventArgs)

        Dim obj_sender As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast(obj_sender.NamingContainer, GridViewRow)


        If obj_sender.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            obj_sender.CommandArgument = "Hide"
            obj_sender.ImageUrl = "~/images/minus.png"


            ' The parent row's data key is compared with ifnull(bomID,'0'), so it must be the
            ' finished item's BOM ID.
            Dim mTransNo As String = gvList.DataKeys(row.RowIndex).Value.ToString()
            Dim gridView As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
            Dim mDT As New DataTable
            Dim mDB As New BasePage
            Dim mSQL As String = ""

            ' A key of "0" means the row has no BOM. The panel is still made visible, but its grid
            ' is not queried or bound.
            If mTransNo <> "0" Then
                ' With no session transNo, the query reads this user's unsaved draft lines: empty
                ' transno and lnstatus, matched on brcode and usercd. Otherwise it reads the saved
                ' lines of that transaction.
                If Session("transNo") = "" Then
                    'for new transaction
                    mSQL = "select p.serNo, " & _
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
                            "       p.taxAmount, " & _
                            "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                            "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty, " & _
                            "       p.lineCurrency, " & _
                            "       p.currencyCode, " & _
                            "       p.wrhse, " & _
                            "       p.invlID as id " & _
                            "From invoicel p Left Join Item I on p.itemcd = I.itmcode where p.transno='' " & _
                            "       and p.lnstatus='' " & _
                            "       and p.brcode='" & Session("brcode") & "'" & _
                            "       and p.usercd='" & Session("usercd") & "' " & _
                            "       and ifnull(p.bomID,'0') = '" & mTransNo & "' " & _
                            "       and ifnull(p.bomClass,'')='RM' " & _
                            "Order by id "


                Else
                    'continuation
                    mSQL = "select p.serNo, " & _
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
                            "       p.taxAmount, " & _
                            "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                            "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty, " & _
                            "       p.lineCurrency, " & _
                            "       p.currencyCode, " & _
                            "       p.wrhse, " & _
                            "       p.invlID as id " & _
                            "From invoicel p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & Session("transNo") & "' " & _
                            "       and ifnull(p.bomID,'0') = '" & mTransNo & "' " & _
                            "       and ifnull(p.bomClass,'')='RM' " & _
                            "Order by id "
                End If

                mDT = mDB.GetSQLQuery(mSQL, Session("dbName"))
                ' The parent BOM ID is kept in the child grid's ToolTip, so it travels with that
                ' grid control.
                gridView.ToolTip = mTransNo
                gridView.DataSource = mDT
                gridView.DataBind()

                Dim mTotalBOM As Double = 0
                ' The footer subtotal is the sum of the six-decimal lineTotal strings returned by
                ' the query.
                For Each tRow In mDT.Rows
                    mTotalBOM += tRow("lineTotal")
                Next

                ' The footer is written only when rows exist. It uses cells 5 and 6, so it depends
                ' on the child grid's column layout.
                If mDT.Rows.Count > 0 Then
                    gridView.FooterRow.Cells(5).Text = " Subtotal:"
                    gridView.FooterRow.Cells(6).Text = FormatNumber(mTotalBOM, 6)
                    gridView.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If

                Dim gv As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)

                ' Each raw-material unit-price box follows btnApplyChanges.Enabled, so prices are
                ' editable only while the list is in edit mode.
                For Each gvrow As GridViewRow In gv.Rows
                    If gvrow.RowType = DataControlRowType.DataRow Then
                        Dim mRMUnitPrice As TextBox

                        mRMUnitPrice = gvrow.Cells(5).FindControl("txtRMUnitPrice")
                        mRMUnitPrice.Enabled = btnApplyChanges.Enabled


                    End If
                Next

            End If


        Else
            ' Closing only hides the panel; the child grid keeps whatever it was last bound with.
            row.FindControl("pnlRawmaterials").Visible = False
            obj_sender.CommandArgument = "Show"
            obj_sender.ImageUrl = "~/images/plus.png"
        End If
    End Sub


    ''' <summary>
    ''' True only when the trimmed class is "FG" and the ID is positive: ("FG ", 5) gives True,
    ''' while ("FG", 0) and ("RM", 5) give False.
    ''' </summary>
    Function IsFG(mBomClass As String, mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Sets every gvList row to editable or read-only. It sets Enabled on the fixed line controls
    ''' and on the custom-field controls, then sets the gvTextEdit or gvText CSS class. In edit mode
    ''' it also applies per-field exceptions and normalizes the numeric text.
    ''' </summary>
    Sub EnableDisableGvList(mEnable As Boolean)
        For Each row In gvList.Rows

            ' TryCast yields Nothing for a missing control, and the property writes below use
            ' every one of these directly, so each row template must contain all of them.
            Dim gvtxtDescription As TextBox = TryCast(row.Cells(0).FindControl("txtDescription"), TextBox)
            Dim gvtxtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim gvtxtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim gvlblBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
            Dim gvlblBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)

            Dim gvcboGvTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
            Dim gvcboGvWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
            Dim gvtxtDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)

            Dim gvtxtOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim gvtxtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim gvtxtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim gvtxtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim gvtxtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)

            Dim gvcboUOM As DropDownList = TryCast(row.Cells(0).FindControl("cboGvUom"), DropDownList)
            Dim gvtxtUOM As TextBox = TryCast(row.Cells(0).FindControl("txtUOM"), TextBox)
            Dim gvlblUOM As Label = TryCast(row.Cells(0).FindControl("lblUOM"), Label)
            Dim gvtxtItemsPerUnit As TextBox = TryCast(row.Cells(0).FindControl("txtItemsPerUnit"), TextBox)
            Dim gvcboVInc As DropDownList = TryCast(row.Cells(0).FindControl("cboVATInc"), DropDownList)
            Dim gvcboGvWtax As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWtax"), DropDownList)

            gvcboVInc.Enabled = mEnable
            gvcboGvWtax.Enabled = mEnable

            gvcboUOM.Enabled = mEnable
            gvtxtOcrCode.Enabled = mEnable
            gvtxtOcrCode2.Enabled = mEnable
            gvtxtOcrCode3.Enabled = mEnable
            gvtxtOcrCode4.Enabled = mEnable
            gvtxtOcrCode5.Enabled = mEnable
            gvtxtUOM.Enabled = mEnable

            gvtxtDescription.Enabled = mEnable
            gvtxtItemsPerUnit.Enabled = mEnable

            gvtxtUnitPrice.Enabled = mEnable
            gvtxtItemQty.Enabled = mEnable

            gvcboGvTaxCode.Enabled = mEnable
            gvcboGvWarehouse.Enabled = mEnable
            gvtxtDiscount.Enabled = mEnable

            Dim mTableName As New DataTable
            ' The custom line-field definitions are fetched once per grid row. validationType "N"
            ' maps to a TextBox txtU_<aliasID> and "V" maps to a DropDownList cboU_<aliasID>; any
            ' other type is left untouched.
            mTableName = CustomFields(g_TableNameLine)

            For Each eachrow In mTableName.Rows
                Select Case eachrow("validationType")
                    Case "N"
                        Dim txtU As TextBox
                        txtU = row.FindControl("txtU_" & eachrow("aliasID"))
                        txtU.Enabled = mEnable

                    Case "V"
                        Dim cboU As DropDownList
                        cboU = row.FindControl("cboU_" & eachrow("aliasID"))
                        cboU.Enabled = mEnable

                End Select
            Next

            If mEnable = True Then
                For Each eachrow In mTableName.Rows
                    Select Case eachrow("validationType")
                        Case "N"
                            Dim txtU As TextBox
                            txtU = row.FindControl("txtU_" & eachrow("aliasID"))
                            txtU.CssClass = "gvTextEdit"

                        Case "V"
                            Dim cboU As DropDownList
                            cboU = row.FindControl("cboU_" & eachrow("aliasID"))
                            cboU.CssClass = "gvTextEdit"

                    End Select
                Next

                If gvlblBomClass.Text = "FG" And gvlblBomID.Text > 0 Then
                    gvtxtUnitPrice.Enabled = mEnable
                Else
                    gvtxtUnitPrice.Enabled = mEnable
                End If

                ' Even in edit mode, the description is editable only for the Service document
                ' type, which overrides the blanket setting made earlier in the loop.
                If cboDocType.SelectedValue = "Service" Then
                    gvtxtDescription.Enabled = mEnable
                Else
                    gvtxtDescription.Enabled = False
                End If


                ' Items-per-unit is editable only when the row's UOM label reads "-1", which
                ' overrides the blanket setting made earlier in the loop.
                If Trim(gvlblUOM.Text) = "-1" Then
                    gvtxtItemsPerUnit.Enabled = True
                Else
                    gvtxtItemsPerUnit.Enabled = False
                End If

                ' Non-numeric text is set to 0 first so the CDbl calls below cannot fail on it.
                If Not IsNumeric(gvtxtUnitPrice.Text) Then gvtxtUnitPrice.Text = 0
                If Not IsNumeric(gvtxtItemsPerUnit.Text) Then gvtxtItemsPerUnit.Text = 0
                If Not IsNumeric(gvtxtItemQty.Text) Then gvtxtItemQty.Text = 0
                If Not IsNumeric(gvtxtDiscount.Text) Then gvtxtDiscount.Text = 0

                ' The pattern adds thousands separators, keeps at least one integer digit and
                ' shows up to six decimals with trailing zeros dropped: 1234.5 becomes "1,234.5"
                ' and 0.1234567 becomes "0.123457". The separators follow the current culture.
                gvtxtUnitPrice.Text = String.Format("{0:###,##0.######}", CDbl(gvtxtUnitPrice.Text))
                gvtxtItemsPerUnit.Text = String.Format("{0:###,##0.######}", CDbl(gvtxtItemsPerUnit.Text))
                gvtxtItemQty.Text = String.Format("{0:###,##0.######}", CDbl(gvtxtItemQty.Text))
                gvtxtDiscount.Text = String.Format("{0:###,##0.######}", CDbl(gvtxtDiscount.Text))


                gvtxtItemQty.CssClass = "gvTextEdit"
                gvcboVInc.CssClass = "gvTextEdit"
                gvtxtItemQty.CssClass = "gvTextEdit"
                gvcboGvTaxCode.CssClass = "gvTextEdit"
                gvcboGvWarehouse.CssClass = "gvTextEdit"
                gvtxtDiscount.CssClass = "gvTextEdit"
                gvcboUOM.CssClass = "gvTextEdit"
                gvtxtOcrCode.CssClass = "gvTextEdit"
                gvtxtOcrCode2.CssClass = "gvTextEdit"
                gvtxtOcrCode3.CssClass = "gvTextEdit"
                gvtxtOcrCode4.CssClass = "gvTextEdit"
                gvtxtOcrCode5.CssClass = "gvTextEdit"
                gvtxtUOM.CssClass = "gvTextEdit"
                gvtxtItemsPerUnit.CssClass = "gvTextEdit"
                gvtxtUnitPrice.CssClass = "gvTextEdit"
                gvtxtDescription.CssClass = "gvTextEdit"
                gvcboGvWtax.CssClass = "gvTextEdit"

            Else


                ' Leaving edit mode only restyles the controls; numeric text is not reformatted
                ' here.
                For Each eachrow In mTableName.Rows
                    Select Case eachrow("validationType")
                        Case "N"
                            Dim txtU As TextBox
                            txtU = row.FindControl("txtU_" & eachrow("aliasID"))
                            txtU.CssClass = "gvText"

                        Case "V"
                            Dim cboU As DropDownList
                            cboU = row.FindControl("cboU_" & eachrow("aliasID"))
                            cboU.CssClass = "gvText"

                    End Select
                Next

                gvtxtItemQty.CssClass = "gvText"
                gvcboVInc.CssClass = "gvText"
                gvtxtItemQty.CssClass = "gvText"
                gvcboGvTaxCode.CssClass = "gvText"
                gvcboGvWarehouse.CssClass = "gvText"
                gvtxtDiscount.CssClass = "gvText"
                gvcboUOM.CssClass = "gvText"
                gvtxtOcrCode.CssClass = "gvText"
                gvtxtOcrCode2.CssClass = "gvText"
                gvtxtOcrCode3.CssClass = "gvText"
                gvtxtOcrCode4.CssClass = "gvText"
                gvtxtOcrCode5.CssClass = "gvText"
                gvtxtUOM.CssClass = "gvText"
                gvtxtItemsPerUnit.CssClass = "gvText"
                gvtxtUnitPrice.CssClass = "gvText"
                gvtxtDescription.CssClass = "gvText"
                gvcboGvWtax.CssClass = "gvText"

            End If
        Next

        ' Column 15 is shown only while editing.
        gvList.Columns(15).Visible = mEnable

        ' The add-item controls are hidden or disabled in both modes whenever this routine runs.
        btnAddItem.Visible = False
        txtItemSerialNo.Enabled = False
        btnAddItemBySerial.Enabled = False

    End Sub
    ''' <summary>
    ''' Lists cost centers of the dimension in txtDimCode whose code starts with, or whose name
    ''' contains, the search text, ordered by name. An empty search lists the whole dimension.
    ''' txtRow is echoed back as iRow so a selection can be routed to the line that asked for it.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim mDT As New DataTable
        Dim mDB As New BasePage()
        Dim mSQL As String = ""

        ' Quotes are doubled everywhere. Backslashes are doubled in plain comparisons but
        ' quadrupled inside LIKE patterns, because the string literal and the pattern each consume
        ' one level of escaping.
        mSQL = "select prcCode as prcCode, " & _
                "       prcName, " & _
                "       dimcode,  " & _
                "       '" & txtRow.Text.Replace("\", "\\").Replace("'", "''") & "' as iRow  " & _
                "From costcenter  " & _
                "where (prcCode like '" & Trim(txtSearchDimension.Text).Replace("\", "\\\\").Replace("'", "''") & "%'   " & _
                " or prcName like '%" & Trim(txtSearchDimension.Text).Replace("\", "\\\\").Replace("'", "''") & "%')   " & _
                " and dimcode='" & txtDimCode.Text.Replace("\", "\\").Replace("'", "''") & "' " & _
                "Order by prcName "
        mDT = mDB.GetSQLQuery(mSQL, Session("dbName"))
        gvDimensionList.DataSource = mDT
        gvDimensionList.DataBind()

        gvDimensionList.Visible = True
        ' The popup is reopened client-side after the postback so the results can be seen.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)


    End Sub

    ''' <summary>
    ''' Adds every checked item in gvItemList, in grid order, through AddItem. It then clears the
    ''' search text, saves the session and reloads the page.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each row In gvItemList.Rows
            Dim mSelect As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            ' The cell text is HTML-decoded because rendered cell text is encoded, for example
            ' "A&amp;B" becomes "A&B".
            Dim mItemCode As String = HttpUtility.HtmlDecode(row.Cells(1).Text)
            If mSelect.Checked Then
                AddItem(mItemCode)
            End If
        Next

        txtSearchItem.Text = ""

        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub


End Class
