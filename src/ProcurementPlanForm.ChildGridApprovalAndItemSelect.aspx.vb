' Handles the procurement plan page's actions for switching the main line grid into edit mode,
' expanding a bill-of-materials row into its raw-material lines, approving the plan, and adding
' items from a selection grid or by barcode. The edit button turns on the grid inputs and the
' Apply Changes button. The expand handler then reads that button's Enabled state to decide
' whether raw-material unit prices may be edited. Raw-material lines come from the Procurementl
' table, either as the current user's unsaved draft lines or as the lines of the saved transaction
' held in session. The item-adding handlers call AddItem and SaveSession, then redirect to the
' same URL so the page rebuilds from the saved session state.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports BeldeTix.ModBasic
Partial Class ProcurementPlanForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Puts the grid into edit mode; btnApplyChanges.Enabled also serves as the edit-mode flag that
    ''' Show_Hide_ChildGrid reads for child rows.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)

        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
    End Sub

    ''' <summary>
    ''' Toggles a row's raw-material panel, using the image button's CommandArgument ("Show"/"Hide")
    ''' as the stored state. Expanding flips the argument to "Hide", so the next click collapses the
    ''' panel.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(sender As Object, e As EventArgs)
        Dim lnk As ImageButton = TryCast(sender, ImageButton)
        Dim row As GridViewRow = TryCast(lnk.NamingContainer, GridViewRow)
        If lnk.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True

            lnk.CommandArgument = "Hide"
            lnk.ImageUrl = "~/images/minus.png"
            ' The BOM id comes from the row's data key. A value of "0" still shows the panel but
            ' loads no child lines.
            Dim BomID As String = gvList.DataKeys(row.RowIndex).Value.ToString()

            Dim gvRawmaterials As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)

            Dim dtRawMaterials As New DataTable
            Dim VBobj As New BasePage
            Dim qRawMaterials As String = ""
            If BomID <> "0" Then


                ' With no transaction number in session, the lines are unsaved drafts: blank
                ' transno and lnstatus, filtered by the session branch and user. Otherwise every
                ' raw-material line of that transaction for this BOM is shown.
                If Session("transNo") = "" Then
                    ' Only lines with bomClass 'RM' under this BOM are selected. lineTotal uses
                    ' the local total when the line currency is PHP, otherwise the foreign total,
                    ' formatted to 6 decimals. bomQty is the quantity from the BOM definition, or
                    ' 0 if the item is not in it.
                    qRawMaterials = "select p.serNo, " _
                                & "       p.itemcd, " _
                                & "       p.itemnm, " _
                                & "       p.qty, " _
                                & "       p.qty as openQty, " _
                                & "       ifnull(p.UoMCode,'') as UoMCode, " _
                                & "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " _
                                & "       format(ifnull(p.unitPrice,0),6) as uprice, " _
                                & "       ifnull(p.bomID,'0') as bomID, " _
                                & "       ifnull(p.bomClass,'') as bomClass, " _
                                & "       p.discount, " _
                                & "       p.inventoryUoM, " _
                                & "       p.ItemsPerUnit, " _
                                & "       p.taxCode, " _
                                & "       p.taxAmount, " _
                                & "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " _
                                & " else p.lineTotalForeign end),0)),6) as lineTotal, " _
                                & "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty, " _
                                & "       p.lineCurrency, " _
                                & "       p.currencyCode, " _
                                & "       p.wrhse, " _
                                & "       p.lineID " _
                                & "From Procurementl p " _
                                & "Left Join Item I on p.itemcd = I.itmcode " _
                                & "where p.transno='' " _
                                & "       and p.lnstatus='' " _
                                & "       and p.brcode='" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "'" _
                                & "       and p.usercd='" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "' " _
                                & "       and ifnull(p.bomID,'0') = '" & MySqlHelper.EscapeString(BomID) & "' " _
                                & "       and ifnull(p.bomClass,'')='RM' " _
                                & "Order by lineID "
                Else
                    ' Same columns as the draft query, but filtered only by the session
                    ' transaction number, BOM id and 'RM' class.
                    qRawMaterials = "select p.serNo, " _
                                & "       p.itemcd, " _
                                & "       p.itemnm, " _
                                & "       p.qty, " _
                                & "       p.qty as openQty, " _
                                & "       ifnull(p.UoMCode,'') as UoMCode, " _
                                & "       format(ifnull(p.exchangeRate,0),6) as exchangeRate, " _
                                & "       format(ifnull(p.unitPrice,0),6) as uprice, " _
                                & "       ifnull(p.bomID,'0') as bomID, " _
                                & "       ifnull(p.bomClass,'') as bomClass, " _
                                & "       p.discount, " _
                                & "       p.inventoryUoM, " _
                                & "       p.ItemsPerUnit, " _
                                & "       p.taxCode, " _
                                & "       p.taxAmount, " _
                                & "       format((ifnull((case p.lineCurrency when 'PHP' then p.lineTotalLocal " _
                                & " else p.lineTotalForeign end),0)),6) as lineTotal, " _
                                & "       ifnull((select qty from bomrawmaterials where bomID=p.bomID and itemcode=p.itemcd),0) as bomQty, " _
                                & "       p.lineCurrency, " _
                                & "       p.currencyCode, " _
                                & "       p.wrhse, " _
                                & "       p.lineID " _
                                & "From Procurementl p " _
                                & "Left Join Item I on p.itemcd = I.itmcode " _
                                & "where p.transno='" & MySqlHelper.EscapeString(Convert.ToString(Session("transNo"))) & "' " _
                                & "       and ifnull(p.bomID,'0') = '" & MySqlHelper.EscapeString(BomID) & "' " _
                                & "       and ifnull(p.bomClass,'')='RM' " _
                                & "Order by lineID "
                End If
                dtRawMaterials = VBobj.GetSQLQuery(qRawMaterials, Session("dbName"))

                ' Keeps the BOM id on the child grid itself, so later code working with the grid
                ' can tell which BOM it shows.
                gvRawmaterials.ToolTip = BomID
                gvRawmaterials.DataSource = dtRawMaterials
                gvRawmaterials.DataBind()

                ' Adds up lineTotal over the loaded rows for the footer; lines of 10.5 and 4.25
                ' give 14.750000.
                Dim subTotalAmount As Double = 0
                For Each drTotalAmount In dtRawMaterials.Rows
                    subTotalAmount = subTotalAmount + drTotalAmount("lineTotal")
                Next
                ' The footer is written only when rows exist; cell 5 holds the label and cell 6
                ' holds the right-aligned sum.
                If dtRawMaterials.Rows.Count > 0 Then
                    gvRawmaterials.FooterRow.Cells(5).Text = " Subtotal:"
                    gvRawmaterials.FooterRow.Cells(6).Text = FormatNumber(subTotalAmount, 6)
                    gvRawmaterials.FooterRow.Cells(6).HorizontalAlign = HorizontalAlign.Right
                End If

                Dim childGV As GridView = TryCast(row.Cells(0).FindControl("gvRawmaterials"), GridView)

                ' Each child row's unit price box follows btnApplyChanges.Enabled, so prices are
                ' editable only while the parent grid is in edit mode.
                For Each childrow As GridViewRow In childGV.Rows
                    If childrow.RowType = DataControlRowType.DataRow Then
                        Dim txtRMUnitPrice As TextBox = DirectCast(childrow.Cells(5).FindControl("txtRMUnitPrice"), TextBox)
                        txtRMUnitPrice.Enabled = btnApplyChanges.Enabled
                    End If
                Next
            End If

        Else
            ' Collapsing only hides the panel and restores the plus icon; the child grid keeps its
            ' last data.
            row.FindControl("pnlRawmaterials").Visible = False
            lnk.CommandArgument = "Show"
            lnk.ImageUrl = "~/images/plus.png"
        End If
    End Sub

    ''' <summary>
    ''' True only when the trimmed class is "FG" and the BOM id is above zero; (" FG ", 3) gives
    ''' True, ("FG", 0) and ("RM", 5) give False.
    ''' </summary>
    Public Function IsFG(ByVal mBomClass As String, ByVal mBomID As Double) As Boolean
        If Trim(mBomClass) = "FG" And mBomID > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Switches every main-grid row's quantity, price, tax, warehouse and discount inputs together,
    ''' plus column 13 and the add-item button.
    ''' </summary>
    Sub EnableDisableGvList(ByVal mEnable As Boolean)
        If mEnable = True Then
            For Each r In gvList.Rows
                Dim txtUnitPrice As TextBox = TryCast(r.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim txtItemQty As TextBox = TryCast(r.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblBomClass As Label = TryCast(r.Cells(0).FindControl("lblBomClass"), Label)
                Dim lblBomID As Label = TryCast(r.Cells(0).FindControl("lblBomID"), Label)
                Dim cboGvTaxCode As DropDownList = TryCast(r.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim cboGvWarehouse As DropDownList = TryCast(r.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim txtDiscount As TextBox = TryCast(r.Cells(0).FindControl("txtDiscount"), TextBox)
                txtItemQty.Enabled = True
                cboGvTaxCode.Enabled = True
                cboGvWarehouse.Enabled = True
                txtDiscount.Enabled = True

                ' Finished-good rows with a BOM keep their unit price locked even in edit mode.
                ' The text is not trimmed here, unlike IsFG, and CDbl needs lblBomID to hold a
                ' number.
                If lblBomClass.Text = "FG" And CDbl(lblBomID.Text) > 0 Then
                    txtUnitPrice.Enabled = False
                Else
                    txtUnitPrice.Enabled = True
                End If

            Next
            gvList.Columns(13).Visible = True
            btnAddItem.Visible = True
        Else
            ' Disabling needs no BOM check: every input in every row is turned off.
            For Each r In gvList.Rows
                Dim txtUnitPrice As TextBox = TryCast(r.Cells(0).FindControl("txtUnitPrice"), TextBox)
                Dim txtItemQty As TextBox = TryCast(r.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim cboGvTaxCode As DropDownList = TryCast(r.Cells(0).FindControl("cboGvTaxCode"), DropDownList)
                Dim cboGvWarehouse As DropDownList = TryCast(r.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
                Dim txtDiscount As TextBox = TryCast(r.Cells(0).FindControl("txtDiscount"), TextBox)
                txtItemQty.Enabled = False
                txtUnitPrice.Enabled = False
                cboGvTaxCode.Enabled = False
                cboGvWarehouse.Enabled = False
                txtDiscount.Enabled = False
            Next
            gvList.Columns(13).Visible = False
            btnAddItem.Visible = False
        End If

        ' The barcode box and its button follow the same flag in both branches.
        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable


    End Sub


    ''' <summary>
    ''' Marks the header row matching the trimmed transaction number as Approved, then leaves for
    ''' the plan list page.
    ''' </summary>
    Protected Sub btnApproved_Click(sender As Object, e As EventArgs) Handles btnApproved.Click
        Dim mqKitchenposted As String = ""
        Dim b As New BasePage
        mqKitchenposted = "Update Procurementh " _
                     & " SET   " _
                     & " `status` = 'Approved' " _
                     & "Where transNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "

        b.RunSQL(mqKitchenposted, Session("dbName"))
        Response.Redirect("ProcurementPlanlistForm.aspx")
    End Sub

    ''' <summary>
    ''' Adds each checked item from the search results. The code is read from the row's second cell
    ''' and HTML-decoded, because cell text is HTML-encoded.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each r In gvItemList.Rows
            Dim chkOk As CheckBox = TryCast(r.Cells(0).FindControl("chkRow"), CheckBox)
            Dim mItemCode As String = System.Web.HttpUtility.HtmlDecode(r.Cells(1).Text)
            If chkOk.Checked = True Then
                AddItem(mItemCode)
            End If
        Next
        ' Clears the search, saves the session, and reloads the same URL as a fresh request, so
        ' the grids rebuild with the added items.
        txtSearchItem.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Looks up at most one item by exact barcode. Only active sales items match, and the oldest by
    ''' dtadded wins when several share a barcode.
    ''' </summary>
    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        'Scan Serial No
        Dim qitems As String = ""
        Dim b As New BasePage
        Dim dt As New DataTable
        qitems = "Select itmcode From Item " _
               & "where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "'  " _
               & " and isactive =1   " _
               & " and salesItem = 1 " _
               & "Order by dtadded Limit 1"

        dt = b.GetSQLQuery(qitems, Session("dbName"))
        ' Exit For guarantees one AddItem call at most. With no match, nothing is added, but the
        ' page still saves and reloads.
        For Each dr In dt.Rows
            AddItem(dr("itmcode"))
            Exit For
        Next
        txtSearchItem.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub


End Class
