' Supports line-item editing on the AP credit memo page: it switches grid rows between read-only
' and editable, expands finished-good rows to list their raw-material lines, runs the cost-center
' (dimension) search popup and adds items picked from the item list. btnEditList_Click starts edit
' mode through EnableDisableGvList and enables btnApplyChanges. Show_Hide_ChildGrid later reads
' btnApplyChanges.Enabled as its edit-mode flag. SQL text is built by concatenation, with values
' passed through EscapeSqlLiteral, and run by BasePage.GetSQLQuery against the database named in
' Session("dbName"). Session("transNo") decides whether draft lines (empty transno, scoped by
' branch and user) or the lines of a saved transaction are read.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Partial Class APCreditMemoForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Search boxes and result grids for the item and dimension popups, filled by
    ''' btnSearchDimension_Click and read by btnSelect_Click.
    ''' </summary>
    Protected WithEvents txtSearchItem As System.Web.UI.WebControls.TextBox
    Protected WithEvents gvItemList As System.Web.UI.WebControls.GridView
    Protected WithEvents txtSearchDimension As System.Web.UI.WebControls.TextBox
    Protected WithEvents gvDimensionList As System.Web.UI.WebControls.GridView


    ''' <summary>
    ''' Enters edit mode. Setting btnApplyChanges.Enabled matters beyond this button, because
    ''' Show_Hide_ChildGrid copies that value onto the raw-material unit price boxes when a child
    ''' grid is opened.
    ''' </summary>
    Protected Sub btnEditList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        txtExchangeRate.Enabled = True
    End Sub

    ''' <summary>
    ''' Doubles each backslash and each single quote so a value can sit inside a quoted SQL string
    ''' literal, e.g. O'Neil\A becomes O''Neil\\A. Nothing yields an empty string, so the literal
    ''' becomes ''.
    ''' </summary>
    Private Function EscapeSqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Toggles a parent row's raw-material panel. The button's CommandArgument holds the next
    ''' action ("Show" or "Hide") and is flipped on each click along with the plus/minus image, so
    ''' the state lives in the button itself across postbacks.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(sender As Object, e As EventArgs)

        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)

        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"
            'bind child grid

            Dim mLineId As String = gvList.DataKeys(row.RowIndex).Value.ToString()
            ' The parent row's DataKey is used as the BOM ID. The child lines are apcreditmemol
            ' rows whose bomID equals that key and whose bomClass is 'RM'.
            Dim gvRawmaterials As GridView = (TryCast(row.FindControl("gvRawmaterials"), GridView))
            Dim dtRMList As New DataTable
            Dim dbConnection As New BasePage
            Dim sql As String = ""

            ' A key of "0" means the row has no BOM. The panel is still made visible, but nothing
            ' is queried or bound.
            If mLineId <> "0" Then
                ' With no transaction number, the memo is still a draft. Its lines have an empty
                ' transno and lnstatus and are scoped to the current branch and user. Otherwise,
                ' only lines carrying the saved transno are read.
                If Session("transNo") = "" Then
                    ' lineTotal takes lineTotalLocal when lineCurrency is 'PHP' and
                    ' lineTotalForeign otherwise, defaulting to 0. bomQty is the raw material's
                    ' quantity in bomrawmaterials for this BOM, or 0 when no such entry exists.
                    sql = "select p.serNo, " & _
                           "       p.itemcd, " & _
                           "       p.itemnm, " & _
                           "       p.qty, " & _
                           "       p.qty as openQty, " & _
                           "       ifnull(p.UoMCode,'') as UoMCode, " & _
                           "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                           "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                           "       ifnull(p.bomID,'0') as bomID, " & _
                           "       ifnull(p.bomClass,'') as bomClass, " & _
                           "       p.discount, " & _
                           "       p.inventoryUoM, " & _
                           "       p.ItemsPerUnit, " & _
                           "       p.taxCode, " & _
                           "       p.taxAmount, " & _
                           "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                           "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty, " & _
                           "       p.lineCurrency, " & _
                           "       p.currencyCode, " & _
                           "       p.wrhse, " & _
                           "       p.ID as id"

                    sql = sql & " From apcreditmemol p"
                    sql = sql & " Left Join Item I on p.itemcd = I.itmcode "

                    sql = sql & "where p.transno='' "
                    sql = sql & "       and p.lnstatus='' "
                    sql = sql & "       and p.brcode='" & EscapeSqlLiteral(Session("brcode")) & "'"
                    sql = sql & "       and p.usercd='" & EscapeSqlLiteral(Session("usercd")) & "' "
                    sql = sql & "       and ifnull(p.bomID,'0') = '" & EscapeSqlLiteral(mLineId) & "' "
                    sql = sql & "       and ifnull(p.bomClass,'')='RM' "
                    sql = sql & "Order by id "

                Else
                    ' Same column list as the draft query, so both branches bind to the same child
                    ' grid layout.
                    sql = "select p.serNo, " & _
                           "       p.itemcd, " & _
                           "       p.itemnm, " & _
                           "       p.qty, " & _
                           "       p.qty as openQty, " & _
                           "       ifnull(p.UoMCode,'') as UoMCode, " & _
                           "       format(ifnull(p.exchangeRate,0),2) as exchangeRate, " & _
                           "       format(ifnull(p.unitPrice,0),2) as uprice, " & _
                           "       ifnull(p.bomID,'0') as bomID, " & _
                           "       ifnull(p.bomClass,'') as bomClass, " & _
                           "       p.discount, " & _
                           "       p.inventoryUoM, " & _
                           "       p.ItemsPerUnit, " & _
                           "       p.taxCode, " & _
                           "       p.taxAmount, " & _
                           "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal  else p.lineTotalForeign end),0)),2) as lineTotal, " & _
                           "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty, " & _
                           "       p.lineCurrency, " & _
                           "       p.currencyCode, " & _
                           "       p.wrhse, " & _
                           "       p.ID as id"

                    sql = sql & " From apcreditmemol p"
                    sql = sql & " Left Join Item I on p.itemcd = I.itmcode "

                    sql = sql & "where p.transno='" & EscapeSqlLiteral(Session("transNo")) & "' "
                    sql = sql & "       and ifnull(p.bomID,'0') = '" & EscapeSqlLiteral(mLineId) & "' "
                    sql = sql & "       and ifnull(p.bomClass,'')='RM' "
                    sql = sql & "Order by id "
                End If

                dtRMList = dbConnection.GetSQLQuery(sql, Session("dbName"))

                ' The BOM ID is kept in the child grid's ToolTip so later code working from the
                ' child grid alone can tell which parent it belongs to.
                gvRawmaterials.ToolTip = mLineId
                gvRawmaterials.DataSource = dtRMList
                gvRawmaterials.DataBind()

                ' Sums the already formatted lineTotal strings, which rely on implicit conversion
                ' to Double, for the footer subtotal.
                Dim lineTotal As Double = 0
                For Each dr In dtRMList.Rows
                    lineTotal += dr("lineTotal")
                Next
                ' The footer is filled only when rows came back. Cell 5 holds the label and cell 6
                ' holds the sum shown with six decimals, e.g. 12.5 + 7.25 gives 19.750000.
                If dtRMList.Rows.Count > 0 Then
                    gvRawmaterials.FooterRow.Cells(5).Text = " Subtotal:"
                    gvRawmaterials.FooterRow.Cells(6).Text = FormatNumber(lineTotal, 6)
                    gvRawmaterials.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If

                ' After binding, each raw-material unit price box follows edit mode, so opening a
                ' child grid while editing allows its prices to be changed.
                Dim gvRMList As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)
                For Each grow As GridViewRow In gvRMList.Rows
                    If grow.RowType = DataControlRowType.DataRow Then
                        Dim RMUnitPrice As TextBox = grow.Cells(5).FindControl("txtRMUnitPrice")
                        RMUnitPrice.Enabled = btnApplyChanges.Enabled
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
    ''' True only when the trimmed class is "FG" and the ID is positive, e.g. (" FG ", 3) gives
    ''' True, while ("FG", 0) and ("RM", 3) give False.
    ''' </summary>
    Public Function IsFG(ByVal mBomClass As String, ByVal mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets every editable control in each gvList row, plus the user-defined field controls, to the
    ''' given state and restyles them. It is called with True from btnEditList_Click.
    ''' </summary>
    Public Sub EnableDisableGvList(ByVal mEnable As Boolean)

        For Each row In gvList.Rows
            Dim txtDescription As TextBox = row.Cells(0).FindControl("txtDescription")
            Dim txtUnitPrice As TextBox = row.Cells(0).FindControl("txtUnitPrice")
            Dim txtQty As TextBox = row.Cells(0).FindControl("txtItemQty")
            Dim lblBomClass As Label = row.Cells(0).FindControl("lblBomClass")
            Dim lblBomID As Label = row.Cells(0).FindControl("lblBomID")
            Dim cboGvTaxCode As DropDownList = row.Cells(0).FindControl("cboGvTaxCode")
            Dim cboGvWarehouse As DropDownList = row.Cells(0).FindControl("cboGvWarehouse")
            Dim txtDiscount As TextBox = row.Cells(0).FindControl("txtDiscount")
            Dim txtOcrCode As TextBox = row.Cells(0).FindControl("txtOcrCode")
            Dim txtOcrCode2 As TextBox = row.Cells(0).FindControl("txtOcrCode2")
            Dim txtOcrCode3 As TextBox = row.Cells(0).FindControl("txtOcrCode3")
            Dim txtOcrCode4 As TextBox = row.Cells(0).FindControl("txtOcrCode4")
            Dim txtOcrCode5 As TextBox = row.Cells(0).FindControl("txtOcrCode5")
            Dim cboGvUom As DropDownList = row.Cells(0).FindControl("cboGvUom")
            Dim txtUOM As TextBox = row.Cells(0).FindControl("txtUOM")
            Dim lblUOM As Label = row.Cells(0).FindControl("lblUOM")
            Dim txtItemsPerUnit As TextBox = row.Cells(0).FindControl("txtItemsPerUnit")
            Dim cboVatInc As DropDownList = row.Cells(0).FindControl("cboVATInc")
            Dim cboARWTax As DropDownList = row.Cells(0).FindControl("cboGvWtax")

            cboVatInc.Enabled = mEnable
            cboARWTax.Enabled = mEnable
            cboGvUom.Enabled = mEnable
            txtOcrCode.Enabled = mEnable
            txtOcrCode2.Enabled = mEnable
            txtOcrCode3.Enabled = mEnable
            txtOcrCode4.Enabled = mEnable
            txtOcrCode5.Enabled = mEnable
            txtUOM.Enabled = mEnable
            txtDescription.Enabled = mEnable
            txtItemsPerUnit.Enabled = mEnable
            txtUnitPrice.Enabled = mEnable
            txtQty.Enabled = mEnable
            cboGvTaxCode.Enabled = mEnable
            cboGvWarehouse.Enabled = mEnable
            txtDiscount.Enabled = mEnable

            ' User-defined line fields come from CustomFields for the line table. Type "N" maps to
            ' a TextBox named txtU_<aliasID> and type "V" maps to a DropDownList named
            ' cboU_<aliasID>. Other types are left untouched. The table is fetched again for every
            ' row.
            Dim dtUDF As New DataTable
            dtUDF = CustomFields(g_TableNameLine)

            For Each rw In dtUDF.Rows
                Select Case rw("validationType")
                    Case "N"
                        Dim txt As TextBox = row.FindControl("txtU_" & rw("aliasID"))
                        txt.Enabled = mEnable
                    Case "V"
                        Dim ddl As DropDownList = row.FindControl("cboU_" & rw("aliasID"))
                        ddl.Enabled = mEnable
                End Select
            Next

            If mEnable Then
                If lblBomClass.Text = "FG" And lblBomID.Text > 0 Then
                    txtUnitPrice.Enabled = mEnable
                Else
                    txtUnitPrice.Enabled = mEnable
                End If

                ' When enabling, the blanket setting above is narrowed. The description stays
                ' editable only for "Service" documents.
                If cboDocType.SelectedValue = "Service" Then
                    txtDescription.Enabled = mEnable
                Else
                    txtDescription.Enabled = False
                End If

                ' Items per unit can be typed only when the row's UoM label is "-1". Otherwise it
                ' stays locked even in edit mode.
                If Trim(lblUOM.Text) = "-1" Then
                    txtItemsPerUnit.Enabled = True
                Else
                    txtItemsPerUnit.Enabled = False
                End If

                ' Non-numeric text is reset to 0 so CDbl below cannot fail.
                If Not IsNumeric(txtUnitPrice.Text) Then txtUnitPrice.Text = 0
                If Not IsNumeric(txtItemsPerUnit.Text) Then txtItemsPerUnit.Text = 0
                If Not IsNumeric(txtQty.Text) Then txtQty.Text = 0
                If Not IsNumeric(txtDiscount.Text) Then txtDiscount.Text = 0

                ' The format gives thousands separators and up to six decimals with no trailing
                ' zeros, e.g. 1234.5 becomes 1,234.5, 0.1234567 becomes 0.123457 and 0 becomes 0.
                txtUnitPrice.Text = String.Format("{0:###,##0.######}", CDbl(txtUnitPrice.Text))
                txtItemsPerUnit.Text = String.Format("{0:###,##0.######}", CDbl(txtItemsPerUnit.Text))
                txtQty.Text = String.Format("{0:###,##0.######}", CDbl(txtQty.Text))
                txtDiscount.Text = String.Format("{0:###,##0.######}", CDbl(txtDiscount.Text))

                ' gvTextEdit marks a control as editable and gvText as read-only. Both branches
                ' restyle the same set of controls so that toggling back and forth stays
                ' consistent.
                txtQty.CssClass = "gvTextEdit"
                cboVatInc.CssClass = "gvTextEdit"
                txtQty.CssClass = "gvTextEdit"
                cboGvTaxCode.CssClass = "gvTextEdit"
                cboGvWarehouse.CssClass = "gvTextEdit"
                txtDiscount.CssClass = "gvTextEdit"
                cboGvUom.CssClass = "gvTextEdit"
                txtOcrCode.CssClass = "gvTextEdit"
                txtOcrCode2.CssClass = "gvTextEdit"
                txtOcrCode3.CssClass = "gvTextEdit"
                txtOcrCode4.CssClass = "gvTextEdit"
                txtOcrCode5.CssClass = "gvTextEdit"
                txtUOM.CssClass = "gvTextEdit"
                txtItemsPerUnit.CssClass = "gvTextEdit"
                txtUnitPrice.CssClass = "gvTextEdit"
                txtDescription.CssClass = "gvTextEdit"
                cboARWTax.CssClass = "gvTextEdit"

                For Each rw In dtUDF.Rows
                    Select Case rw("validationType")
                        Case "N"
                            Dim txt As TextBox = row.FindControl("txtU_" & rw("aliasID"))
                            txt.CssClass = "gvTextEdit"
                        Case "V"
                            Dim ddl As DropDownList = row.FindControl("cboU_" & rw("aliasID"))
                            ddl.CssClass = "gvTextEdit"
                    End Select
                Next


            Else
                txtQty.CssClass = "gvText"
                cboVatInc.CssClass = "gvText"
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
                txtUOM.CssClass = "gvText"
                txtItemsPerUnit.CssClass = "gvText"
                txtUnitPrice.CssClass = "gvText"
                txtDescription.CssClass = "gvText"
                cboARWTax.CssClass = "gvText"

                For Each rw In dtUDF.Rows
                    Select Case rw("validationType")
                        Case "N"
                            Dim txt As TextBox = row.FindControl("txtU_" & rw("aliasID"))
                            txt.CssClass = "gvText"
                        Case "V"
                            Dim ddl As DropDownList = row.FindControl("cboU_" & rw("aliasID"))
                            ddl.CssClass = "gvText"
                    End Select
                Next
            End If
        Next

        ' Column 13, the add-item button and the serial-number entry are shown or enabled only in
        ' edit mode.
        gvList.Columns(13).Visible = mEnable
        btnAddItem.Visible = mEnable
        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable
    End Sub
    ''' <summary>
    ''' Lists cost centers of the dimension in txtDimCode whose code starts with the search text or
    ''' whose name contains it, ordered by name.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click


        Dim dt As New DataTable
        Dim dbConnection As New BasePage
        Dim sql As String = ""

        sql = "select prcCode as prcCode, "
        sql = sql & "       prcName, "
        sql = sql & "       dimcode,  "
        ' txtRow.Text is echoed back as the iRow column, so each result row carries the grid row
        ' that asked for the lookup and a selection can be written back to it.
        sql = sql & "       '" & EscapeSqlLiteral(txtRow.Text) & "' as iRow  From costcenter "
        sql = sql & " where (prcCode like '" & EscapeSqlLiteral(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' "
        sql = sql & "   or prcName like '%" & EscapeSqlLiteral(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%') "
        sql = sql & "   and dimcode='" & EscapeSqlLiteral(txtDimCode.Text) & "' Order by prcName "

        dt = dbConnection.GetSQLQuery(sql, Session("dbName"))

        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True

        ' Re-opens the search popup on the client after the postback, since the postback would
        ' otherwise leave it closed.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)

    End Sub
    ''' <summary>
    ''' Adds every checked item in the search results through AddItem, in grid order, then clears
    ''' the search text and reloads the item list through PopulateItems.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click

        For Each row In gvItemList.Rows
            Dim chkRow As CheckBox = row.Cells(0).FindControl("chkRow")
            ' BoundField cells hold HTML-encoded text, for example "&amp;" for "&", so the item
            ' code is decoded before use.
            Dim mItemCode As String = HttpUtility.HtmlDecode(row.Cells(1).Text)

            If chkRow.Checked Then
                AddItem(mItemCode)
            End If
        Next
        txtSearchItem.Text = ""
        PopulateItems()
    End Sub
End Class
