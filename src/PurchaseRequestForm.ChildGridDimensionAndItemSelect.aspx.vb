' Handles the purchase request's line grid on this page: switching it between read-only and edit
' mode, expanding a line to show its raw-material child grid, searching dimension codes, and
' adding items from a checklist or by barcode. Edit mode is held in btnApplyChanges.Enabled, which
' btnEditList_Click sets and Show_Hide_ChildGrid reads when it builds a child grid. Both
' item-adding handlers call AddItem, then SaveSession, then redirect to the same URL. The order
' matters because the redirect ends the request, so the session must already be saved.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class PurchaseRequestForm
    Inherits System.Web.UI.Page

#Region " Protected Sub "

    ''' <summary>
    ''' Enters edit mode. Child grids opened after this have editable raw-material prices because
    ''' they copy btnApplyChanges.Enabled.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        txtExchangeRate.Enabled = True
    End Sub

    ''' <summary>
    ''' Toggles a parent row's child panel. The ImageButton's CommandArgument is the toggle state:
    ''' "Show" means the panel is closed and should open.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast((TryCast(imgShowHide.NamingContainer, GridViewRow)), GridViewRow)
        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"
            ' The parent's data key is the BOM id that its raw-material lines carry in bomID. A
            ' key of "0" opens an empty panel and runs no query.
            Dim serialNo As String = gvList.DataKeys(row.RowIndex).Value.ToString()
            Dim gvRawmaterials As GridView = TryCast(TryCast(row.FindControl("gvRawmaterials"), GridView), GridView)
            Dim dt As New DataTable
            Dim bp As New BasePage
            Dim strSQL As String = ""

            If serialNo <> "0" Then
                ' With no transNo in the session the lines are still a draft. A draft has an empty
                ' transno and lnstatus, so the query narrows it to this branch and user. A saved
                ' request is matched by transno alone.
                If Session("transNo") = "" Then
                    strSQL = "select p.serNo, " & _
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
                        "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                        " else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                        "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty, " & _
                        "       p.lineCurrency, " & _
                        "       p.currencyCode, " & _
                        "       p.wrhse, " & _
                        "       p.lineID " & _
                        "From purchaseRequestl p Left Join Item I on p.itemcd = I.itmcode where p.transno='' " & _
                        "       and p.lnstatus='' " & _
                        "       and p.brcode='" & EscapeSqlValue(Session("brcode")) & "'" & _
                        "       and p.usercd='" & EscapeSqlValue(Session("usercd")) & "' " & _
                        "       and ifnull(p.bomID,'0') = '" & EscapeSqlValue(serialNo) & "' " & _
                        "       and ifnull(p.bomClass,'')='RM' " & _
                        "Order by lineID "
                Else
                    strSQL = "select p.serNo, " & _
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
                        "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " & _
                        " else p.lineTotalForeign end),0)),6) as lineTotal, " & _
                        "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty, " & _
                        "       p.lineCurrency, " & _
                        "       p.currencyCode, " & _
                        "       p.wrhse, " & _
                        "       p.lineID " & _
                        "From purchaseRequestl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & EscapeSqlValue(Session("transNo")) & "' " & _
                        "       and ifnull(p.bomID,'0') = '" & EscapeSqlValue(serialNo) & "' " & _
                        "       and ifnull(p.bomClass,'')='RM' " & _
                        "Order by lineID "
                End If


                dt = bp.GetSQLQuery(strSQL, Session("dbName"))

                ' Records on the child grid which parent key it was loaded for.
                gvRawmaterials.ToolTip = serialNo
                gvRawmaterials.DataSource = dt
                gvRawmaterials.DataBind()

                ' The footer subtotal is the sum of the shown line totals. For example, lines of
                ' 10.5 and 4.25 give 14.75, written as 14.750000. The footer is filled only when
                ' at least one row came back.
                Dim vSubTotal As Double = 0
                For Each drow In dt.Rows
                    vSubTotal += drow("lineTotal")
                Next

                If dt.Rows.Count > 0 Then
                    gvRawmaterials.FooterRow.Cells(5).Text = " Subtotal:"
                    gvRawmaterials.FooterRow.Cells(6).Text = FormatNumber(vSubTotal, 6)
                    gvRawmaterials.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If

                ' This finds the same child grid again through the row's first cell. Each
                ' raw-material price box follows the current edit mode: enabled after Edit is
                ' clicked, disabled otherwise.
                Dim rowgvRM As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)

                For Each gvRow As GridViewRow In rowgvRM.Rows
                    If gvRow.RowType = DataControlRowType.DataRow Then
                        Dim txtRMUnitPrice As TextBox = DirectCast(gvRow.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        txtRMUnitPrice.Enabled = btnApplyChanges.Enabled

                    End If
                Next


            End If


        Else
            ' Closing only hides the panel and resets the toggle. The child grid's data is left as
            ' it was.
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
        End If
    End Sub

    ''' <summary>
    ''' A line counts as a finished good only when the trimmed class is "FG" and the BOM id is above
    ''' zero. For example, ("FG ", 5) gives True, while ("FG", 0) and ("RM", 5) give False.
    ''' </summary>
    Function IsFG(ByVal mBomClass As String, ByVal mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Switches every gvList row between editable and read-only. Custom line fields are found by id
    ''' "txtU_" plus aliasID when validationType is "N", and "cboU_" plus aliasID when it is "V".
    ''' Other validation types are skipped.
    ''' </summary>
    Sub EnableDisableGvList(ByVal mEnable As Boolean)
        Dim dtCustomFields As New DataTable

        For Each grow In gvList.Rows
            ' The custom-field table is fetched again for each row, and the last fetch is reused
            ' by the loops below. With no rows in gvList it stays an empty table, so those loops
            ' do nothing.
            dtCustomFields = CustomFields(g_TableNameLine)

            For Each drow In dtCustomFields.Rows
                Dim validationType = drow("validationType")

                Select Case validationType
                    Case "N"
                        Dim txtU As TextBox
                        txtU = grow.FindControl("txtU_" & drow("aliasID"))
                        txtU.Enabled = mEnable
                    Case "V"
                        Dim cboU As DropDownList
                        cboU = grow.FindControl("cboU_" & drow("aliasID"))
                        cboU.Enabled = mEnable
                End Select
            Next
        Next

        If mEnable = True Then
            For Each grow In gvList.Rows
                Dim txtUnitPrice As TextBox = TryCast(grow.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim txtQty As TextBox = TryCast(grow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblBomClass As Label = TryCast(grow.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(grow.Cells(0).FindControl("lblBomID"), Label)
                Dim cboTaxCode As DropDownList = TryCast(grow.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim cboWarehouse As DropDownList = TryCast(grow.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim txtDiscount As TextBox = TryCast(grow.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim txtOcrCode As TextBox = TryCast(grow.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(grow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(grow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(grow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(grow.Cells(0).FindControl("txtOcrCode5"), TextBox)


                txtQty.Enabled = True
                cboTaxCode.Enabled = True
                cboWarehouse.Enabled = True
                txtDiscount.Enabled = True
                txtOcrCode.Enabled = True
                txtOcrCode2.Enabled = True
                txtOcrCode3.Enabled = True
                txtOcrCode4.Enabled = True
                txtOcrCode5.Enabled = True

                ' Applies the same rule as IsFG, but to label text. Finished-good lines with a
                ' positive BOM id keep their unit price locked even in edit mode.
                If lblBomClass.Text = "FG" And lblBomID.Text > 0 Then
                    txtUnitPrice.Enabled = False
                Else
                    txtUnitPrice.Enabled = True
                End If

                For Each drow In dtCustomFields.Rows
                    Select Case drow("validationType")
                        Case "N"
                            Dim txtU As TextBox
                            txtU = grow.FindControl("txtU_" & drow("aliasID"))
                            ' "gvTextEdit" styles custom fields as editable, and "gvText" styles
                            ' them as read-only.
                            txtU.CssClass = "gvTextEdit"
                        Case "V"
                            Dim cboU As DropDownList
                            cboU = grow.FindControl("cboU_" & drow("aliasID"))
                            cboU.CssClass = "gvTextEdit"
                    End Select

                Next

            Next


            ' Column 13 is shown only while editing.
            gvList.Columns(13).Visible = True
        Else
            For Each grow In gvList.Rows
                Dim txtUnitPrice As TextBox = TryCast(grow.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim txtQty As TextBox = TryCast(grow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim cboTaxCode As DropDownList = TryCast(grow.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim cboWarehouse As DropDownList = TryCast(grow.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim txtDiscount As TextBox = TryCast(grow.Cells(0).FindControl("txtDiscount"), TextBox)
                Dim txtOcrCode As TextBox = TryCast(grow.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(grow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(grow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(grow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(grow.Cells(0).FindControl("txtOcrCode5"), TextBox)

                txtQty.Enabled = False
                txtUnitPrice.Enabled = False
                cboTaxCode.Enabled = False
                cboWarehouse.Enabled = False
                txtDiscount.Enabled = False
                txtOcrCode.Enabled = False
                txtOcrCode2.Enabled = False
                txtOcrCode3.Enabled = False
                txtOcrCode4.Enabled = False
                txtOcrCode5.Enabled = False

                For Each drow In dtCustomFields.Rows
                    Select Case drow("validationType")
                        Case "N"
                            Dim txtU As TextBox
                            txtU = grow.FindControl("txtU_" & drow("aliasID"))
                            txtU.CssClass = "gvText"
                        Case "V"
                            Dim cboU As DropDownList
                            cboU = grow.FindControl("cboU_" & drow("aliasID"))
                            cboU.CssClass = "gvText"
                    End Select
                Next

            Next

            gvList.Columns(13).Visible = False

        End If

        ' The add-item button follows the mode. Barcode entry and its button are disabled in both
        ' modes.
        btnAddItem.Visible = mEnable
        txtItemSerialNo.Enabled = False
        btnAddItemBySerial.Enabled = False

    End Sub

    ''' <summary>
    ''' Lists cost-center codes of the dimension held in txtDimCode. It matches a code that starts
    ''' with the search text or a name that contains it. Backslashes are doubled before escaping so
    ''' they match literally inside LIKE.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSearch As String = ""

        strSearch = "select prcCode as prcCode, " & _
                    "       prcName, " & _
                    "       dimcode,  " & _
                    "       '" & EscapeSqlValue(txtRow.Text) & "' as iRow " & _
                    " From costcenter " & _
                    " where (prcCode like '" & EscapeSqlValue(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' " & _
                    "   or prcName like '%" & EscapeSqlValue(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%') " & _
                    "   and dimcode='" & EscapeSqlValue(txtDimCode.Text) & "' " & _
                    "Order by prcName "

        dt = bp.GetSQLQuery(strSearch, Session("dbName"))

        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()

        gvDimensionList.Visible = True

        ' The postback closes the client-side popup, so it is reopened here to show the results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)

    End Sub

    ''' <summary>
    ''' Adds each checked item with quantity 1, no price or discount, and the warehouse selected in
    ''' cboWarehouse.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        Dim chkRow As CheckBox
        Dim strItemCode As String

        For Each row In gvItemList.Rows
            chkRow = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            ' Bound cell text is HTML-encoded, so it is decoded to get back the raw item code.
            strItemCode = System.Web.HttpUtility.HtmlDecode(row.Cells(1).Text)

            If chkRow.Checked = True Then
                AddItem(strItemCode, 1, "", 0, 0, cboWarehouse.SelectedValue, "", 0)
            End If
        Next

        txtSearchItem.Text = ""

        SaveSession()

        ' Redirecting to the same URL reloads the page with a GET request, so refreshing does not
        ' post the selection again.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim strSQL As String = ""
        Dim bp As New BasePage
        Dim dt As New DataTable

        ' Looks up an active sales item by barcode. When several match, the earliest added is
        ' used.
        strSQL = "Select itmcode From Item " & _
                 "where barcode = '" & EscapeSqlValue(Trim(txtItemSerialNo.Text)) & "'  " & _
                 " and isactive =1   " & _
                 " and salesItem = 1" & _
                 " Order by dtadded Limit 1"

        dt = bp.GetSQLQuery(strSQL, Session("dbName"))

        ' Exit For keeps the add to at most one item. With no match nothing is added, but the
        ' session is still saved and the page reloads.
        For Each drow In dt.Rows
            AddItem(drow("itmcode"), 1, "", 0, 0, cboWarehouse.SelectedValue, "", 0)
            Exit For
        Next

        txtSearchItem.Text = ""

        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

#End Region

#If False Then ' a second copy of this member; the build keeps the fuller one
    ''' <summary>
    ''' Returns an empty string for Nothing. Otherwise it doubles every backslash and then every
    ''' single quote.
    ''' </summary>
    Private Function EscapeSqlValue(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function
#End If

End Class
