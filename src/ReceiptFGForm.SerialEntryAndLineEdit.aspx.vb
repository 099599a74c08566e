Imports System.Data
Imports QTable
Imports QCore
Imports QCore.BaseLib
Imports VB = Microsoft.VisualBasic
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CA = CrystalDecisions.CrystalReports.Engine
Imports CI = CrystalDecisions.Shared
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json


Partial Public Class ReceiptFGForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Fills gvSerial in one of two modes, chosen by mTransNo. When mTransNo is blank, it lists
    ''' OSRI stock for the item in the given warehouse with status '0' and a remaining quantity
    ''' above 0, earliest expiry first. The qty column shows what this user already picked in IR
    ''' serial rows with a blank transaction. When mTransNo is set, it lists that transaction's RP
    ''' serial rows read-only, with the add button hidden and the grid disabled.
    ''' </summary>
    Sub PopulateSerialAndBatches(ByVal mItemCode, ByVal mTransNo, ByVal mManageItemBy, ByVal wrhse)
        Dim DB As New DataTable
        Dim data As New BasePage
        Dim strSQL As String = ""
        Dim strExcludeSerials As String = ""

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        '---Populate Serial that has the same itemcode that is active & the serial no is either not used or alrdy used return qty for this transaction---
        If Trim(mTransNo) = "" Then
            strSQL = "select serialNo,        " & _
                       "date_format(expirationdate,'%m/%d/%Y') as expirationdate,        " & _
                       "ifNull(remqty, 0) as remqty,        " & _
                       "ifNull((Select qty " & _
                       "               From serialtrans  " & _
                       "               where itemcode = '" & SqlText(mItemCode) & "'  " & _
                       "                 and serialNo = O.serialNo  " & _
                       "                 and addedByUser = '" & SqlText(Session("usercd")) & "' " & _
                       "                  and isActive = '1' " & _
                       "                  and fromModule = 'IR' " & _
                       "                  and transNo = '' " & _
                       "              ), 0) as qty " & _
                      "From OSRI O " & _
                      "where itemcode = '" & SqlText(mItemCode) & "' " & _
                      "   and `warehousecode` = '" & SqlText(Trim(wrhse)) & "' " & _
                      "   and `status` = '0' " & _
                      "   and  ifNull(remqty, 0) > 0 " & _
                         strExcludeSerials & _
                      "Order by expirationdate, dtAdded"
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else
            strSQL = "select serialNo,        " & _
                       "date_format(expirationdate,'%m/%d/%Y') as expirationdate,        " & _
                       "ifNull(remqty, 0) as remqty,        " & _
                       "ifNull(qty, 0) as qty " & _
                      "From serialtrans  " & _
                      "where itemcode = '" & SqlText(mItemCode) & "' " & _
                      "   and isActive = '1' " & _
                      "   and fromModule = 'RP' " & _
                      "   and transNo = '" & SqlText(Trim(mTransNo)) & "' " & _
                      "Order by serialNo, dtAdded"
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False

        End If

        DB = data.GetSQLQuery(strSQL, Session("dbName"))

        gvSerial.DataSource = DB
        gvSerial.DataBind()

        ' Rows whose selected quantity is above zero are ticked and added to the total; selections
        ' of 2 and 3.5 give 5.500000 in lblTotalSelected. Serial items keep the selected box
        ' locked, while batch items can change it.
        Dim dblSelectedQty As Double = 0
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim txtSelectedQty As String = CType(row.Cells(4).FindControl("txtSelected"), TextBox).Text
                If txtSelectedQty > 0 Then
                    Dim chkRow As CheckBox = CType(row.Cells(0).FindControl("chkRow"), CheckBox)
                    chkRow.Checked = True

                    dblSelectedQty += txtSelectedQty
                End If


                Dim txtSelected As TextBox = CType(row.Cells(4).FindControl("txtSelected"), TextBox)
                If UCase(mManageItemBy) = "SERIAL" Then
                    txtSelected.Enabled = False
                ElseIf UCase(mManageItemBy) = "BATCH" Then
                    txtSelected.Enabled = True
                End If


            End If
        Next

        lblTotalSelected.Text = FormatNumber(dblSelectedQty, 6)


    End Sub

    ''' <summary>
    ''' Lists the RP serial rows stored for one receipt line, matched by transaction, item and line
    ''' ID. It totals their quantities and sets the popup controls from that total. ActionCommand
    ''' and both add handlers call it after each change, so the buttons follow the rows just stored.
    ''' </summary>
    Sub PopulateSerial(ByVal mTransNo As String, ByVal mItemCode As String, ByVal mLID As String)
        Dim DB As New DataTable
        Dim data As New BasePage
        Dim strSQL As String = ""

        '---Populate Serial that has the same itemcode that is active & the serial no is either not used or alrdy used return qty for this transaction---
        strSQL = "select serialNo,        " & _
                   "qty,        " & _
                   "date_format(expirationdate,'%m/%d/%Y') as expirationdate " & _
                  "From serialtrans  " & _
                  "where itemcode = '" & SqlText(mItemCode) & "' " & _
                  "   and isActive = '1' " & _
                  "   and fromModule = 'RP' " & _
                  "   and transNo = '" & SqlText(Trim(mTransNo)) & "' " & _
                  "   and LID = '" & SqlText(Trim(mLID)) & "' " & _
                  "Order by serialNo, dtAdded"


        DB = data.GetSQLQuery(strSQL, Session("dbName"))

        gvSerial.DataSource = DB
        gvSerial.DataBind()

        ' Column 3 is shown only while the session has no transaction number.
        If Session("transNo") = "" Then
            gvSerial.Columns(3).Visible = True
        Else
            gvSerial.Columns(3).Visible = False
        End If

        Dim dblSelectedQty As Double = 0
        For Each row In DB.Rows
            dblSelectedQty += row("qty")
        Next

        lblTotalSelected.Text = FormatNumber(dblSelectedQty, 6)
        ' Take a required quantity of 10. A total of 10 disables both adding buttons. A total of 4
        ' keeps manual add but disables auto-create. A total of 0 enables both, so auto-create
        ' only runs on a line with no serials yet. txtItemQtyPop must hold a number here, or the
        ' comparison raises an error.
        If dblSelectedQty = txtItemQtyPop.Text Then
            btnAddSerialNoPop.Enabled = False
            btnAutoCreate.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
            If Not dblSelectedQty = 0 Then
                btnAutoCreate.Enabled = False
            Else
                btnAutoCreate.Enabled = True
            End If
        End If

        ' With a transaction number, the popup only offers Close. Without one, it offers Apply,
        ' which is checked in btnSerialPopClose_Click, and Cancel, which deletes the entries.
        If Not Trim(Session("transNo")) = "" Then
            btnSerialPopCancel.Visible = False
            btnSerialPopClose.Text = "Close"
        Else
            btnSerialPopCancel.Visible = True
            btnSerialPopClose.Text = "Apply"
        End If

    End Sub

    ''' <summary>
    ''' Adds one serial or batch row for the line in txtlID. The checks run in order: a serial
    ''' number is required, the quantity must be numeric, and it must not exceed the line quantity.
    ''' Each failure sets the message and re-registers the popup script, so the popup reopens after
    ''' the postback. Only this entry's quantity is compared; the running total is left to
    ''' PopulateSerial and the Apply check.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddSerialNoPop.Click
        Dim DB As New DataTable
        Dim data As New BasePage
        Dim strSQL As String = ""
        Dim dtExpirationDate As Nullable(Of Date)
        ' A date that IsDate accepts is converted using the current culture and later written as
        ' yyyy-MM-dd. Anything else, including a blank box, stores null.
        If IsDate(txtExpirationDate.Text) Then
            dtExpirationDate = txtExpirationDate.Text
        Else
            dtExpirationDate = Nothing
        End If

        If Trim(txtSerialNoPop.Text) = "" Then
            lblSerialPopStat.Text = "Adding Failed! Please enter a serial no."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
        ElseIf Not IsNumeric(txtQtyPop.Text) Then
            lblSerialPopStat.Text = "Adding Failed! Please enter a valid numeric value."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
        ElseIf CDbl(txtQtyPop.Text) > CDbl(txtItemQtyPop.Text) Then
            lblSerialPopStat.Text = "Adding Failed! The qty for this batch must not be greater than the qty indicated for the item."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
        Else
            ' qty and remQty start equal, so the whole entered amount counts as remaining.
            strSQL = "Insert Into serialtrans ( " & _
                     "   fromModule, " & _
                     "   transNo, " & _
                     "   itemCode, " & _
                     "   serialNo, " & _
                     "   qty, " & _
                     "   remQty, " & _
                     "   LID, " & _
                     "   expirationdate, " & _
                     "   isActive, " & _
                     "   addedByUser, " & _
                     "   dtAdded " & _
                     " ) Values (  " & _
                     "   'RP', " & _
                     "   '" & SqlText(Trim(Session("transNo"))) & "', " & _
                     "   '" & SqlText(Trim(txtItemCodePop.Text)) & "', " & _
                     "   '" & SqlText(Trim(txtSerialNoPop.Text)) & "', " & _
                     "   '" & CDbl(txtQtyPop.Text) & "', " & _
                     "   '" & CDbl(txtQtyPop.Text) & "', " & _
                     "   '" & CDbl(txtlID.Text) & "', " & _
                     "    " & IIf(Not IsNothing(dtExpirationDate), "'" & Format(dtExpirationDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                     "   '1', " & _
                     "   '" & SqlText(Trim(Session("usercd"))) & "', " & _
                     "   now() " & _
                     ")"
            data.RunSQL(strSQL, Session("dbName"))

            ' Only the serial box is cleared, so the quantity and date carry over to the next
            ' entry.
            txtSerialNoPop.Text = ""

            Call PopulateSerial(Session("transNo"), Trim(txtItemCodePop.Text), txtlID.Text)
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowSerialPop();", True)
        End If


    End Sub

    ''' <summary>
    ''' Builds serial numbers from a text prefix and a numeric start, keeping the typed width with
    ''' leading zeros. Prefix SN with 007 gives SN007, then SN008. PadLeft never cuts digits, so 99
    ''' with width 2 continues as 100.
    ''' </summary>
    Protected Sub btnAutoCreate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAutoCreate.Click
        Dim DB As New DataTable
        Dim data As New BasePage
        Dim strSQL As String = ""

        If Not IsNumeric(txtNumber.Text) Then
            lblSerialPopStat.Text = "Auto Add Faile! Please enter a valid numeric combination for the numeric section."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        Dim dtExpirationDate As Nullable(Of Date)
        If IsDate(txtExpirationDate.Text) Then
            dtExpirationDate = txtExpirationDate.Text
        Else
            dtExpirationDate = Nothing
        End If


        Dim strSerialNo As String = ""
        Dim intNumericCharCount As Integer = Len(txtNumber.Text)
        Dim dblNumber As Double = txtNumber.Text

        ' txtQtyPop is enabled only for batch items, as set in ActionCommand, so this branch
        ' writes one batch row carrying the whole line quantity. Otherwise the loop writes one row
        ' of quantity 1 per unit: a line quantity of 3 with prefix SN and start 01 creates SN01,
        ' SN02 and SN03.
        If txtQtyPop.Enabled Then


            strSerialNo = txtString.Text & dblNumber.ToString.PadLeft(intNumericCharCount, "0")

            strSQL = "Insert Into serialtrans ( " & _
                    "   fromModule, " & _
                    "   transNo, " & _
                    "   itemCode, " & _
                    "   serialNo, " & _
                    "   qty, " & _
                    "   remqty, " & _
                    "   LID, " & _
                    "   expirationdate, " & _
                    "   isActive, " & _
                    "   addedByUser, " & _
                    "   dtAdded " & _
                    " ) Values (  " & _
                    "   'RP', " & _
                    "   '" & SqlText(Trim(Session("transNo"))) & "', " & _
                    "   '" & SqlText(Trim(txtItemCodePop.Text)) & "', " & _
                    "   '" & SqlText(Trim(strSerialNo)) & "', " & _
                    "   '" & CDbl(txtItemQtyPop.Text) & "', " & _
                     "   '" & CDbl(txtItemQtyPop.Text) & "', " & _
                     "   '" & CDbl(txtlID.Text) & "', " & _
                    "    " & IIf(Not IsNothing(dtExpirationDate), "'" & Format(dtExpirationDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                    "   '1', " & _
                    "   '" & SqlText(Trim(Session("usercd"))) & "', " & _
                    "   now() " & _
                    ")"
            data.RunSQL(strSQL, Session("dbName"))


        Else
            For i As Integer = 1 To txtItemQtyPop.Text


                strSerialNo = txtString.Text & dblNumber.ToString.PadLeft(intNumericCharCount, "0")

                strSQL = "Insert Into serialtrans ( " & _
                        "   fromModule, " & _
                        "   transNo, " & _
                        "   itemCode, " & _
                        "   serialNo, " & _
                        "   qty, " & _
                        "   remqty, " & _
                        "   LID, " & _
                        "   expirationdate, " & _
                        "   isActive, " & _
                        "   addedByUser, " & _
                        "   dtAdded " & _
                        " ) Values (  " & _
                        "   'RP', " & _
                        "   '" & SqlText(Trim(Session("transNo"))) & "', " & _
                        "   '" & SqlText(Trim(txtItemCodePop.Text)) & "', " & _
                        "   '" & SqlText(Trim(strSerialNo)) & "', " & _
                        "   '1', " & _
                        "   '1', " & _
                        "   '" & SqlText(txtlID.Text) & "', " & _
                        "    " & IIf(Not IsNothing(dtExpirationDate), "'" & Format(dtExpirationDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                        "   '1', " & _
                        "   '" & SqlText(Trim(Session("usercd"))) & "', " & _
                        "   now() " & _
                        ")"
                data.RunSQL(strSQL, Session("dbName"))

                dblNumber += 1
            Next
        End If

        ' The generator inputs are cleared. Since the line now has serials, PopulateSerial
        ' disables auto-create.
        txtSerialNoPop.Text = ""
        txtString.Text = ""
        txtNumber.Text = ""

        Call PopulateSerial(Session("transNo"), Trim(txtItemCodePop.Text), txtlID.Text)

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowSerialPop();", True)

    End Sub


    ''' <summary>
    ''' Saves the edit popup when the quantity is numeric. It updates the line's trans type and
    ''' quantity by the ID in txtlID, clears the popup fields and reloads. A non-numeric quantity
    ''' leaves the line unchanged and the page as it is. Serial rows already stored for the line are
    ''' not adjusted here.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveEdit.Click
        Dim DB As New DataTable
        Dim data As New BasePage
        Dim strSQL As String = ""
        Dim dtExpirationDate As Nullable(Of Date)
        dtExpirationDate = Nothing

        If IsNumeric(txtEditIssued.Text) Then
            strSQL = "Update receiptfromproductionl " & _
                        "SET " & _
                        "   transType = '" & SqlText(Trim(cboTransType.SelectedValue)) & "', " & _
                        "   qty = '" & CDbl(txtEditIssued.Text) & "' " & _
                     "where lID = '" & SqlText(Trim(txtlID.Text)) & "' "

            data.RunSQL(strSQL, Session("dbName"))

            txtItemCodePop.Text = ""
            txtItemNamePop.Text = ""
            txtItemQtyPop.Text = ""
            txtlID.Text = ""

            Call SaveSession()
            Response.Redirect(Request.Url.AbsoluteUri)
        Else

        End If

    End Sub

    ''' <summary>
    ''' Acts only when the session has no transaction number. It then deletes every receipt line
    ''' with a blank transaction number added by the current user, in any branch.
    ''' OnSelectedProductIndexChanged relies on this before inserting fresh lines.
    ''' </summary>
    Sub RemoveUnsavedLines()
        Dim strSQL As String = ""
        Dim data As New BasePage

        If Session("transNo") = "" Then
            strSQL = "Delete From receiptfromproductionl " & _
                    "Where transno='" & SqlText(Session("transNo")) & "'" & _
                    "      and addedByuser = '" & SqlText(Session("usercd")) & "' "
            data.RunSQL(strSQL, Session("dbName"))
        End If
    End Sub

    ''' <summary>
    ''' Apply step, run only when no transaction number is in session. When both totals are numeric
    ''' and differ, such as 4 entered of 10 required, the popup reopens with a message. Otherwise
    ''' the session is saved and the page reloads. If either value is not numeric, the check is
    ''' skipped and the page reloads.
    ''' </summary>
    Protected Sub btnSerialPopClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSerialPopClose.Click
        If Trim(Session("transNo")) = "" Then
            If IsNumeric(lblTotalSelected.Text) And IsNumeric(txtItemQtyPop.Text) Then
                If CDbl(lblTotalSelected.Text) <> CDbl(txtItemQtyPop.Text) Then
                    lblSerialPopStat.Text = "The applied quantity does not match with the required quantity."
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                Else

                    Call SaveSession()
                    Response.Redirect(Request.Url.AbsoluteUri)
                End If
            Else

                Call SaveSession()
                Response.Redirect(Request.Url.AbsoluteUri)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Discards the popup's entries when no transaction number is in session. It deletes this
    ''' user's RP serial rows for the item and line ID that have a blank transaction number, then
    ''' reloads.
    ''' </summary>
    Protected Sub btnSerialPopCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSerialPopCancel.Click
        Dim strSQL As String = ""
        Dim data As New BasePage

        If Trim(Session("transNo")) = "" Then
            strSQL = "Delete From serialtrans " & _
                    "Where itemcode='" & SqlText(Trim(txtItemCodePop.Text)) & "' " & _
                    "      and fromModule='RP' " & _
                    "      and LID = '" & SqlText(Trim(txtlID.Text)) & "' " & _
                    "     and transno='" & SqlText(Session("transNo")) & "'" & _
                    "      and addedByUser = '" & SqlText(Session("usercd")) & "' "
            data.RunSQL(strSQL, Session("dbName"))

            Call SaveSession()
            Response.Redirect(Request.Url.AbsoluteUri)
        End If
    End Sub
    Protected Sub gvList_OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' For each data row, it sets the trans type list from its label and fills the warehouse list
    ''' with upper-cased codes. The list holds active warehouses whose name does not contain
    ''' 'variance', main ones first. The warehouse query runs once per row. Header rows are passed
    ''' to ShowAndHideDimension together with gvList.
    ''' </summary>
    Protected Sub OnRowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)
        Dim DB As New DataTable
        Dim data As New BasePage
        Dim strSQL As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim fltItemQty As TextBox = CType(e.Row.FindControl("txtItemQty"), TextBox)
            Dim lblfltItemQty As Label = CType(e.Row.FindControl("lblItemQty"), Label)
            Dim fltUnitPrice As TextBox = CType(e.Row.FindControl("txtUnitPrice"), TextBox)
            Dim lblfltUnitPrice As Label = CType(e.Row.FindControl("lblUnitPrice"), Label)
            Dim lblLineID As Label = CType(e.Row.FindControl("lblLineID"), Label)
            Dim cboGvWarehouse As DropDownList = CType(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim txtOcrCode As TextBox = CType(e.Row.FindControl("txtOcrCode"), TextBox)
            Dim txtOcrCode2 As TextBox = CType(e.Row.FindControl("txtOcrCode2"), TextBox)
            Dim txtOcrCode3 As TextBox = CType(e.Row.FindControl("txtOcrCode3"), TextBox)
            Dim txtOcrCode4 As TextBox = CType(e.Row.FindControl("txtOcrCode4"), TextBox)
            Dim txtOcrCode5 As TextBox = CType(e.Row.FindControl("txtOcrCode5"), TextBox)

            Dim lblWrhse As Label = CType(e.Row.FindControl("lblWrhse"), Label)
            Dim cboTransTypeRow As DropDownList = CType(e.Row.FindControl("cboTransTypeRow"), DropDownList)
            Dim lblTransTypeRow As Label = CType(e.Row.FindControl("lblTransTypeRow"), Label)


            cboTransTypeRow.SelectedValue = lblTransTypeRow.Text

            '--Populate Warehouse begin--
            Dim dtWareHouse As New DataTable
            strSQL = "select ucase(warehouseCode) as warehouseCode " & _
                    "from warehouse " & _
                    "where isactive=1    and (not warehousename like '%variance%' ) " & _
                    "Order by isMain desc, warehouseCode "
            dtWareHouse = data.GetSQLQuery(strSQL, Session("dbName"))

            cboGvWarehouse.DataSource = dtWareHouse
            cboGvWarehouse.DataTextField = "warehouseCode"
            cboGvWarehouse.DataValueField = "warehouseCode"
            cboGvWarehouse.DataBind()
            ' lblWrhse must match one of the upper-cased codes exactly, or the DropDownList raises
            ' an error when the selection is applied.
            cboGvWarehouse.SelectedValue = lblWrhse.Text
            '--Populate Warehouse End--


        ElseIf e.Row.RowType = DataControlRowType.Header Then
            ShowAndHideDimension(e.Row, gvList)

        End If
    End Sub

#If False Then ' a second copy of this member; the build keeps the fuller one
    Private Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function
#End If

End Class
