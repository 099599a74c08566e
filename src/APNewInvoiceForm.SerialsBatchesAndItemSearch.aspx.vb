Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.ComponentModel

Partial Public Class APNewInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Lists the serial numbers already stored in serialtrans for one item under the given AP
    ''' transaction and binds them to gvSerial. The item code and transaction number are escaped
    ''' with MySqlHelper.EscapeString before they go into the SQL text.
    ''' </summary>
    Public Sub PopulateSerial(mTransNo As String, mItemCode As String)
        Dim mTable As New DataTable
        Dim APMod As New BasePage
        Dim mySQL As String

        mySQL = "select serialNo, " &
                "       date_format(expirationdate,'%m/%d/%Y') as expirationdate" &
                " From serialtrans " &
                " where itemcode = '" & MySqlHelper.EscapeString(Convert.ToString(mItemCode)) & "' " &
                "   and isActive = '1' " &
                "   and fromModule = 'AP' " &
                "   and transNo = '" & MySqlHelper.EscapeString(Trim(mTransNo)) & "'" &
                " Order by serialNo, dtAdded"


        ' GetSQLQuery runs the statement against the database named in Session("dbName"). BasePage
        ' is created here only to reach that helper.
        mTable = APMod.GetSQLQuery(mySQL, Session("dbName"))

        ''connect to the data grid 
        gvSerial.DataSource = mTable
        gvSerial.DataBind()

        ''show the check box column only for a new transaction
        If Session("transNo") = "" Then
            ' An empty Session("transNo") marks a transaction that is not yet saved, so rows can
            ' be picked through the first column's check box only in that case.
            gvSerial.Columns(0).Visible = True
        Else
            gvSerial.Columns(0).Visible = False
        End If

        'Disable the Add button once the rows equal the requested qty
        If (mTable.Rows.Count = txtItemQtyPop.Text) Then
            ' The row count is compared with the text of txtItemQtyPop, which VB converts for the
            ' comparison. With 3 serials listed and a required qty of 3, the Add button is
            ' disabled; with 2 listed it stays enabled.
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Fills gvSerial for picking serials or batches of an item, then ticks and totals the rows
    ''' that already carry a picked qty. The parameters are untyped, so they arrive as Object and
    ''' are converted where they are used. The status and total labels are cleared first so no
    ''' message from an earlier pick stays on screen.
    ''' </summary>
    Public Sub PopulateSerialAndBatches(mItemCode, mTransNo, mManageItemBy)
        Dim mTable As New DataTable
        Dim IMod As New BasePage
        Dim mySQL As String
        Dim mSQLBatch As String
        Dim totalSelected As Double

        mySQL = ""
        mSQLBatch = ""
        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        ' With no transaction number, the grid offers OSRI stock in the session's warehouse that
        ' has status '0' and a remaining qty above zero, earliest expiration first. The qty column
        ' comes from serialtrans rows this user staged with an empty transNo, so picks saved by
        ' btnAddSerialNoPop_Click show again when the popup is reopened. Serials that were not
        ' picked get 0.
        If Trim(mTransNo) = "" Then
            mySQL = "select serialNo, " &
                    "       date_format(expirationdate,'%m/%d/%Y') as expirationdate," &
                    "       ifNull(remqty, 0) as remqty," &
                    "       ifNull((Select qty " &
                    "               From serialtrans  " &
                    "               where itemcode = '" & MySqlHelper.EscapeString(Convert.ToString(mItemCode)) & "' " &
                    "                  and serialNo = O.serialNo " &
                    "                  and addedByUser = '" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "' " &
                    "                  and isActive = '1' " &
                    "                  and fromModule = 'AP' " &
                    "                  and transNo = '' " &
                    "              ), 0) as qty " &
                    "From OSRI O " &
                    "where itemcode = '" & MySqlHelper.EscapeString(Convert.ToString(mItemCode)) & "' " &
                    "   and `warehousecode` = '" & MySqlHelper.EscapeString(Convert.ToString(Session("fgWarehouseCode"))) & "' " &
                    "   and `status` = '0' " &
                    "   and  ifNull(remqty, 0) > 0 " &
                    mSQLBatch &
                    "Order by expirationdate, dtAdded"
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else
            ' For an existing transaction the grid shows only what serialtrans holds for it. The
            ' Add button is hidden and the grid is disabled, so those picks cannot be changed
            ' here.
            mySQL = "select serialNo, " &
                    "       date_format(expirationdate,'%m/%d/%Y') as expirationdate," &
                    "       ifNull(remqty, 0) as remqty," &
                    "       ifNull(qty, 0) as qty" &
                    " From serialtrans " &
                    " where itemcode = '" & MySqlHelper.EscapeString(Convert.ToString(mItemCode)) & "' " &
                    "   and isActive = '1' " &
                    "   and fromModule = 'AP' " &
                    "   and transNo = '" & MySqlHelper.EscapeString(Trim(mTransNo)) & "'" &
                    " Order by serialNo, dtAdded"
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If

        'get serial and batch info
        mTable = IMod.GetSQLQuery(mySQL, Session("dbName"))

        ''connect to the data grid 
        gvSerial.DataSource = mTable
        gvSerial.DataBind()


        Dim IsChkRowChecked As CheckBox
        Dim SelectedAmnt As String
        totalSelected = 0

        ' Cells(0) holds the chkRow check box and Cells(4) the txtSelected box.
        ' btnAddSerialNoPop_Click reads the same positions, so the grid's column order must stay
        ' as it is.
        For Each rw As GridViewRow In gvSerial.Rows
            If rw.RowType = DataControlRowType.DataRow Then

                ''check if there is a selected qty in a row to check the checkbox
                SelectedAmnt = CType(rw.Cells(4).FindControl("txtSelected"), TextBox).Text
                ' The qty text is compared as a number. A row with qty 2.5 is ticked and adds 2.5
                ' to the total, while a row with 0 stays unticked.
                If SelectedAmnt > 0 Then
                    IsChkRowChecked = CType(rw.Cells(0).FindControl("chkRow"), CheckBox)
                    IsChkRowChecked.Checked = True
                    totalSelected += CDbl(SelectedAmnt)
                End If

                ''check the managed by manage if serial or batch to allow/disallow textbox
                Dim txtSelected As TextBox = CType(rw.Cells(4).FindControl("txtSelected"), TextBox)
                ' The qty of a serial-managed item cannot be edited, while a batch-managed item's
                ' qty can. Any other value of mManageItemBy leaves the box as the markup set it.
                If UCase(mManageItemBy) = "SERIAL" Then
                    txtSelected.Enabled = False
                Else
                    If UCase(mManageItemBy) = "BATCH" Then
                        txtSelected.Enabled = True
                    End If

                End If


            End If
        Next

        ' The total is shown with 6 decimals, the same precision the Add handler checks against.
        lblTotalSelected.Text = FormatNumber(totalSelected, 6)

    End Sub

    ''' <summary>
    ''' Validates the ticked rows, then replaces this user's staged serial or batch picks for the
    ''' item with the ticked ones. Each failed check writes a message to lblSerialPopStat and
    ''' registers ShowSerialPop() so the popup reopens after the postback, and nothing is written to
    ''' the database.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        lblSerialPopStat.Text = ""

        Dim totalSelected As Double
        totalSelected = 0

        ' This first pass only validates. It stops at the first ticked row whose qty is not
        ' numeric or is greater than that row's remaining qty in Cells(3); for example, a
        ' remaining qty of 4 with a selected qty of 5 is rejected.
        For Each rw As GridViewRow In gvSerial.Rows
            If rw.RowType = DataControlRowType.DataRow Then

                Dim IsChkRowChecked As CheckBox
                IsChkRowChecked = CType(rw.Cells(0).FindControl("chkRow"), CheckBox)

                If IsChkRowChecked.Checked = True Then
                    Dim serialNo As String = rw.Cells(1).Text
                    Dim remainingQty As String = rw.Cells(3).Text

                    Dim SelectedAmnt As String
                    SelectedAmnt = CType(rw.Cells(4).FindControl("txtSelected"), TextBox).Text

                    If Not IsNumeric(SelectedAmnt) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & serialNo
                        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    Else
                        If CDbl(SelectedAmnt) > CDbl(remainingQty) Then
                            lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & serialNo & " is greater than the remaining qty."
                            System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                            Exit Sub
                        Else
                            totalSelected += CDbl(SelectedAmnt)
                        End If
                    End If
                End If

            End If
        Next

        lblTotalSelected.Text = FormatNumber(totalSelected, 6)
        ' Rounding to 6 decimals removes floating-point residue from the sum before the exact
        ' comparisons below. For example, 0.1 + 0.2 gives 0.30000000000000004, which rounds to 0.3
        ' and then equals a required qty of 0.3.
        totalSelected = Math.Round(totalSelected, 6)

        ' The total must be above zero and exactly equal to txtItemQtyPop. With a required qty of
        ' 5, a total of 6 is over selected, 4.5 is not equal, and 5 is accepted.
        If totalSelected = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
        Else
            If totalSelected > Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
                lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
                System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            ElseIf totalSelected <> Math.Round(CDbl(txtItemQtyPop.Text), 6) Then
                lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
                System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Else
                Dim mTable As New DataTable
                Dim RMOD As New BasePage
                Dim mySQL As String
                mySQL = ""

                'DELETE FIRST PREVIOUS TRANS 
                mySQL = "Delete From serialtrans " &
                        " Where itemcode = '" & MySqlHelper.EscapeString(txtItemCodePop.Text) & "' " &
                        "   and addedByUser = '" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "' " &
                        "   and isActive = '1' " &
                        "   and fromModule = 'AP' " &
                        "   and transNo = '' "
                ' The delete runs before the inserts, so a repeated Add replaces this user's
                ' earlier staged rows for the item instead of adding to them. It only removes rows
                ' with an empty transNo.
                RMOD.RunSQL(mySQL, Session("dbName"))


                'INSERT SELECTED SERIAL / BATCH NO
                For Each rw As GridViewRow In gvSerial.Rows
                    ' This second pass re-reads the ticked rows, which all passed validation
                    ' above, and inserts one serialtrans row for each.
                    If rw.RowType = DataControlRowType.DataRow Then
                        Dim IsChkRowChecked As CheckBox
                        IsChkRowChecked = CType(rw.Cells(0).FindControl("chkRow"), CheckBox)

                        If IsChkRowChecked.Checked = True Then

                            'get selected values
                            Dim serialNo As String = rw.Cells(1).Text
                            Dim remainingQty As String = rw.Cells(3).Text

                            Dim SelectedAmnt As String
                            SelectedAmnt = CType(rw.Cells(4).FindControl("txtSelected"), TextBox).Text

                            Dim exp As Date?
                            ' A blank or non-date expiration cell is stored as NULL, and a valid
                            ' one is written as yyyy-MM-dd, the form MySQL accepts for a date
                            ' literal. remQty keeps the remaining qty the grid showed when the
                            ' pick was made.
                            If IsDate(rw.Cells(2).Text) Then
                                exp = CDate(rw.Cells(2).Text)
                            Else
                                exp = Nothing
                            End If

                            ''insert in db trans
                            mySQL = "Insert Into serialtrans (" &
                                    "    fromModule," &
                                    "    transNo," &
                                    "    itemCode," &
                                    "    serialNo," &
                                    "    qty," &
                                    "    remQty," &
                                    "    expirationdate," &
                                    "    isActive," &
                                    "    addedByUser," &
                                    "    dtAdded" &
                                    "  ) Values ( " &
                                    "    'AP'," &
                                    "    '" & MySqlHelper.EscapeString(Trim(Session("transNo"))) & "'," &
                                    "    '" & MySqlHelper.EscapeString(Trim(txtItemCodePop.Text)) & "'," &
                                    "    '" & MySqlHelper.EscapeString(Trim(serialNo)) & "'," &
                                    "    '" & CDbl(SelectedAmnt) & "'," &
                                    "    '" & CDbl(remainingQty) & "', " &
                                    "    " & IIf(Not IsNothing(exp), "'" & Format(exp, "yyyy-MM-dd") & "'", "null") & ", " &
                                    "   '1', " &
                                    "   '" & MySqlHelper.EscapeString(Trim(Session("usercd"))) & "', " &
                                    "   now() " &
                                     ")"
                            ' The row is written under Session("transNo"). For a new transaction
                            ' that value is empty, which matches the rows the delete above removes
                            ' and the rows the qty subquery in PopulateSerialAndBatches reads.
                            RMOD.RunSQL(mySQL, Session("dbName"))

                        End If
                    End If
                Next

            End If
        End If

    End Sub

    ''' <summary>
    ''' Searches by the text in txtSearchItem, binds up to 20 matches to gvItemList, then reopens
    ''' the search popup through ShowSearchItem(). Both queries return columns named itmcode and
    ''' itmnme, so the grid binds the same way for either document type.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim myTable As New DataTable
        Dim IMod As New BasePage
        Dim mySQL As String = ""
        Dim docType As String = cboDocType.SelectedValue

        Select Case docType
            Case "Service"
                ' The "Service" document type searches postable accounts in oact by code or name
                ' instead of items. Backslashes are doubled before escaping because MySQL LIKE
                ' treats backslash as its escape character: input a\b becomes a\\\\b in the SQL
                ' text, which LIKE matches as the literal a\b.
                mySQL = "select acctCode as itmcode," &
                    "       acctName as itmnme" &
                    " From oact " &
                    " where Postable = 'Y' " &
                    "    and validFor = 'N' " &
                    "    /*and (acctCode like '4%' or acctCode like '5%' or acctCode like '6%' or acctCode like '7%' or acctCode like '8%')*/ " &
                    "    and (acctCode like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " &
                    "        or acctName like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%')" &
                    "   /*and (cast(left(acctCode,3) as unsigned) < 521 or cast(left(acctCode,3) as unsigned) > 611 )*/ " &
                    " Order by acctCode Limit 20 "

            Case Else
                ' Other document types search sales items by name, by manufacturer description or
                ' by exact item code. The exact match uses = rather than LIKE, so it skips the
                ' backslash doubling.
                mySQL = "select itmnme," &
                   "       itmcode" &
                   " From Item i" &
                   " Left Join manufacturer mf on i.firmcode = mf.code" &
                   " where (itmnme like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " &
                   "        or mf.description like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " &
                   "        or itmcode = '" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text)) & "')" &
                   "    and ( " &
                   "(i.salesItem = 1) " &
                   ")" &
                   " Order by itmnme Limit 20 "

        End Select


        myTable = IMod.GetSQLQuery(mySQL, Session("dbName"))
        gvItemList.DataSource = myTable
        gvItemList.DataBind()

        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Closes the invoice in txtTransNo with one UPDATE. The header gets status Closed with the
    ''' closing time and user, and every line joined to it gets openqty 0. Response.Redirect then
    ''' moves to the invoice list, so nothing after it on this page runs.
    ''' </summary>
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click

        Dim mySQL As String = ""
        Dim basePage As New BasePage

        mySQL = "Update apinvoiceh h" &
            " Left Join apinvoicel l on h.transNo = l.transNo" &
            " Left Join itemBranch B on b.itemcode = l.itemcd and B.brcode = '" & MySqlHelper.EscapeString(Convert.ToString(Session("brcode"))) & "' and B.warehouse = l.wrhse " &
            "Left Join item i on i.itmcode = l.itemcd " &
            "SET " &
            "   h.`status` = 'Closed', " &
            "   h.`dtClosed` = now(), " &
            "   h.`closedByUser` = '" & MySqlHelper.EscapeString(Convert.ToString(Session("usercd"))) & "', " &
            "   h.`closedFromModule` = 'Sales Order', " &
            "   l.`openqty` = '0' " &
            "Where h.transNo='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "

        basePage.RunSQL(mySQL, Session("dbName"))

        Response.Redirect("APNewInvoiceListForm.aspx")
    End Sub

    Protected Sub cboPaymentTerms_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPaymentTerms.SelectedIndexChanged
        ' Each change of payment term passes the newly selected value to PopulateDates.
        PopulateDates(cboPaymentTerms.SelectedValue)
    End Sub

End Class
