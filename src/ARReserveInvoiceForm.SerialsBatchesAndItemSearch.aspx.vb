' Drives three popups of the invoice page: choosing serial or batch numbers for an item, searching
' items or accounts, and cancelling the invoice. PopulateSerialAndBatches fills gvSerial in one of
' two modes. With no transaction number, it lists stock rows from OSRI together with the current
' user's pending picks. With a transaction number, it lists the saved 'DEL' rows read-only.
' btnAddSerialNoPop_Click reads the same grid cells by position, checks the picks against the
' required quantity in txtItemQtyPop, and rewrites the user's pending 'ARI' rows in serialtrans.
' btnClose_Click undoes the invoice's effect on sales orders and marks it cancelled inside one
' MySQL transaction.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore.Base
Imports System.Net.Mail
Imports System.Math
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient


Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Lists the serials already saved for a transaction and item under module 'DEL', binds them to
    ''' gvSerial, and adjusts column visibility and the add button from session and quantity state.
    ''' </summary>
    Public Sub PopulateSerial(ByVal mTransNo As String, ByVal mItemCode As String)
        Dim lTabl As DataTable = New DataTable
        Dim pubDb As New BasePage
        Dim lQuery As String = ""

        ' Only active rows are listed, ordered by serialNo and then dtAdded; a Nothing item code
        ' is sent as an empty string.
        lQuery = "select serialNo, " & _
                "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " & _
                "From serialtrans " & _
                " where itemcode = '" & MySqlHelper.EscapeString(If(mItemCode, "")) & "' " & _
                "   and isActive = '1' " & _
                "   and fromModule = 'DEL' " & _
                "   and transNo = '" & MySqlHelper.EscapeString(Trim(mTransNo)) & "' " & _
                "Order by serialNo, dtAdded"

        lTabl = pubDb.GetSQLQuery(lQuery, Session("dbName"))

        gvSerial.DataSource = lTabl
        gvSerial.DataBind()

        ' Grid column 2 is shown only while the session has no transaction number.
        If Session("transNo") = "" Then
            gvSerial.Columns(2).Visible = True
        Else
            gvSerial.Columns(2).Visible = False
        End If

        ' Rows.Count is compared numerically with the quantity text. For example, 3 rows against a
        ' required "3" disables the add button, because every needed serial is already present.
        If lTabl.Rows.Count = txtItemQtyPop.Text Then
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If
    End Sub


    ''' <summary>
    ''' Parameters are untyped, so each one is converted before it is escaped or upper-cased.
    ''' mTransNo picks the mode: blank means an editable pick list from stock, otherwise a read-only
    ''' view of the saved rows.
    ''' </summary>
    Public Sub PopulateSerialAndBatches(ByVal mItemCode, ByVal mTransNo, ByVal mManageItemBy)
        Dim lTabl As DataTable = New DataTable
        Dim pubDb As New BasePage
        Dim lQuery As String = ""
        Dim lAddQuery As String = ""

        ' Status and total labels are cleared so that messages from an earlier popup do not carry
        ' over.
        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        ' Stock rows come from OSRI in the session warehouse with status '0' and a positive
        ' remaining quantity. The correlated subquery fills qty with what this user already picked
        ' for the serial in pending 'ARI' rows (transNo ''), so reopening the popup restores
        ' earlier picks, or 0 if there are none. Ordering by expirationdate puts the
        ' earliest-expiring stock first.
        If Trim(mTransNo) = "" Then
            lQuery = "select serialNo, " & _
                        "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                        "       ifNull(remqty, 0) as remqty, " & _
                        "       ifNull((Select qty " & _
                        "               From serialtrans " & _
                        "                where itemcode = '" & MySqlHelper.EscapeString(Convert.ToString(mItemCode)) & "' " & _
                        "                  and serialNo = O.serialNo " & _
                        "                  and addedByUser = '" & Session("usercd") & "' " & _
                        "                  and isActive = '1' " & _
                        "                  and fromModule = 'ARI' " & _
                        "                  and transNo = '' " & _
                        "              ), 0) as qty " & _
                        "From OSRI O " & _
                        "where itemcode = '" & MySqlHelper.EscapeString(Convert.ToString(mItemCode)) & "' " & _
                        "   and `warehousecode` = '" & Session("fgWarehouseCode") & "' " & _
                        "   and `status` = '0' " & _
                        "   and  ifNull(remqty, 0) > 0 " & _
                        lAddQuery & _
                        "Order by expirationdate, dtAdded"

            ' The draft mode keeps the grid and the add button usable so picks can be changed.
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else
            ' The saved mode reads the 'DEL' rows for this transaction, including their stored qty
            ' and remqty.
            lQuery = "select serialNo, " & _
                    "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                    "       ifNull(remqty, 0) as remqty, " & _
                    "       ifNull(qty, 0) as qty " & _
                    "From serialtrans " & _
                    " where itemcode = '" & MySqlHelper.EscapeString(Convert.ToString(mItemCode)) & "' " & _
                    "   and isActive = '1' " & _
                    "   and fromModule = 'DEL' " & _
                    "   and transNo = '" & MySqlHelper.EscapeString(Trim(mTransNo)) & "' " & _
                    "Order by serialNo, dtAdded"

            ' Saved picks are view-only, so both the grid and the add button are locked.
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If


        lTabl = pubDb.GetSQLQuery(lQuery, Session("dbName"))

        gvSerial.DataSource = lTabl
        gvSerial.DataBind()

        Dim lsumSelected As Double = 0

        ' Every row whose txtSelected value is above zero is checked and added to the total. For
        ' example, picks of 2.5 and 1.5 give a total of 4.000000.
        For Each Row As GridViewRow In gvSerial.Rows
            If Row.RowType = DataControlRowType.DataRow Then
                Dim lvalue As String = CType(Row.Cells(4).FindControl("txtSelected"), TextBox).Text
                If lvalue > 0 Then
                    Dim lChk As CheckBox = CType(Row.Cells(0).FindControl("chkRow"), CheckBox)
                    lChk.Checked = True
                    lsumSelected += lvalue
                End If

                Dim lQtyRem As TextBox = CType(Row.Cells(4).FindControl("txtSelected"), TextBox)
                ' Serial-managed items keep their quantity fixed; batch-managed items allow
                ' editing. Any other value leaves the textbox's enabled state as it was.
                If UCase(mManageItemBy) = "SERIAL" Then
                    lQtyRem.Enabled = False
                Else
                    If UCase(mManageItemBy) = "BATCH" Then
                        lQtyRem.Enabled = True
                    End If
                End If
            End If
        Next

        ' The total is shown with six decimals, matching the precision that
        ' btnAddSerialNoPop_Click rounds to.
        lblTotalSelected.Text = FormatNumber(lsumSelected, 6)

    End Sub

    ''' <summary>
    ''' Works in two passes over gvSerial. The first validates every checked row and the total; the
    ''' second writes rows. Nothing is deleted or inserted unless every check passes.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        Dim lSumSelected As Double = 0
        Dim lQuery As String

        lblSerialPopStat.Text = ""

        For Each Row As GridViewRow In gvSerial.Rows
            If Row.RowType = DataControlRowType.DataRow Then
                Dim Chk As CheckBox = CType(Row.Cells(0).FindControl("chkRow"), CheckBox)
                If Chk.Checked = True Then
                    ' Cells are read by position: 1 is the serial, 2 the expiration date, 3 the
                    ' remaining quantity, and 4 holds the txtSelected box. The grid's column order
                    ' must stay in step with this.
                    Dim lserialNo As String = Row.Cells(1).Text
                    Dim lremQty As String = Row.Cells(3).Text
                    Dim lSelectedQty As String = CType(Row.Cells(4).FindControl("txtSelected"), TextBox).Text

                    ' Each failure re-registers ShowSerialPop() because the postback closes the
                    ' popup; without it, the message would not be visible.
                    If Not IsNumeric(lSelectedQty) OrElse CDbl(lSelectedQty) < 0 Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & lserialNo
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    ' For example, a remaining quantity of 5 with 6 selected is rejected.
                    If CDbl(lSelectedQty) > CDbl(lremQty) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & lserialNo & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    lSumSelected += lSelectedQty
                End If
            End If

        Next

        ' Rounding removes Double residue. For example, 0.1 + 0.2 gives 0.30000000000000004, which
        ' becomes 0.3 and then matches a required 0.3 in the equality check below.
        lSumSelected = Round(lSumSelected, 6)
        lblTotalSelected.Text = FormatNumber(lSumSelected, 6)

        ' The total must be above zero and exactly equal to txtItemQtyPop. With 10 required, a
        ' total of 12 reports over-selection and 8 reports a mismatch.
        If lSumSelected = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        If lSumSelected > txtItemQtyPop.Text Then
            lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        If lSumSelected <> txtItemQtyPop.Text Then
            lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        Dim lDt As New DataTable
        Dim pubDB As New BasePage

        lQuery = ""
        ' All of the user's pending picks for this item are removed first, so saving again
        ' replaces the earlier selection instead of adding duplicates.
        lQuery = "Delete From serialtrans " & _
                " Where itemcode = '" & MySqlHelper.EscapeString(txtItemCodePop.Text) & "' " & _
                "   and addedByUser = '" & Session("usercd") & "' " & _
                "   and isActive = '1' " & _
                "   and fromModule = 'ARI' " & _
                "   and transNo = '' "

        pubDB.RunSQL(lQuery, Session("dbName"))

        For Each Row As GridViewRow In gvSerial.Rows
            If Row.RowType = DataControlRowType.DataRow Then
                Dim Chk As CheckBox = CType(Row.Cells(0).FindControl("chkRow"), CheckBox)
                If Chk.Checked = True Then
                    ' Expiration comes from the grid cell text; anything that does not parse as a
                    ' date is stored as SQL null.
                    Dim lexpDate As Nullable(Of Date)
                    Dim lserialNo As String = Row.Cells(1).Text
                    Dim lremQty As String = Row.Cells(3).Text
                    Dim lSelectedQty As String = CType(Row.Cells(4).FindControl("txtSelected"), TextBox).Text

                    If IsDate(Row.Cells(2).Text) Then
                        lexpDate = CType(Row.Cells(2).Text, Date)
                    Else
                        lexpDate = Nothing
                    End If

                    ' One active 'ARI' row is written per checked grid row. qty is the picked
                    ' amount, remQty is the remaining quantity shown at selection time, and
                    ' transNo and addedByUser come from the session.
                    lQuery = "Insert Into serialtrans (" & _
                            "    fromModule," & _
                            "    transNo," & _
                            "    itemCode," & _
                            "    serialNo," & _
                            "    qty," & _
                            "    remQty," & _
                            "    expirationdate," & _
                            "    isActive," & _
                            "    addedByUser," & _
                            "    dtAdded" & _
                            "  ) Values (" & _
                            "     'ARI'," & _
                            "    '" & Trim(Session("transNo")) & "'," & _
                            "    '" & MySqlHelper.EscapeString(Trim(txtItemCodePop.Text)) & "'," & _
                            "    '" & MySqlHelper.EscapeString(Trim(lserialNo)) & "'," & _
                            "    '" & CType(lSelectedQty, Double) & "'," & _
                            "    '" & CType(lremQty, Double) & "',     " & _
                                    IIf(Not IsNothing(lexpDate), "'" & Format(lexpDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                            "   '1', " & _
                            "   '" & Trim(Session("usercd")) & "', " & _
                            "   now() " & _
                            ")"

                    pubDB.RunSQL(lQuery, Session("dbName"))

                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Searches for at most 20 matches and shows them in gvItemList. The "Service" document type
    ''' searches postable accounts with validFor 'N' by code or name; every other type searches
    ''' sales items by name, manufacturer description, or exact item code.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim lDT As New DataTable
        Dim pubDB As New BasePage
        Dim str As String = ""

        Dim ldocType As String = cboDocType.SelectedValue

        Select Case ldocType
            Case = "Service"
                ' Backslashes are doubled before escaping, so that after MySQL unescapes the
                ' string literal, the LIKE pattern still holds an escaped backslash that matches a
                ' literal one. The exact-code comparison uses '=', so it skips this step.
                str = "select acctCode as itmcode, " & _
                      "       acctName as itmnme " & _
                      "From oact " & _
                      " where Postable = 'Y' " & _
                      "    and validFor = 'N' " & _
                      "    /*and (acctCode like '4%' or acctCode like '5%' or acctCode like '6%' or acctCode like '7%' or acctCode like '8%')*/ " & _
                      "    and (acctCode like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " & _
                      "        or acctName like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%') " & _
                      "   /*and (cast(left(acctCode,3) as unsigned) < 521 or cast(left(acctCode,3) as unsigned) > 611 ) */ " & _
                      "Order by acctCode " & _
                      "Limit 20 "

            Case Else
                str = "select itmnme, " & _
                      "       itmcode " & _
                      "From Item i " & _
                      "Left Join manufacturer mf on i.firmcode = mf.code" & _
                      " where (itmnme like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " & _
                      "   or mf.description like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " & _
                      "        or itmcode = '" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text)) & "') " & _
                      "   and ( (i.salesItem = 1) ) " & _
                      "Order by itmnme " & _
                      "Limit 20 "


        End Select

        lDT = pubDB.GetSQLQuery(str, Session("dbName"))

        gvItemList.DataSource = lDT
        gvItemList.DataBind()

        ' Re-registering ShowSearchItem() reopens the search popup after the postback so the
        ' results can be seen.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Cancels the invoice in txtTransNo. Sales-order quantities are restored and the invoice
    ''' status is changed on a single transaction, and only when the session user code is "manager".
    ''' </summary>
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Dim strQuery As String = ""
        Dim conn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim trans As MySqlTransaction
        Dim adapter As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim pubDB As New BasePage
        Dim dt As New DataTable
        Dim lbasedTransNo As String = ""

        conn = pubDB.GetConnection(Session("dbName"))
        conn.Open()
        ' ReadCommitted transaction shared by every UPDATE below through cmd, so the order-line,
        ' order-header and invoice changes commit or roll back together.
        trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
        With cmd
            .Connection = conn
            .Transaction = trans
        End With

        Try
            If Session("usercd") = "manager" Then
                strQuery = "SELECT itemcd, " & _
                           "       qty, " & _
                           "       openQty, " & _
                           "       basedFrom, " & _
                           "       basedTransNo " & _
                           "FROM invoicel WHERE transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "

                ' The invoice lines are read through GetSQLQuery rather than cmd, so this read
                ' runs apart from trans.
                dt = pubDB.GetSQLQuery(strQuery, Session("dbName"))
                If dt.Rows.Count > 0 Then
                    ' The sales-order header to reopen is taken from the first invoice line's
                    ' basedTransNo only.
                    lbasedTransNo = dt.Rows(0)("basedTransNo").ToString
                    For Each r As Object In dt.Rows
                        ' Each line based on a sales order returns its quantity to that order
                        ' line. For example, an openQty of 6 and an invoiced qty of 4 give 10.
                        If r("basedFrom") = "SO" Then
                            strQuery = "UPDATE salesorderl SET openQty = (openQty + " & CDbl(r("qty")) & ") WHERE transNo = '" & MySqlHelper.EscapeString(Convert.ToString(r("basedTransNo"))) & "' " & _
                                        "AND itemcd = '" & MySqlHelper.EscapeString(Convert.ToString(r("itemcd"))) & "' "
                            With cmd
                                .CommandText = strQuery
                                .CommandType = CommandType.Text
                                .CommandTimeout = 360
                                .ExecuteNonQuery()
                            End With
                        End If
                    Next


                    strQuery = "UPDATE salesorderh SET status = 'Open' WHERE transNo = '" & MySqlHelper.EscapeString(lbasedTransNo) & "' "
                    With cmd
                        .CommandText = strQuery
                        .CommandType = CommandType.Text
                        .CommandTimeout = 360
                        .ExecuteNonQuery()
                    End With

                    strQuery = "UPDATE invoiceh SET status = 'Cancelled' WHERE transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
                    With cmd
                        .CommandText = strQuery
                        .CommandType = CommandType.Text
                        .CommandTimeout = 360
                        .ExecuteNonQuery()
                    End With
                End If

                ' The commit and the success message also happen when the invoice has no lines; in
                ' that case no row is changed.
                trans.Commit()
                adapter.Dispose()
                cmd.Dispose()
                conn.Close()

                ShowPopupMessage("Transaction " & Trim(txtTransNo.Text) & " Cancelled Successfully. ", "Cancelled")
                ' ViewData reloads the page data, and the close button is hidden so the same
                ' invoice cannot be cancelled twice from this view.
                ViewData()
                btnClose.Visible = False
            Else
                ' Users who are not authorized get a rollback; no statement has run on trans at
                ' this point.
                trans.Rollback()
                adapter.Dispose()
                cmd.Dispose()
                conn.Close()
                ShowPopupMessage("You are not authorized to cancel this document.", "Authorization Error")
            End If

        Catch ex As Exception
            ' Rollback is tried only while the connection is open; cleanup and the error message
            ' run in every case.
            If conn.State = ConnectionState.Open Then trans.Rollback()
            adapter.Dispose()
            cmd.Dispose()
            conn.Close()
            ShowPopupMessage("Error Cancelling document. " & ex.Message, "Error")

        End Try

    End Sub

    ''' <summary>
    ''' Changing payment terms recalculates the dates through PopulateDates using the selected term
    ''' value.
    ''' </summary>
    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        PopulateDates(cboPaymentTerms.SelectedValue)

    End Sub

End Class
