Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports VB = Microsoft.VisualBasic
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function
#End If

    ''' <summary>
    ''' Opens the serial/batch popup for the clicked purchase line. Values are read by fixed cell
    ''' position (1 code, 2 description, 5 unit of measure, 9 item type) and from the template
    ''' controls in cells 0 and 3, so any column change in gvList must be mirrored here.
    ''' </summary>
    Protected Sub gvList_OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged

        Dim mItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim mDescription As String = gvList.SelectedRow.Cells(2).Text
        Dim mItemType As String = UCase(gvList.SelectedRow.Cells(9).Text)

        Dim mQty As TextBox = TryCast(gvList.SelectedRow.Cells(3).FindControl("txtItemQty"), TextBox)
        Dim mGrpolID As Label = TryCast(gvList.SelectedRow.Cells(3).FindControl("lblGrpolID"), Label)
        Dim mUnit As String = CStr(mQty.Text)

        Dim mItemsperUnit As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblItemsPerUnit"), Label)
        Dim mUOM As String = gvList.SelectedRow.Cells(5).Text

        ' Items of type NONE get a message, and the popup stays closed.
        If mItemType = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If

        txtItemCodePop.Text = mItemCode
        txtItemNamePop.Text = HttpUtility.HtmlDecode(mDescription)
        ' CDbl throws if the line quantity box is not numeric, so the popup never opens with an
        ' unusable required quantity.
        txtItemQtyPop.Text = DisplayQty(CStr(CDbl(mUnit)))
        txtItemGRPOLID.Text = mGrpolID.Text

        ' Items per unit is carried into the popup because PopulateSerial and
        ' btnAddSerialNoPop_Click use it to convert between line units and the stored base
        ' quantity.
        txtItemsPerUnitPop.Text = CStr(CDbl(mItemsperUnit.Text))

        lblUOMPop.Text = mUOM
        lblUoMSelected.Text = mUOM

        ' The enabled state of txtQtyPop doubles as the serial/batch flag for PopulateSerial and
        ' btnAddSerialNoPop_Click. Disabled means one row per serial; enabled means a batch with a
        ' free quantity. A type other than SERIAL or BATCH leaves the state from the previous
        ' popup.
        If UCase(mItemType) = "SERIAL" Then
            txtQtyPop.Text = "1"
            txtQtyPop.Enabled = False
        ElseIf UCase(mItemType) = "BATCH" Then
            txtQtyPop.Text = mUnit
            txtQtyPop.Enabled = True
        End If

        lblSerialPopStat.Text = ""
        ' Session grpotransNo is the transaction that the serial rows belong to; it is empty for
        ' an unsaved document.
        PopulateSerial(CStr(Session("grpotransNo")), mItemCode, txtItemGRPOLID.Text)

        ' The popup is hidden after each postback, so every handler that keeps it open registers
        ' ShowSerialPop again.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)

    End Sub

    ''' <summary>
    ''' Only reopens the popup; no popup field is changed here.
    ''' </summary>
    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)

        ScriptManager.RegisterStartupScript(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)

    End Sub

    ''' <summary>
    ''' Works like gvList_OnSelectedItemIndexChanged but for raw-material lines. The values come
    ''' from the LinkButton's CommandArgument instead of from grid cells.
    ''' </summary>
    Protected Sub ViewSeialBatch(sender As Object, e As EventArgs)

        Dim mSQL As String = ""

        Dim clsBase As New BasePage

        Dim str() As String = (TryCast(sender, LinkButton)).CommandArgument.ToString.Split(";"c)

        Dim mItemCode As String = str(0)
        Dim mDescription As String = String.Join(";", str, 1, str.Length - 4)
        Dim mQty As String = str(str.Length - 3)
        Dim mItemType As String = str(str.Length - 2)
        Dim mLID As String = str(str.Length - 1)

        ' The type is compared exactly as sent here; the later SERIAL/BATCH checks upper-case it.
        If mItemType = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If

        txtItemCodePop.Text = mItemCode
        txtItemNamePop.Text = HttpUtility.HtmlDecode(mDescription)
        txtItemQtyPop.Text = mQty
        txtItemGRPOLID.Text = mLID

        ' The link sits in the raw-material grid, whose lines are stored with ItemsPerUnit 1.
        txtItemsPerUnitPop.Text = "1"

        If UCase(mItemType) = "SERIAL" Then
            txtQtyPop.Text = "1"
            txtQtyPop.Enabled = False
        ElseIf UCase(mItemType) = "BATCH" Then
            txtQtyPop.Text = mQty
            txtQtyPop.Enabled = True
        End If

        lblSerialPopStat.Text = ""
        PopulateSerial(CStr(Session("grpotransNo")), mItemCode, mLID)

        ScriptManager.RegisterStartupScript(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)

    End Sub

    ''' <summary>
    ''' Removes the serial in the clicked row and refreshes the popup. The delete has no line-ID
    ''' filter, so every active GRPO row with this item, serial and transaction number is removed,
    ''' whichever line added it.
    ''' </summary>
    Protected Sub OnSelectedSerialIndexChanged(sender As Object, e As EventArgs) Handles gvSerial.SelectedIndexChanged

        ''''delete serialno
        Dim tbl As New DataTable
        Dim clsBase As New BasePage

        Dim mSQL As String = ""
        Dim mSerialNo As String

        mSerialNo = gvSerial.SelectedRow.Cells(0).Text

        mSQL = "DELETE FROM serialtrans " &
               " where itemcode = '" & SqlText(Trim(txtItemCodePop.Text)) & "' " &
               "   and isActive = '1' " &
               "   and serialNo = '" & SqlText(Trim(mSerialNo)) & "' " &
               "   and fromModule = 'GRPO' " &
               "   and transNo = '" & Trim(CStr(Session("grpotransNo"))) & "' "
        clsBase.RunSQL(mSQL, CStr(Session("dbName")))

        PopulateSerial(CStr(Session("grpotransNo")), Trim(txtItemCodePop.Text), Trim(txtItemGRPOLID.Text))

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowSerialPop();", True)

    End Sub

    ''' <summary>
    ''' Binds gvSerial to the active GRPO serial/batch rows of one line. It then recomputes the
    ''' total against the line quantity, and that total decides which buttons are enabled. Every
    ''' popup handler calls it after changing rows.
    ''' </summary>
    Sub PopulateSerial(ByVal mTransNo As String, ByVal mItemCode As String, ByVal mLID As String)
        Dim tbl As New DataTable
        Dim dblbase As New BasePage
        Dim mSQL As String = ""

        ' Batch qty is stored in base units (see btnAddSerialNoPop_Click), so it is divided back
        ' by items per unit. With 12 per unit, a stored 24 shows as 2.
        If txtQtyPop.Enabled = True Then
            mSQL = "select serialNo, " &
                   "       ( (qty /" & CDbl(txtItemsPerUnitPop.Text) & ")) as qty, " &
                   "       date_format(expirationdate,'%m/%d/%Y') as expirationdate" &
                   " From serialtrans " &
                   " where itemcode = '" & SqlText(mItemCode) & "' " &
                   "   and isActive = '1' " &
                   "   and fromModule = 'GRPO' " &
                   "   and LID = '" & SqlText(mLID) & "' " &
                   "   and transNo = '" & Trim(mTransNo) & "' " &
                   "Order by serialNo, dtAdded"
        Else
            mSQL = "select serialNo, " &
                   "       qty, " &
                   "       date_format(expirationdate,'%m/%d/%Y') as expirationdate" &
                   " From serialtrans " &
                   " where itemcode = '" & SqlText(mItemCode) & "' " &
                   "   and isActive = '1' " &
                   "   and fromModule = 'GRPO' " &
                   "   and LID = '" & SqlText(mLID) & "' " &
                   "   and transNo = '" & Trim(mTransNo) & "' " &
                   "Order by serialNo, dtAdded"
        End If

        tbl = dblbase.GetSQLQuery(mSQL, CStr(Session("dbName")))

        gvSerial.DataSource = tbl
        gvSerial.DataBind()

        ' Column 3 is shown only while the document has no transaction number.
        If Session("grpotransNo") = "" Then
            gvSerial.Columns(3).Visible = True
        Else
            gvSerial.Columns(3).Visible = False
        End If

        Dim mSum As Double = 0
        ' Batch totals add the displayed quantities. Serial totals count the rows and divide by
        ' items per unit, so 24 serial rows at 12 per unit make 2.00.
        If txtQtyPop.Enabled = True Then
            For Each dr In tbl.Rows
                mSum += CDbl(dr("qty"))
            Next
        Else
            mSum = CDbl(tbl.Rows.Count / txtItemsPerUnitPop.Text)
        End If

        lblTotalSelected.Text = FormatNumber(mSum, 2)

        ' Once the total equals the required quantity, nothing more can be added. Auto-create is
        ' offered only while the line has no rows at all.
        If mSum = CDbl(txtItemQtyPop.Text) Then
            btnAddSerialNoPop.Enabled = False
            btnAutoCreate.Enabled = False
        Else
            If mSum = 0 Then
                btnAutoCreate.Enabled = True
            Else
                btnAutoCreate.Enabled = False
            End If

            btnAddSerialNoPop.Enabled = True
        End If

        ' A saved document gets a plain Close button. An unsaved one gets Apply plus Cancel, and
        ' btnSerialPopCancel_Click uses Cancel to discard this user's rows.
        If Trim(CStr(Session("grpotransNo"))) <> "" Then
            btnSerialPopCancel.Visible = False
            btnSerialPopClose.Text = "Close"
        Else
            btnSerialPopCancel.Visible = True
            btnSerialPopClose.Text = "Apply"
        End If

    End Sub

    ''' <summary>
    ''' Adds one serial row (qty 1) or one batch row (entered qty) for the current line. Four checks
    ''' run first, in this order: duplicate serial, blank serial, non-numeric quantity, and quantity
    ''' above the line quantity. Each failure keeps the popup open with a message.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        Dim tbl As New DataTable
        Dim clsBase As New BasePage

        Dim mSQL As String = ""
        ' A serial counts as taken if osri has it with status 0, or if this transaction already
        ' holds it for the item. For an unsaved document (empty transNo), only rows added by the
        ' current user are considered.
        mSQL = "select serialno from osri " &
               "where serialno='" & SqlText(Trim(txtSerialNoPop.Text)) & "' and status=0 " &
               "union select serialno from serialtrans " &
               "where serialno='" & SqlText(Trim(txtSerialNoPop.Text)) & "' " &
               "  and itemCode='" & SqlText(Trim(txtItemCodePop.Text)) & "' " &
               "  and fromModule='GRPO' and isActive='1' " &
               "  and transNo='" & Trim(CStr(Session("grpotransNo"))) & "' " &
               "  and (transNo<>'' or addedByUser='" & SqlText(Trim(Session("usercd"))) & "') "
        tbl = clsBase.GetSQLQuery(mSQL, CStr(Session("dbname")))

        If tbl.Rows.Count > 0 Then
            lblSerialPopStat.Text = "Adding Failed! Serial number already exists!"
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' An unparsable or empty expiration date is stored as SQL null.
        Dim mExpirationDate As Date?
        If IsDate(txtExpirationDate.Text) = True Then
            mExpirationDate = CDate(txtExpirationDate.Text)
        Else
            mExpirationDate = Nothing
        End If
        lblSerialPopStat.Text = ""

        If Trim(txtSerialNoPop.Text) = "" Then
            lblSerialPopStat.Text = "Adding Failed! Please enter a serial no."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        If IsNumeric(txtQtyPop.Text) = False Then
            lblSerialPopStat.Text = "Adding Failed! Please enter a valid numeric value."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' Only this entry is compared with the line quantity; the running total is checked when
        ' the popup is closed.
        If CDbl(txtQtyPop.Text) > CDbl(txtItemQtyPop.Text) Then
            lblSerialPopStat.Text = "Adding Failed! The qty for this batch must not be greater than the qty indicated for the item."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' Batch rows store qty and remQty in base units, so quantity 2 at 12 items per unit writes
        ' 24. Serial rows always store 1.
        If txtQtyPop.Enabled = True Then
            mSQL = "Insert Into serialtrans (" &
                   "    fromModule," &
                   "    transNo," &
                   "    itemCode," &
                   "    serialNo," &
                   "    qty," &
                   "    remQty," &
                   "    expirationdate," &
                   "    LID," &
                   "    isActive," &
                   "    addedByUser," &
                   "    dtAdded" &
                   "  ) Values ( " &
                   "    'GRPO'," &
                   "    '" & Trim(CStr(Session("grpotransNo"))) & "'," &
                   "    '" & SqlText(Trim(txtItemCodePop.Text)) & "'," &
                   "    '" & SqlText(Trim(txtSerialNoPop.Text)) & "'," &
                   "    '" & CStr(CDbl(txtQtyPop.Text) * CDbl(txtItemsPerUnitPop.Text)) & "'," &
                   "    '" & CStr(CDbl(txtQtyPop.Text) * CDbl(txtItemsPerUnitPop.Text)) & "', " &
                   "    " & IIf(IsNothing(mExpirationDate) = False, "'" & Format(mExpirationDate, "yyyy-MM-dd") & "'", "null") & ", " &
                   "   '" & SqlText(txtItemGRPOLID.Text) & "'," &
                   "   '1', " &
                   "   '" & Trim(Session("usercd")) & "', " &
                   "   now() " &
                   ")"
        Else
            mSQL = "Insert Into serialtrans (" &
                   "    fromModule," &
                   "    transNo," &
                   "    itemCode," &
                   "    serialNo," &
                   "    qty," &
                   "    remQty," &
                   "    expirationdate," &
                   "    LID," &
                   "    isActive," &
                   "    addedByUser," &
                   "    dtAdded" &
                   "  ) Values ( " &
                   "    'GRPO'," &
                   "    '" & Trim(CStr(Session("grpotransNo"))) & "'," &
                   "    '" & SqlText(Trim(txtItemCodePop.Text)) & "'," &
                   "    '" & SqlText(Trim(txtSerialNoPop.Text)) & "'," &
                   "    '1'," &
                   "    '1', " &
                   "    " & IIf(IsNothing(mExpirationDate) = False, "'" & Format(mExpirationDate, "yyyy-MM-dd") & "'", "null") & ", " &
                   "   '" & SqlText(txtItemGRPOLID.Text) & "'," &
                   "   '1', " &
                   "   '" & Trim(Session("usercd")) & "', " &
                   "   now() " &
                   ")"
        End If

        clsBase.RunSQL(mSQL, CStr(Session("dbName")))

        ' Clearing the serial box readies the popup for the next entry.
        txtSerialNoPop.Text = ""
        lblSerialPopStat.Text = ""
        PopulateSerial(CStr(Session("grpotransNo")), Trim(txtItemCodePop.Text), txtItemGRPOLID.Text)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "ShowSerialPop();", True)
    End Sub

    ''' <summary>
    ''' Lists up to 25 purchasable stock items whose name contains the search text, then reopens the
    ''' search popup.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim tbl As New DataTable
        Dim clsBase As New BasePage


        Dim mSQL As String = ""
        ' The extra backslash doubling gives the LIKE pattern its own escape level, which MySQL
        ' needs on top of string-literal escaping.
        mSQL = "select itmnme, " &
               "       itmcode " &
               "From Item i where itmnme like '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " &
               "   and ( (i.purchaseItem = 1 and i.itemType = 'Items') ) " &
               "Order by itmnme Limit 25 "
        tbl = clsBase.GetSQLQuery(mSQL, CStr(Session("dbName")))

        gvItemList.DataSource = tbl
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Copies the chosen item into the edit popup and fills the price (last purchase price, 0 if
    ''' null), the purchasing unit and a quantity of 1. GridView cells hold HTML-encoded text, hence
    ''' the decoding.
    ''' </summary>
    Protected Sub OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvItemList.SelectedIndexChanged
        Dim mItemCode As String = Replace(gvItemList.SelectedRow.Cells(0).Text, "&#39;", "'")
        Dim mDescription As String = Replace(gvItemList.SelectedRow.Cells(1).Text, "&#39;", "'")

        txtItemCode.Text = HttpUtility.HtmlDecode(mItemCode)
        txtDescription.Text = HttpUtility.HtmlDecode(mDescription)

        Dim tbl As New DataTable
        Dim clsBase As New BasePage
        Dim mSQL As String = ""

        mSQL = "SELECT " &
               " i.itmcode, " &
               "        i.itmnme, " &
               "        i.onhold, " &
               "        ifnull(i.lastPurchasedPrice,0) as unitPrice, " &
               "        i.invntitem, " &
               "        ifnull(i.purchasingUoM,'') as purchasingUoM, " &
               "        i.itmsgrpcod, " &
               "        i.itmsgrpnam, " &
               "        i.firmname" &
               " FROM item i" &
               " Left Join prclst p on i.itmcode=p.itemcode and listname = 'Regular Purchase Price'" &
               " where i.isActive = 1 " &
               "   and ( (i.purchaseItem = 1 and i.itemType = 'Items') ) " &
               "   and  i.itmcode='" & SqlText(Trim(txtItemCode.Text)) & "' "

        tbl = clsBase.GetSQLQuery(mSQL, CStr(Session("dbName")))

        ' Only the first row is used. If the item is inactive or not purchasable, no row comes
        ' back, and price, unit and quantity keep their earlier values.
        For Each dr In tbl.Rows
            txtPrice.Text = FormatNumber(CDbl(dr("unitPrice")), 2)
            txtUom.Text = dr("purchasingUoM")
            txtQty.Text = 1
            Exit For
        Next

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "HidePop", "HideSearchItem(); ShowEditPop();", True)
    End Sub

    ''' <summary>
    ''' Loads a line into the edit popup from the CommandArgument, whose parts sit at fixed
    ''' positions: code, description, qty, price, unit. Quantity and price are shown with two
    ''' decimals.
    ''' </summary>
    Protected Sub EditRecord(sender As Object, e As EventArgs)
        Dim mSQL As String = ""

        Dim clsBase As New BasePage

        Dim str() As String = (TryCast(sender, LinkButton)).CommandArgument.ToString.Split(";"c)

        txtItemCode.Text = str(0)
        txtDescription.Text = str(1)
        txtQty.Text = FormatNumber(CDbl(str(2)), 2)
        txtPrice.Text = FormatNumber(CDbl(str(3)), 2)
        txtUom.Text = str(4)

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "ShowEditPop", "ShowEditPop();", True)
    End Sub

    ''' <summary>
    ''' Changing the payment terms recomputes the delivery date through PopulateDates.
    ''' </summary>
    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub

    ''' <summary>
    ''' Refuses to close while the applied total differs from the required quantity; IsNumeric
    ''' accepts the FormatNumber text. Otherwise it saves the header fields to session first,
    ''' because the redirect reloads the page and drops the posted form values.
    ''' </summary>
    Protected Sub btnSerialPopClose_Click(sender As Object, e As EventArgs) Handles btnSerialPopClose.Click
        If IsNumeric(lblTotalSelected.Text) = True And IsNumeric(txtItemQtyPop.Text) = True Then
            If CDbl(lblTotalSelected.Text) <> CDbl(txtItemQtyPop.Text) Then
                lblSerialPopStat.Text = "The applied quantity does not match with the required quantity."
                ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                Exit Sub
            End If
        End If

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Protected Sub btnSerialPopCancel_Click(sender As Object, e As EventArgs) Handles btnSerialPopCancel.Click
        ' Cancel acts only on an unsaved document. It deletes every row this user holds for the
        ' item and line, then reloads.
        If Trim(CStr(Session("grpotransNo"))) = "" Then
            Dim mSQL As String = ""

            Dim clsBase As New BasePage

            mSQL = "Delete From serialtrans Where " &
                   "itemcode='" & SqlText(Trim(txtItemCodePop.Text)) & "' " &
                   "      and fromModule='GRPO'" &
                   "      and LID='" & SqlText(Trim(txtItemGRPOLID.Text)) & "'" &
                   "      and transno='" & Session("grpotransNo") & "'" &
                   "      and addedByUser = '" & Session("usercd") & "' "
            clsBase.RunSQL(mSQL, CStr(Session("dbName")))

            SaveSession()
            Response.Redirect(Request.Url.AbsoluteUri)
        End If
    End Sub

End Class
