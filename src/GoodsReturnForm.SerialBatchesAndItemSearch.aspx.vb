Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class GoodsReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Converts the value to text, treating Nothing as an empty string, and passes it through
    ''' MySqlHelper.EscapeString so that quotes and backslashes can sit inside the single-quoted
    ''' literals of the SQL built below.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        Return MySqlHelper.EscapeString(If(value Is Nothing, "", value.ToString()))
    End Function

    ''' <summary>
    ''' Saves the serial/batch picks from the popup grid in two passes. The first pass only
    ''' validates and totals, so nothing is deleted or inserted unless every checked row and the
    ''' grand total pass. The second pass replaces the user's pending GRT rows for this item and
    ''' line with one serialtrans row per checked grid row.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click

        lblSerialPopStat.Text = ""

        Dim totalSelectedQty As Double = 0
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                ' Only checked rows count. An unchecked row's quantity is ignored even if its
                ' textbox holds a number.
                If chkRow.Checked Then
                    Dim serialNo As String = row.Cells(1).Text
                    Dim mRemQty As String = row.Cells(3).Text
                    Dim mSelectedQty As String = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox).Text

                    If Not IsNumeric(mSelectedQty) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " + serialNo
                        ' Each failure re-registers ShowSerialPop so the popup opens again after
                        ' the postback, with the message in lblSerialPopStat.
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    ' Cell 3 holds the remaining quantity in popup units, as computed by
                    ' PopulateSerialAndBatches. A row may not take more than that.
                    If CDbl(mSelectedQty) > CDbl(mRemQty) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " + serialNo + " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    ' mSelectedQty is a string here and is implicitly converted to Double when it
                    ' is added.
                    totalSelectedQty = totalSelectedQty + mSelectedQty
                End If
            End If
        Next

        lblTotalSelected.Text = FormatNumber(totalSelectedQty, 6)
        ' Rounding to 6 places absorbs floating-point drift before the equality test. For example,
        ' picks of 0.1 and 0.2 sum to 0.30000000000000004, which rounds to 0.3 and so matches a
        ' required quantity of 0.3.
        totalSelectedQty = Math.Round(totalSelectedQty, 6)

        ' The total must be non-zero and exactly equal to the required quantity in txtItemQtyPop.
        ' Both an over-selection and an under-selection stop the save with their own message.
        If totalSelectedQty = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        Else
            If totalSelectedQty > Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
                lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
                ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                Exit Sub
            ElseIf totalSelectedQty <> Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
                lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
                ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                Exit Sub
            End If
        End If

        Dim tmpTable As New DataTable
        Dim tmpClass As New BasePage
        Dim tmpSQL As String = ""

        ' Clears the user's previous pending selection for this item and line ID first, so that
        ' saving the popup again replaces the picks instead of adding to them.
        tmpSQL = "Delete From serialtrans  " +
                 "Where itemcode = '" & SqlText(txtItemCodePop.Text) & "'    and addedByUser = '" & Session("usercd") & "' " +
                 "   and LID = '" & SqlText(Me.txtLineIDPop.Text) & "' " +
                 "   and isActive = '1' " +
                 "   and fromModule = 'GRT' " +
                 "   and transNo = '' "

        tmpClass.RunSQL(tmpSQL, Session("dbName"))


        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                If chkRow.Checked Then
                    Dim serialNo As String = row.Cells(1).Text
                    ' A cell that is not a date, such as an empty one, becomes Nothing, and the
                    ' INSERT then writes null for expirationdate.
                    Dim mExpDate = If(IsDate(row.Cells(2).Text), CDate(row.Cells(2).Text), New DateTime?)
                    Dim mRemQty As String = row.Cells(3).Text
                    Dim mSelectedQty As String = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox).Text

                    ' Quantities are stored multiplied by txtItemsPerUnitPop. With 2 selected and
                    ' 12 items per unit, qty is saved as 24. PopulateSerialAndBatches divides by
                    ' the same factor, so the popup shows 2 again.
                    tmpSQL = "Insert Into serialtrans " +
                             "(    LID,    fromModule,    transNo,    itemCode,    serialNo,    qty,    remQty,    expirationdate,    " +
                             "isActive,    addedByUser,    dtAdded  ) Values " +
                             "(     '" & SqlText(Me.txtLineIDPop.Text) & "',    'GRT',    '" & Trim(Session("transNo")) & "',    '" & SqlText(Trim(Me.txtItemCodePop.Text)) & "',    '" & SqlText(Trim(serialNo)) & "',    " +
                             "'" & CDbl(mSelectedQty) * CDbl(txtItemsPerUnitPop.Text) & "',    '" & CDbl(mRemQty) * CDbl(txtItemsPerUnitPop.Text) & "',     " & IIf(Not IsNothing(mExpDate), "'" + Format(mExpDate, "yyyy-MM-dd") + "'", "null") & ", " +
                             "   '1', " +
                             "   '" & Trim(Session("usercd")) & "', " +
                             "   now() " +
                             ")"


                    tmpClass.RunSQL(tmpSQL, Session("dbName"))

                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Fills gvSerial in one of two modes. With a blank mTransNo it lists open stock from OSRI for
    ''' the item and warehouse, with the user's pending picks in the qty column, and allows editing.
    ''' With a transaction number it shows the saved serialtrans rows read-only. txtItemsPerUnitPop
    ''' must already hold a number, because every quantity is divided by it.
    ''' </summary>
    Sub PopulateSerialAndBatches(mItemCode, mTransNo, mManageItemBy, mLineID, mWrhse)
        Dim tmpTable As New DataTable
        Dim tmpClass As New BasePage
        Dim tmpSQL As String = ""
        Dim mItemsPerUnit As String = ""

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        If Trim(mTransNo) = "" Then
            ' Only rows with status 0 and a positive remaining quantity are listed. The earliest
            ' expiration comes first, then the earliest added. The correlated subquery sums the
            ' current user's pending GRT picks per serial number and shows 0 when there are none.
            tmpSQL = "select serialNo, " +
                     "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " +
                     "       (ifNull(remqty, 0) /" & CDbl(Me.txtItemsPerUnitPop.Text) & ") as remqty, " +
                     "       ifNull((Select (sum(qty) /" & CDbl(txtItemsPerUnitPop.Text) & ") " +
                     "               From serialtrans  " +
                     "                where itemcode = '" & SqlText(mItemCode) & "'" +
                     "                   and LID = '" & SqlText(mLineID) & "' " +
                     "                  and serialNo = O.serialNo " +
                     "                  and addedByUser = '" & Session("usercd") & "' " +
                     "                  and isActive = '1' " +
                     "                  and fromModule = 'GRT' " +
                     "                  and transNo = '' " +
                     "             ), 0) as qty " +
                     "From OSRI O " +
                     "where itemcode = '" & SqlText(mItemCode) & "' " +
                     "   and  warehouseCode = '" & SqlText(mWrhse) & "' " +
                     "   and `status` = '0' " +
                     "   and  ifNull(remqty, 0) > 0 " &
                     mItemsPerUnit &
                     "Order by expirationdate, dtAdded"


            ' In selection mode the save button and the grid are enabled. In the saved-transaction
            ' branch both are turned off, so the view is read-only.
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else
            ' Both quantities come from serialtrans itself and are scaled back to popup units.
            tmpSQL = "select serialNo, " +
                     "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " +
                     "       (ifNull(remqty, 0)/" & CDbl(Me.txtItemsPerUnitPop.Text) & ") as remqty, " +
                     "       (ifNull(qty, 0)/" & CDbl(txtItemsPerUnitPop.Text) & ") as qty " +
                     "From serialtrans  " +
                     "where itemcode = '" & SqlText(mItemCode) & "' " +
                     "   and LID = '" & SqlText(Trim(mLineID)) & "' " +
                     "   and isActive = '1' " +
                     "   and fromModule = 'GRT' " +
                     "   and transNo = '" & SqlText(Trim(mTransNo)) & "' " +
                     "Order by serialNo, dtAdded"
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If

        tmpTable = tmpClass.GetSQLQuery(tmpSQL, Session("dbName"))

        gvSerial.DataSource = tmpTable
        gvSerial.DataBind()

        ' For SELECTED CHECKED

        Dim totalSelectedQty As Double = 0
        ' Rebuilds the check state from the bound data. Any row whose txtSelected value is above 0
        ' is checked and added to the total. In saved-transaction mode, rows with zero quantity
        ' are hidden.
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim mSelectedQty As String = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox).Text
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                If CDbl(mSelectedQty) > 0 Then
                    chkRow.Checked = True
                    totalSelectedQty = totalSelectedQty + mSelectedQty
                ElseIf Trim(mTransNo) <> "" Then
                    gvSerial.Rows(row.RowIndex).Visible = False
                End If

                Dim txtSelected As TextBox = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox)

                ' Serial-managed items always take exactly 1 per serial number, so the box is
                ' locked at 1. Batch items stay editable. This runs after the total was taken, so
                ' the total uses the bound quantities, not the forced 1.
                If UCase(mManageItemBy) = "SERIAL" Then
                    txtSelected.Enabled = False
                    txtSelected.Text = 1
                ElseIf UCase(mManageItemBy) = "BATCH" Then
                    txtSelected.Enabled = True
                End If
            End If
        Next

        lblTotalSelected.Text = FormatNumber(totalSelectedQty, 6)
    End Sub


    ''' <summary>
    ''' Searches purchasable items of type 'Items' by name or code substring and reopens the search
    ''' popup with the results.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click

        Dim tmpTable As New DataTable
        Dim tmpClass As New BasePage
        Dim tmpSQL As String = ""

        tmpSQL = "select itmnme," +
              "        itmcode " +
              "From Item i " +
              "where (itmnme like '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " +
              "       OR itmcode LIKE '%" & SqlText(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%') " +
              "   And ( (i.purchaseItem = 1 And i.itemType = 'Items') ) " +
              "Order by itmnme "



        tmpTable = tmpClass.GetSQLQuery(tmpSQL, Session("dbName"))
        gvItemList.DataSource = tmpTable
        gvItemList.DataBind()


        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    Protected Sub OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvItemList.SelectedIndexChanged

        ' GridView cell text is HTML-encoded, so it is decoded before being put into the textboxes
        ' and the query.
        Dim mSelecteditemCode As String = gvItemList.SelectedRow.Cells(0).Text
        Dim mSelectedItemName As String = gvItemList.SelectedRow.Cells(1).Text
        txtItemCode.Text = HttpUtility.HtmlDecode(mSelecteditemCode)
        txtDescription.Text = HttpUtility.HtmlDecode(mSelectedItemName)


        Dim tmpTable As New DataTable
        Dim tmpClass As New BasePage
        Dim tmpSQL As String = ""

        tmpSQL = "SELECT  i.itmcode, " +
                 "        i.itmnme, " +
                 "        i.onhold, " +
                 "        ifnull(i.lastPurchasedPrice,0) as unitPrice, " +
                 "        i.invntitem, " +
                 "        ifnull(i.purchasingUoM,'') as purchasingUoM, " +
                 "        i.itmsgrpcod, " +
                 "        i.itmsgrpnam, " +
                 "        i.firmname " +
                 "FROM item i " +
                 "Left Join prclst p on i.itmcode=p.itemcode and listname = 'Regular Purchase Price' " +
                 "where i.isActive = 1 " +
                 "   and ( (i.purchaseItem = 1 and i.itemType = 'Items') ) " +
                 "   and  i.itmcode='" & SqlText(Trim(HttpUtility.HtmlDecode(mSelecteditemCode))) & "' "

        ' Only the first returned row is used. If the item is inactive or not a purchase item, no
        ' row comes back, and the price and UoM keep their previous values while the code and name
        ' are still replaced.
        tmpTable = tmpClass.GetSQLQuery(tmpSQL, Session("dbName"))

        For Each tmpRow In tmpTable.Rows
            txtPrice.Text = FormatNumber(CDbl(tmpRow("unitPrice")), 6)
            txtUom.Text = tmpRow("purchasingUoM")

            txtQty.Text = 1

            Exit For
        Next

        ' Closes the search popup and opens the line-edit popup in one script.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "HidePop", "HideSearchItem(); ShowEditPop();", True)
    End Sub

    ''' <summary>
    ''' Loads a grid line into the edit popup from the LinkButton's CommandArgument. The argument
    ''' must be code;description;qty;price;uom in that order, and no field may contain a semicolon,
    ''' or the indexes would shift.
    ''' </summary>
    Protected Sub EditRecord(sender As Object, e As EventArgs)
        Dim tmpSQL As String = ""
        Dim tmpClass As New BasePage

        Dim mDetails = (TryCast(sender, LinkButton).CommandArgument).ToString().Split(New Char() {";"c})
        Dim mItemcode As String = mDetails(0)
        Dim mDescription As String = mDetails(1)
        Dim mQty As String = mDetails(2)
        Dim mPrice As String = mDetails(3)
        Dim mUom As String = mDetails(4)

        txtItemCode.Text = mItemcode
        txtDescription.Text = mDescription
        txtQty.Text = FormatNumber(CDbl(mQty), 6)
        txtPrice.Text = FormatNumber(CDbl(mPrice), 6)
        txtUom.Text = mUom

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "ShowEditPop", "ShowEditPop();", True)
    End Sub

    ''' <summary>
    ''' Closes the return. The header is marked Closed with the user and the time, and through the
    ''' left join every line of the same transNo gets openqty 0 in the same UPDATE. The page then
    ''' goes back to the list.
    ''' </summary>
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim mSQL As String = ""
        Dim tmpClass As New BasePage

        mSQL = "Update goodsreturnh h Left Join goodsreturnl l on h.transNo = l.transNo " +
               "SET    h.`status` = 'Closed',    h.`dtClosed` = now(),    h.`closedByUser` = '" & Session("usercd") & "', " +
               "   h.`closedFromModule` = 'Purchase Order', " +
               "   l.`openqty` = '0' " +
               "Where h.transNo='" & SqlText(Trim(txtTransNo.Text)) & "' "

        tmpClass.RunSQL(mSQL, Session("dbName"))

        Response.Redirect("GoodsReturnListForm.aspx")
    End Sub

    ''' <summary>
    ''' Recomputes the dependent dates whenever a different payment term is chosen.
    ''' </summary>
    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        PopulateDates(Me.cboPaymentTerms.SelectedValue)
    End Sub

    ''' <summary>
    ''' Opens the serial/batch popup for a grid line. CommandArgument must carry six
    ''' semicolon-separated fields: code, name, open quantity, manage-by, line ID and warehouse.
    ''' </summary>
    Protected Sub ViewSeialBatch(sender As Object, e As EventArgs)
        Dim tmpSQL As String = ""
        Dim tmpClass As New BasePage
        Dim mDetails = (TryCast(sender, LinkButton).CommandArgument).ToString().Split(New Char() {";"c})
        Dim mItemcode As String = mDetails(0)
        Dim mItemName As String = mDetails(1)
        Dim mOpenQty As String = mDetails(2)
        Dim mManageItemBy As String = mDetails(3)
        Dim mLineID As String = mDetails(4)
        Dim mWarehouseCode As String = mDetails(5)

        ' Items managed by neither serial nor batch get a message, and the popup is not opened.
        If mManageItemBy = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If

        ' These popup fields are what btnAddSerialNoPop_Click reads later to validate the total
        ' and to key the delete and insert.
        txtItemCodePop.Text = mItemcode
        txtItemNamePop.Text = mItemName
        txtItemQtyPop.Text = mOpenQty
        txtLineIDPop.Text = mLineID

        lblSerialPopStat.Text = ""

        PopulateSerialAndBatches(mItemcode, Session("transNo"), mManageItemBy, mLineID, mWarehouseCode)

        ' A startup script runs after the page's elements are rendered, so the popup opens with
        ' the grid already filled.
        ScriptManager.RegisterStartupScript(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)
    End Sub
    ''' <summary>
    ''' Expands or collapses a row's raw-materials panel. The ImageButton's CommandArgument holds
    ''' the next action, Show or Hide, and is swapped along with the icon on each click.
    ''' </summary>
    Protected Sub Show_Hide_ChildGrid(sender As Object, e As EventArgs)
        Dim imgShowHide As ImageButton = (TryCast(sender, ImageButton))
        Dim row As GridViewRow = TryCast(imgShowHide.NamingContainer, GridViewRow)
        If imgShowHide.CommandArgument = "Show" Then
            row.FindControl("pnlRawmaterials").Visible = True
            imgShowHide.CommandArgument = "Hide"
            imgShowHide.ImageUrl = "~/images/minus.png"
            ' The row's DataKeys value is the key passed to DisplayChild. It and the row index are
            ' kept in Session while the row is expanded and set to blank strings when it
            ' collapses.
            Dim bomid As String = gvList.DataKeys(row.RowIndex).Value.ToString()
            Dim gvRawmaterials As GridView = TryCast(row.FindControl("gvRawmaterials"), GridView)
            Session("shownBomID") = bomid
            Session("shownRowIndex") = row.RowIndex
            DisplayChild(row, bomid)
        Else
            row.FindControl("pnlRawmaterials").Visible = False
            imgShowHide.CommandArgument = "Show"
            imgShowHide.ImageUrl = "~/images/plus.png"
            Session("shownBomID") = ""
            Session("shownRowIndex") = ""
        End If
    End Sub

End Class
