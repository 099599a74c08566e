' Drives the line-item grid of a sales quotation page. It switches the grid into edit mode,
' expands a row to show its raw-material child lines, and fills row fields from dimension and
' warranty search popups. The edit button calls EnableDisableGvList(True) to unlock each row and
' normalize its numbers. Show_Hide_ChildGrid then reads btnApplyChanges.Enabled as the edit-mode
' flag, so child price boxes follow the same state. The search handlers run a LIKE query, bind a
' result grid and register a client script that opens the popup. txtRow carries the target gvList
' row index between the popups and the selection handler, which writes the chosen value into that
' row.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports VBDBHelper
Imports System.Web
Imports System.Web.Mail
Imports QCore.Framework
Imports MySql.Data.MySqlClient
Partial Public Class SalesQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Enters edit mode by unlocking grid rows and the exchange rate and swapping which of Edit and
    ''' Apply Changes is enabled. Apply Changes being enabled is later read as the edit-mode flag
    ''' when child grids are expanded.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)

        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        txtExchangeRate.Enabled = True
    End Sub


    ''' <summary>
    ''' Toggles the raw-material panel under one gvList row. The ImageButton's CommandArgument holds
    ''' the next action ("Show" or "Hide"), so each click flips the state and the icon. The sender
    ''' must be an ImageButton inside a GridViewRow, because neither cast result is checked.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(sender As Object, e As EventArgs)
        Dim imgShowHide As ImageButton = TryCast(sender, ImageButton)
        Dim gvRow As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)
        If imgShowHide.CommandArgument = "Show" Then
            gvRow.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"

            ' The parent row's data key is compared with "0". When it equals "0", no query runs
            ' and the panel opens with whatever the child grid held before.
            Dim child As String = gvList.DataKeys(gvRow.RowIndex).Value.ToString()
            Dim gvRawmaterials As GridView = TryCast(gvRow.FindControl("gvRawmaterials"), GridView)
            Dim dt As New DataTable()
            Dim db As New BasePage()
            Dim strQuery As String = ""

            If child <> "0" Then
                ' With no transaction number, child lines come from draft rows with empty transno
                ' and lnstatus, limited to the session's branch and user code. Otherwise they are
                ' loaded by the trimmed transaction number. Both queries keep only lines with
                ' bomClass 'RM' whose bomID equals the parent key.
                If Trim(txtTransNo.Text) = "" Then
                    ' lineTotal takes lineTotalLocal when lineCurrency is 'PHP' and
                    ' lineTotalForeign otherwise, formatted by MySQL FORMAT to two decimals with
                    ' grouping. bomQty falls back to 0 when no bomrawmaterials entry matches the
                    ' BOM and item.
                    strQuery = "select p.serNo,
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
                                       p.sqlid From salesquotationl p 
                                       Left Join Item I on p.itemcd = I.itmcode
                                       where p.transno=''

                                       and p.lnstatus=''
                                       and p.brcode='" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'
                                       and p.usercd='" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "' 
                                       and ifnull(p.bomID,'0') = '" & MySqlHelper.EscapeString(child) & "' 
                                       and ifnull(p.bomClass,'')='RM' "
                    strQuery = strQuery & "Order by sqlid "
                Else
                    strQuery = "select p.serNo,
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
                                       p.sqlid From salesquotationl p 
                                       Left Join Item I on p.itemcd = I.itmcode
                                       where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'
                                       and ifnull(p.bomID,'0') = '" & MySqlHelper.EscapeString(child) & "' 
                                       and ifnull(p.bomClass,'')='RM'"
                    strQuery = strQuery & "Order by sqlid "
                End If

                ' Binds the child lines and stores the parent BOM id on the child grid's ToolTip.
                dt = db.GetSQLQuery(strQuery, Session("dbName"))
                gvRawmaterials.ToolTip = child
                gvRawmaterials.DataSource = dt
                gvRawmaterials.DataBind()

                ' Adds up the lineTotal column, which arrives as formatted text and is converted
                ' to Double on each addition. For example, rows "1,200.00" and "35.50" sum to
                ' 1235.5, which the footer shows as "1,235.500000" through FormatNumber with six
                ' decimals.
                Dim mTotal As Double = 0
                For Each rows In dt.Rows
                    mTotal += rows("lineTotal")
                Next

                ' The footer is written only when rows came back: cell 5 gets the label and cell 6
                ' gets the right-aligned subtotal.
                If dt.Rows.Count > 0 Then
                    gvRawmaterials.FooterRow.Cells(5).Text = " Subtotal:"
                    gvRawmaterials.FooterRow.Cells(6).Text = FormatNumber(mTotal, 6)
                    gvRawmaterials.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If


                ' Looks up the same child grid again and sets each row's price box to match
                ' btnApplyChanges.Enabled. A row expanded during editing therefore shows editable
                ' prices, and one expanded in read-only mode does not.
                Dim gvRM As GridView = TryCast(gvRow.Cells(0).FindControl("gvRawmaterials"), GridView)
                For Each row As GridViewRow In gvRM.Rows
                    If row.RowType = DataControlRowType.DataRow Then
                        Dim txtRMUnitPrice As TextBox = CType(row.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        txtRMUnitPrice.Enabled = btnApplyChanges.Enabled
                    End If
                Next
            End If
        Else
            ' Collapsing only hides the panel and resets the toggle; the child grid keeps its last
            ' binding.
            gvRow.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the trimmed class is "FG" and the BOM id is positive. For example,
    ''' ("FG ", 12) gives True, while ("FG", 0) and ("RM", 5) give False.
    ''' </summary>
    Public Function IsFG(ByVal mBomClass As String, ByVal mBomID As Double) As Boolean
        Dim bFG As Boolean = False

        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            bFG = True
        End If
        Return bFG

    End Function

    ''' <summary>
    ''' Switches every gvList row between editable and read-only. It sets Enabled on each fixed
    ''' input and on the user-defined fields described by CustomFields(g_TableNameLine). Edit mode
    ''' uses the gvTextEdit style and normalizes the numeric boxes; read-only mode uses gvText and
    ''' leaves the text as it is. Every control looked up here must exist in each row, since the
    ''' TryCast results are used without checks.
    ''' </summary>
    Public Sub EnableDisableGvList(ByVal mEnable As Boolean)
        For Each row In gvList.Rows
            Dim txtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim txtQty2 As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim lblBomClass As Label = TryCast(row.Cells(0).FindControl("lblBomClass"), Label)
            Dim lblBomID As Label = TryCast(row.Cells(0).FindControl("lblBomID"), Label)
            Dim cboTaxCode As DropDownList = TryCast(row.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
            Dim cboUom As DropDownList = TryCast(row.Cells(0).FindControl("cboGvUom"), DropDownList)
            Dim cboWH As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
            Dim txtDiscount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscount"), TextBox)
            Dim txtDiscountAmount As TextBox = TryCast(row.Cells(0).FindControl("txtDiscountAmount"), TextBox)
            Dim txtWarranty As TextBox = TryCast(row.Cells(0).FindControl("txtWarranty"), TextBox)

            Dim txtO1 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim txtO2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim txtO3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim txtO4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim txtO5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)
            Dim txtDescription As TextBox = TryCast(row.Cells(0).FindControl("txtDescription"), TextBox)
            Dim lblDescription As Label = TryCast(row.Cells(0).FindControl("lblDescription"), Label)
            Dim txtUoM As TextBox = TryCast(row.Cells(0).FindControl("txtUOM"), TextBox)
            Dim lblUoM As Label = TryCast(row.Cells(0).FindControl("lblUOM"), Label)
            Dim txtItemsPerUnit As TextBox = TryCast(row.Cells(0).FindControl("txtItemsPerUnit"), TextBox)
            Dim cboVatInc As DropDownList = TryCast(row.Cells(0).FindControl("cboVATInc"), DropDownList)

            cboVatInc.Enabled = mEnable
            txtQty2.Enabled = mEnable
            cboTaxCode.Enabled = mEnable
            cboWH.Enabled = mEnable
            txtDiscount.Enabled = mEnable
            txtDiscountAmount.Enabled = mEnable
            cboUom.Enabled = mEnable
            txtDescription.Enabled = mEnable
            txtO1.Enabled = mEnable
            txtO2.Enabled = mEnable
            txtO3.Enabled = mEnable
            txtO4.Enabled = mEnable
            txtO5.Enabled = mEnable
            txtUoM.Enabled = mEnable
            txtItemsPerUnit.Enabled = mEnable
            txtWarranty.Enabled = mEnable

            ' The custom-field definitions are fetched again for every grid row. validationType
            ' "N" maps to a text box named txtU_<aliasID>, "V" maps to a dropdown named
            ' cboU_<aliasID>, and any other type is skipped.
            Dim dt As New DataTable
            dt = CustomFields(g_TableNameLine)
            Dim valType As Object
            Dim bString As Boolean = False
            Dim bDropdown As Boolean = False

            For Each drow In dt.Rows
                valType = drow("validationType")
                bString = valType = "N"

                If bString Then
                    Dim txtHeaderU_ As TextBox = CType(row.FindControl("txtU_" & drow("aliasID")), TextBox)
                    txtHeaderU_.Enabled = mEnable
                Else
                    bDropdown = valType = "V"
                    If bDropdown Then
                        Dim cboHeaderU_ As DropDownList = CType(row.FindControl("cboU_" & drow("aliasID")), DropDownList)
                        cboHeaderU_.Enabled = mEnable
                    End If
                End If
            Next

            ' The unit price box follows the mode directly; the checks below only override other
            ' fields in edit mode.
            txtUnitPrice.Enabled = mEnable
            If mEnable Then

                For Each drow In dt.Rows
                    valType = drow("validationType")
                    bString = valType = "N"

                    If bString Then
                        Dim txtHeaderU_ As TextBox = CType(row.FindControl("txtU_" & drow("aliasID")), TextBox)
                        txtHeaderU_.CssClass = "gvTextEdit"
                    Else
                        bDropdown = valType = "V"
                        If bDropdown Then
                            Dim cboHeaderU_ As DropDownList = CType(row.FindControl("cboU_" & drow("aliasID")), DropDownList)
                            cboHeaderU_.CssClass = "gvTextEdit"
                        End If
                    End If
                Next

                ' In edit mode, items-per-unit stays editable only when the UoM label is "-1".
                ' This overrides the blanket enable applied to every row above.
                If Trim(lblUoM.Text) = "-1" Then
                    txtItemsPerUnit.Enabled = True
                Else
                    txtItemsPerUnit.Enabled = False
                End If

                ' In edit mode, the description is editable only for the "Service" document type,
                ' overriding the earlier enable.
                If cboDocType.SelectedValue = "Service" Then
                    txtDescription.Enabled = mEnable
                Else
                    txtDescription.Enabled = False
                End If


                ' Non-numeric or empty entries become 0 so the CDbl conversions below cannot fail
                ' on them.
                If Not IsNumeric(txtUnitPrice.Text) Then
                    txtUnitPrice.Text = 0
                End If
                If Not IsNumeric(txtItemsPerUnit.Text) Then
                    txtItemsPerUnit.Text = 0
                End If
                If Not IsNumeric(txtQty2.Text) Then
                    txtQty2.Text = 0
                End If
                If Not IsNumeric(txtDiscount.Text) Then
                    txtDiscount.Text = 0
                End If
                If Not IsNumeric(txtDiscountAmount.Text) Then
                    txtDiscountAmount.Text = 0
                End If


                ' "###,##0.######" groups thousands, keeps at least one integer digit and shows up
                ' to six decimals with trailing zeros dropped. For example, 1234.5 becomes
                ' "1,234.5", 0.1234567 becomes "0.123457", and 0 becomes "0".
                txtUnitPrice.Text = String.Format("{0:###,##0.######}", CDbl(txtUnitPrice.Text))
                txtItemsPerUnit.Text = String.Format("{0:###,##0.######}", CDbl(txtItemsPerUnit.Text))
                txtQty2.Text = String.Format("{0:###,##0.######}", CDbl(txtQty2.Text))
                txtDiscount.Text = String.Format("{0:###,##0.######}", CDbl(txtDiscount.Text))
                txtDiscountAmount.Text = String.Format("{0:###,##0.######}", CDbl(txtDiscountAmount.Text))

                txtQty2.CssClass = "gvTextEdit"
                cboVatInc.CssClass = "gvTextEdit"
                txtQty2.CssClass = "gvTextEdit"
                cboTaxCode.CssClass = "gvTextEdit"
                cboWH.CssClass = "gvTextEdit"
                txtDiscount.CssClass = "gvTextEdit"
                txtDiscountAmount.CssClass = "gvTextEdit"
                cboUom.CssClass = "gvTextEdit"
                txtO1.CssClass = "gvTextEdit"
                txtO2.CssClass = "gvTextEdit"
                txtO3.CssClass = "gvTextEdit"
                txtO4.CssClass = "gvTextEdit"
                txtO5.CssClass = "gvTextEdit"
                txtUoM.CssClass = "gvTextEdit"
                txtItemsPerUnit.CssClass = "gvTextEdit"
                txtUnitPrice.CssClass = "gvTextEdit"
                txtWarranty.CssClass = "gvTextEdit"

            Else
                ' Read-only mode switches the custom fields back to the gvText style. The numeric
                ' boxes keep whatever text they held.
                For Each drow In dt.Rows
                    valType = drow("validationType")
                    bString = valType = "N"

                    If bString Then
                        Dim txtHeaderU_ As TextBox = CType(row.FindControl("txtU_" & drow("aliasID")), TextBox)
                        txtHeaderU_.CssClass = "gvText"
                    Else
                        bDropdown = valType = "V"
                        If bDropdown Then
                            Dim cboHeaderU_ As DropDownList = CType(row.FindControl("cboU_" & drow("aliasID")), DropDownList)
                            cboHeaderU_.CssClass = "gvText"
                        End If
                    End If
                Next

                txtQty2.CssClass = "gvText"
                cboVatInc.CssClass = "gvText"
                txtQty2.CssClass = "gvText"
                cboTaxCode.CssClass = "gvText"
                cboWH.CssClass = "gvText"
                txtDiscount.CssClass = "gvText"
                txtDiscountAmount.CssClass = "gvText"
                cboUom.CssClass = "gvText"
                txtO1.CssClass = "gvText"
                txtO2.CssClass = "gvText"
                txtO3.CssClass = "gvText"
                txtO4.CssClass = "gvText"
                txtO5.CssClass = "gvText"
                txtUoM.CssClass = "gvText"
                txtItemsPerUnit.CssClass = "gvText"
                txtUnitPrice.CssClass = "gvText"
                txtWarranty.CssClass = "gvText"
            End If


        Next

        ' Grid column 16, the add-item button and the serial-number add controls are available
        ' only in edit mode.
        gvList.Columns(16).Visible = mEnable
        btnAddItem.Visible = mEnable
        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable

    End Sub

    ''' <summary>
    ''' Lists cost centers whose code starts with, or whose name contains, the typed text, limited
    ''' to the dimension in txtDimCode and sorted by name. Backslashes are doubled before escaping
    ''' so that LIKE, after SQL string unescaping, still sees an escaped backslash and matches it
    ''' literally. The current txtRow value is echoed as iRow on every result row.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As DataTable = New DataTable
        Dim db As New BasePage
        Dim strQuery As String = ""

        strQuery = "select prcCode as prcCode,
                           prcName,
                           dimcode, 
                           '" & MySqlHelper.EscapeString(txtRow.Text) & "' as iRow 
                           From costcenter 
                       where (prcCode like '" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%'   
                           or prcName like '%" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%')   
                           and dimcode='" & MySqlHelper.EscapeString(txtDimCode.Text) & "' Order by prcName "

        dt = db.GetSQLQuery(strQuery, Session("dbName"))
        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ' The popup is opened from the client after the postback through a registered startup
        ' script block.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Lists contract templates whose name starts with the typed text, using the same backslash
    ''' handling. An empty box produces the pattern '%', which lists every template.
    ''' </summary>
    Protected Sub btnSearchWarranty_Click(sender As Object, e As EventArgs) Handles btnSearchWarranty.Click
        Dim dt As DataTable = New DataTable
        Dim db As New BasePage
        Dim strQuery As String = ""

        strQuery = "select  TmpltName from contracttemplate 
                       where  TmpltName  like '" & MySqlHelper.EscapeString(Trim(txtSearchWarranty.Text).Replace("\", "\\")) & "%' "

        dt = db.GetSQLQuery(strQuery, Session("dbName"))
        gvWarranty.DataSource = dt
        gvWarranty.DataBind()
        gvWarranty.Visible = True
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchWarranty();", True)
    End Sub

    ''' <summary>
    ''' Copies the chosen template name into the txtWarranty box of the gvList row indexed by
    ''' txtRow. The cell text is HTML-decoded because GridView renders bound text encoded. txtRow
    ''' must hold a numeric index within gvList.Rows, or CInt or the row lookup throws.
    ''' </summary>
    Protected Sub OnSelectedWarrantyIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvWarranty.SelectedIndexChanged
        Dim mValue As String = HttpUtility.HtmlDecode(gvWarranty.SelectedRow.Cells(0).Text)

        Dim row As GridViewRow = gvList.Rows(CInt(txtRow.Text))
        Dim txtWarranty As TextBox = TryCast(row.Cells(0).FindControl("txtWarranty"), TextBox)
        txtWarranty.Text = mValue

        ' Unbinds and hides the result grid, then closes the popup on the client.
        gvWarranty.DataSource = Nothing
        gvWarranty.DataBind()
        gvWarranty.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchWarranty();", True)
    End Sub

End Class
