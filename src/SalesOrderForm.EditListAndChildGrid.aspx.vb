' Handles the sales order line grid's edit mode and the lookups it uses. btnEditList_Click
' switches the grid into editing through EnableDisableGvList, which toggles each row's inputs,
' their CSS classes and the user-defined field controls. Show_Hide_ChildGrid expands a line into a
' nested grid of its 'RM' BOM lines, read from SalesOrderl either by draft owner or by transaction
' number. That method copies the edit state from btnApplyChanges.Enabled into the nested grid's
' price boxes. The dimension and warranty search buttons query MySQL through BasePage.GetSQLQuery
' with the session database, bind a popup grid and reopen the popup with a client script.
Imports System.Data
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Partial Class SalesOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Entering edit mode also enables btnApplyChanges, and Show_Hide_ChildGrid later reads
    ''' btnApplyChanges.Enabled to decide whether child price boxes are editable, so both must
    ''' change together.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click

        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
    End Sub


    ''' <summary>
    ''' Toggle handler for each line's expand image. CommandArgument holds the next action: "Show"
    ''' opens the panel and flips the argument to "Hide", and any other value closes the panel and
    ''' resets it. The BOM lines are queried again on every expand rather than kept from an earlier
    ''' one.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(ByVal sender As Object, ByVal e As EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)
        If imgShowHide.CommandArgument = "Show" Then

            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"

            ' The parent row's data key is its BOM ID. For "0" the query is skipped, and the panel
            ' is still shown but left empty.
            Dim mBomID As String = gvList.DataKeys(row.RowIndex).Value.ToString()

            Dim gvRawmaterials As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
            Dim dt As New DataTable()

            Dim obj As New BasePage
            Dim mSQL As String = ""

            Dim mTotal As Double = 0


            If mBomID <> "0" Then
                ' An empty transaction number means a new, unsaved order whose lines are drafts
                ' with blank transno and lnstatus. Those drafts are narrowed to the session's
                ' branch and user so that other users' drafts stay out.
                If Trim(txtTransNo.Text) = "" Then  'Add
                    'Generate BOM dt

                    mSQL = "select p.serNo,
                                    p.itemcd,
                                    p.itemnm,
                                    p.qty,
                                    p.qty as openQty,
                                    ifnull(p.UoMCode,'') as UoMCode,
                                    format(ifnull(p.exchangeRate,0),2) as exchangeRate,
                                    format(ifnull(p.unitPrice,0),2) as uprice,
                                    ifnull(p.bomID,'0') as bomID,
                                    ifnull(p.bomClass,'') as bomClass,
                                    p.discount,
                                    p.discountamount,
                                    p.inventoryUoM,
                                    p.ItemsPerUnit,
                                    p.taxCode,
                                    p.taxAmount,
                                    format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,
                                    ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty,
                                    p.lineCurrency,
                                    p.currencyCode,
                                    p.wrhse,
                                    p.solid From SalesOrderl p Left Join Item I on p.itemcd = I.itmcode where p.transno=''
                                       and p.lnstatus=''
                                       and p.brcode='" & Session("brcode") & "' 
                                       and p.usercd='" & Session("usercd") & "' 
                                       and ifnull(p.bomID,'0') = '" & mBomID & "' 
                                       and ifnull(p.bomClass,'')='RM' "

                    mSQL = mSQL & "Order by solid "

                Else
                    ' For a saved order, lines are found by transaction number alone. Both queries
                    ' take only 'RM' lines of this BOM and use the local total when lineCurrency
                    ' is 'PHP', otherwise the foreign total. Each row also gets its per-BOM
                    ' quantity from bomrawmaterials, or 0 when none is found.
                    mSQL = "select p.serNo,
                                   p.itemcd,
                                   p.itemnm,
                                   p.qty,
                                   p.qty as openQty,
                                   ifnull(p.UoMCode,'') as UoMCode,
                                   format(ifnull(p.exchangeRate,0),2) as exchangeRate,
                                   format(ifnull(p.unitPrice,0),2) as uprice,
                                   ifnull(p.bomID,'0') as bomID,
                                   ifnull(p.bomClass,'') as bomClass,
                                   p.discount,
                                   p.inventoryUoM,
                                   p.ItemsPerUnit,
                                   p.taxCode,
                                   p.taxAmount,
                                   format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal,
                                   ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty,
                                   p.lineCurrency,
                                   p.currencyCode,
                                   p.wrhse,
                                   p.solid From SalesOrderl p Left Join Item I on p.itemcd = I.itmcode where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'
                                       and ifnull(p.bomID,'0') = '" & mBomID & "' 
                                       and ifnull(p.bomClass,'')='RM' Order by solid "
                End If

                dt = obj.GetSQLQuery(mSQL, Session("dbName"))

                gvRawmaterials.ToolTip = mBomID

                gvRawmaterials.DataSource = dt
                gvRawmaterials.DataBind()

                ' lineTotal comes back as text already rounded to two places by MySQL format(),
                ' and it is converted to Double on each addition.
                For Each rm In dt.Rows
                    mTotal = mTotal + rm("lineTotal")
                Next

                ' The footer is written only when rows exist. The subtotal is shown with six
                ' decimals, so a sum of 12.5 displays as "12.500000".
                If dt.Rows.Count > 0 Then
                    'Compute for total
                    gvRawmaterials.FooterRow.Cells(5).Text = " Subtotal:"
                    gvRawmaterials.FooterRow.Cells(6).Text = FormatNumber(mTotal, 6)
                    gvRawmaterials.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If


                ' The child grid is found again through the first cell. Its price boxes follow
                ' btnApplyChanges.Enabled, so a line expanded in edit mode gets editable prices
                ' and otherwise read-only ones.
                Dim scope As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)

                For Each grow As GridViewRow In scope.Rows
                    If grow.RowType = DataControlRowType.DataRow Then
                        Dim txt As TextBox = DirectCast(grow.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        txt.Enabled = btnApplyChanges.Enabled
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
    ''' True only for a class of "FG", ignoring surrounding spaces, with a positive BOM ID. For
    ''' example, (" FG", 4) gives True, while ("FG", 0) and ("RM", 4) give False.
    ''' </summary>
    Function IsFG(mBomClass As String, mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Switches every gvList row between editable and read-only. Each control's Enabled is set
    ''' first, then the custom fields'. Only when enabling, a few cases are then overridden, numbers
    ''' are normalised and the gvTextEdit class is applied; disabling applies gvText instead. Every
    ''' row must contain each named control, because the lookups are used without a null check.
    ''' </summary>
    Sub EnableDisableGvList(mEnable As Boolean)

        For Each dr As Object In gvList.Rows

            Dim txtUnitPrice As TextBox = TryCast(dr.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim txtQty As TextBox = TryCast(dr.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim lblBomClass As Label = TryCast(dr.Cells(0).FindControl("lblBomClass"), Label)
            Dim lblBomID As Label = TryCast(dr.Cells(0).FindControl("lblBomID"), Label)
            Dim cboTaxCode As DropDownList = TryCast(dr.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
            Dim cboUom As DropDownList = TryCast(dr.Cells(0).FindControl("cboGvUom"), DropDownList)
            Dim cboWarehouse As DropDownList = TryCast(dr.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
            Dim txtDiscount As TextBox = TryCast(dr.Cells(0).FindControl("txtDiscount"), TextBox)
            Dim txtDiscountAmount As TextBox = TryCast(dr.Cells(0).FindControl("txtDiscountAmount"), TextBox)
            Dim txtWarranty As TextBox = TryCast(dr.Cells(0).FindControl("txtWarranty"), TextBox)

            Dim txtOcrCode As TextBox = TryCast(dr.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim txtOcrCode2 As TextBox = TryCast(dr.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim txtOcrCode3 As TextBox = TryCast(dr.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim txtOcrCode4 As TextBox = TryCast(dr.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim txtOcrCode5 As TextBox = TryCast(dr.Cells(0).FindControl("txtOcrCode5"), TextBox)
            Dim txtDescription As TextBox = TryCast(dr.Cells(0).FindControl("txtDescription"), TextBox)
            Dim lblDescription As Label = TryCast(dr.Cells(0).FindControl("lblDescription"), Label)

            Dim txtUom As TextBox = TryCast(dr.Cells(0).FindControl("txtUOM"), TextBox)
            Dim lblUom As Label = TryCast(dr.Cells(0).FindControl("lblUOM"), Label)
            Dim txtItemsPerUnit As TextBox = TryCast(dr.Cells(0).FindControl("txtItemsPerUnit"), TextBox)
            Dim CboVATInc As DropDownList = TryCast(dr.Cells(0).FindControl("cboVATInc"), DropDownList)
            CboVATInc.Enabled = mEnable

            txtQty.Enabled = mEnable
            cboTaxCode.Enabled = mEnable
            cboWarehouse.Enabled = mEnable
            txtDiscount.Enabled = mEnable
            txtDiscountAmount.Enabled = mEnable
            cboUom.Enabled = mEnable
            txtDescription.Enabled = mEnable
            txtOcrCode.Enabled = mEnable
            txtOcrCode2.Enabled = mEnable
            txtOcrCode3.Enabled = mEnable
            txtOcrCode4.Enabled = mEnable
            txtOcrCode5.Enabled = mEnable
            txtUom.Enabled = mEnable
            txtItemsPerUnit.Enabled = mEnable
            txtWarranty.Enabled = mEnable


            'UDF in AR
            Dim dtUDF As New DataTable
            ' Custom field definitions for the line table are read once per row. Validation type
            ' "N" maps to a txtU_ textbox and "V" to a cboU_ dropdown named by aliasID; other
            ' types are left alone.
            dtUDF = CustomFields(g_TableNameLine)
            For Each dr1 As Object In dtUDF.Rows
                Select Case dr1("validationType")
                    Case "N"
                        Dim U_Field As TextBox = DirectCast(dr.FindControl("txtU_" & dr1("aliasID")), TextBox)
                        U_Field.Enabled = mEnable
                    Case "V"
                        Dim U_Field As DropDownList = DirectCast(dr.FindControl("cboU_" & dr1("aliasID")), DropDownList)
                        U_Field.Enabled = mEnable
                End Select

            Next

            'Editable Fields
            txtUnitPrice.Enabled = mEnable

            ' These overrides come after the blanket assignment so that they take effect. Items
            ' per unit is editable only when lblUOM holds "-1", and the description only for the
            ' "Service" document type.
            If mEnable = True Then
                'UOM Enable if its convertable

                If Trim(lblUom.Text) = "-1" Then  'itemsPerUom
                    txtItemsPerUnit.Enabled = True
                Else
                    txtItemsPerUnit.Enabled = False
                End If

                If cboDocType.SelectedValue = "Service" Then
                    txtDescription.Enabled = mEnable
                Else
                    txtDescription.Enabled = False
                End If

                ' Blank or non-numeric entries become 0 before the reformat below, since CDbl
                ' would throw on them.
                If IsNumeric(txtUnitPrice.Text) = False Then
                    txtUnitPrice.Text = 0
                End If

                If IsNumeric(txtItemsPerUnit.Text) = False Then
                    txtItemsPerUnit.Text = 0
                End If

                If IsNumeric(txtQty.Text) = False Then
                    txtQty.Text = 0
                End If

                If IsNumeric(txtDiscount.Text) = False Then
                    txtDiscount.Text = 0
                End If

                If IsNumeric(txtDiscountAmount.Text) = False Then
                    txtDiscountAmount.Text = 0
                End If

                ' Up to six decimals with thousands grouping and no trailing zeros, so 1234.5
                ' shows as "1,234.5" and 0 shows as "0".
                txtUnitPrice.Text = String.Format("{0:###,##0.######}", CDbl(txtUnitPrice.Text))
                txtItemsPerUnit.Text = String.Format("{0:###,##0.######}", CDbl(txtItemsPerUnit.Text))
                txtQty.Text = String.Format("{0:###,##0.######}", CDbl(txtQty.Text))
                txtDiscount.Text = String.Format("{0:###,##0.######}", CDbl(txtDiscount.Text))
                txtDiscountAmount.Text = String.Format("{0:###,##0.######}", CDbl(txtDiscountAmount.Text))


                txtQty.CssClass = "gvTextEdit"
                CboVATInc.CssClass = "gvTextEdit"
                txtQty.CssClass = "gvTextEdit"
                cboTaxCode.CssClass = "gvTextEdit"
                cboWarehouse.CssClass = "gvTextEdit"
                txtDiscount.CssClass = "gvTextEdit"
                txtDiscountAmount.CssClass = "gvTextEdit"
                cboUom.CssClass = "gvTextEdit"
                txtOcrCode.CssClass = "gvTextEdit"
                txtOcrCode2.CssClass = "gvTextEdit"
                txtOcrCode3.CssClass = "gvTextEdit"
                txtOcrCode4.CssClass = "gvTextEdit"
                txtOcrCode5.CssClass = "gvTextEdit"
                txtUom.CssClass = "gvTextEdit"
                txtItemsPerUnit.CssClass = "gvTextEdit"
                txtUnitPrice.CssClass = "gvTextEdit"
                txtWarranty.CssClass = "gvTextEdit"


                For Each dr1 As Object In dtUDF.Rows
                    Select Case dr1("validationType")
                        Case "N"
                            Dim U_Field As TextBox = DirectCast(dr.FindControl("txtU_" & dr1("aliasID")), TextBox)
                            U_Field.CssClass = "gvTextEdit"
                        Case "V"
                            Dim U_Field As DropDownList = DirectCast(dr.FindControl("cboU_" & dr1("aliasID")), DropDownList)
                            U_Field.CssClass = "gvTextEdit"
                    End Select
                Next

            Else

                ' Read-only styling covers the same controls as the editable list above, so the
                ' two lists must be kept in step when a column is added.
                txtQty.CssClass = "gvText"
                CboVATInc.CssClass = "gvText"
                txtQty.CssClass = "gvText"
                cboTaxCode.CssClass = "gvText"
                cboWarehouse.CssClass = "gvText"
                txtDiscount.CssClass = "gvText"
                txtDiscountAmount.CssClass = "gvText"
                cboUom.CssClass = "gvText"
                txtOcrCode.CssClass = "gvText"
                txtOcrCode2.CssClass = "gvText"
                txtOcrCode3.CssClass = "gvText"
                txtOcrCode4.CssClass = "gvText"
                txtOcrCode5.CssClass = "gvText"
                txtUom.CssClass = "gvText"
                txtItemsPerUnit.CssClass = "gvText"
                txtUnitPrice.CssClass = "gvText"
                txtWarranty.CssClass = "gvText"

                For Each dr1 As Object In dtUDF.Rows
                    Select Case dr1("validationType")
                        Case "N"
                            Dim U_Field As TextBox = DirectCast(dr.FindControl("txtU_" & dr1("aliasID")), TextBox)
                            U_Field.Cssclass = "gvText"
                        Case "V"
                            Dim U_Field As DropDownList = DirectCast(dr.FindControl("cboU_" & dr1("aliasID")), DropDownList)
                            U_Field.Cssclass = "gvText"
                    End Select
                Next

            End If

        Next

        ' Grid-level controls follow the same flag: the column at index 16, the add-item button
        ' and the serial-number entry appear or are enabled only in edit mode.
        gvList.Columns(16).Visible = mEnable
        btnAddItem.Visible = mEnable

        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable

    End Sub



    ''' <summary>
    ''' Cost centre lookup for the dimension named in txtDimCode, where the code matches as a prefix
    ''' and the name matches anywhere. Backslashes are doubled before escaping because MySQL LIKE
    ''' treats backslash as its escape character, so a typed "\" must reach the pattern as "\\" to
    ''' match literally.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click

        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim mSQL As String = ""

        ' txtRow is echoed back as iRow in every result row, so a chosen entry carries the number
        ' of the grid row it belongs to.
        mSQL = "select prcCode as prcCode,
                       prcName,
                       dimcode, 
                       '" & MySqlHelper.EscapeString(txtRow.Text) & "' as iRow  From costcenter 
                where (prcCode like '" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' 
                   or prcName like '%" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%') 
                   and dimcode='" & MySqlHelper.EscapeString(txtDimCode.Text) & "' Order by prcName "

        dt = obj.GetSQLQuery(mSQL, Session("dbName"))


        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ' After the postback the popup has to be reopened by client script. Both searches register
        ' their script under the same key, "Popup".
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchDimension();", True)

    End Sub

    ''' <summary>
    ''' Warranty template lookup by name prefix, using the same backslash handling as the dimension
    ''' search. The bound grid is then shown through ShowSearchWarranty.
    ''' </summary>
    Protected Sub btnSearchWarranty_Click(sender As Object, e As EventArgs) Handles btnSearchWarranty.Click

        Dim dt As New DataTable
        Dim obj As New BasePage
        Dim mSQL As String = ""

        mSQL = "select  TmpltName from contracttemplate where  TmpltName  like '" & MySqlHelper.EscapeString(Trim(txtSearchWarranty.Text).Replace("\", "\\")) & "%' "
        dt = obj.GetSQLQuery(mSQL, Session("dbName"))


        gvWarranty.DataSource = dt
        gvWarranty.DataBind()
        gvWarranty.Visible = True
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchWarranty();", True)
    End Sub


End Class
