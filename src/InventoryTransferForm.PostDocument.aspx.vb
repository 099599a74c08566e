Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls
Imports System.Math
Imports BeldeTix.QuadEnums
Imports Newtonsoft.Json
Partial Class InventoryTransferForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Posts the transfer as one database transaction. It writes the header, then gives the user's
    ''' pending lines and serial picks the transaction number. It takes stock out of the source
    ''' warehouse, adds it to the destination, and records a movement row for each side. Items
    ''' managed by serial or batch also update per-serial stock and movement rows. On success the
    ''' page switches to the read-only posted view. On any error inside the Try, every change is
    ''' rolled back.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click

        Dim base As New BasePage
        Dim strSQL As String = ""
        Dim otable As New DataTable
        ' flagBool keeps the number-check loop running. It turns False as soon as a free number is
        ' found, before posting starts, so a failed post ends the loop and is not retried.
        Dim flagBool As Boolean = True
        ' One Cmd carries every statement in the post. The named parameters added below are bound
        ' once and reused by each insert, update and adapter select that follows.
        Dim Cnn As New MySqlConnection
        Dim Cmd As New MySqlCommand
        Dim trans As MySqlTransaction
        Dim objMsda As MySqlDataAdapter
        Dim dst As DataSet

        ' Nothing is read or written unless ValidateFields returns True, and this method shows no
        ' message in that case.
        If ValidateFields() = True Then
            Do While flagBool = True
                ' The typed number is checked against existing headers through a separate query,
                ' before the transaction opens. If the number is taken, a new one is generated and
                ' the loop checks again.
                strSQL = "Select * From InventoryTransferh where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
                otable = base.GetSQLQuery(strSQL, Session("dbName"))
                If otable.Rows.Count > 0 Then
                    flagBool = True
                    ' The replacement number goes straight into txtTransNo. Every later statement
                    ' reads it through @transNo, so the posted record, the session and the screen
                    ' all use it.
                    txtTransNo.Text = GenerateNewTransNo()
                Else
                    flagBool = False
                    ' Fresh objects for the one pass that posts. objMsda and dst exist before the
                    ' Try, so the Dispose calls in both the success and the error branch have an
                    ' object to act on.
                    Cnn = New MySqlConnection
                    Cmd = New MySqlCommand
                    objMsda = New MySqlDataAdapter
                    dst = New DataSet
                    Cnn = base.GetConnection(Session("dbName"))
                    Cnn.Open()
                    ' ReadCommitted isolation. Every later command is attached to this
                    ' transaction, so the header, line claims, stock changes and movement rows
                    ' commit or roll back together.
                    trans = Cnn.BeginTransaction(IsolationLevel.ReadCommitted)
                    With Cmd
                        .Connection = Cnn
                        .Transaction = trans
                    End With
                    ' These values are bound once. Each MySqlDataAdapter built from Cmd later uses
                    ' the same parameter collection, so @transNo and the warehouse parameters also
                    ' resolve inside the select statements.
                    Cmd.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                    Cmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                    Cmd.Parameters.AddWithValue("@prfNo", Trim(txtPrfNo.Text))
                    ' The warehouse codes come from the dropdowns as they stand at post time. The
                    ' fromWarehouse and wrhse values that AddItem stored on each line are not read
                    ' here.
                    Cmd.Parameters.AddWithValue("@fromWarehouse", cboFromWarehouse.SelectedValue)
                    Cmd.Parameters.AddWithValue("@toWarehouse", cboToWarehouse.SelectedValue)
                    ' An exception anywhere from here up to the commit jumps to the Catch, which
                    ' undoes the whole post.
                    Try
                        '1. HEADER
                        strSQL = "Insert Into InventoryTransferh ( " & _
                                 "transno, " & _
                                 " brcode, " & _
                                 " status, " & _
                                 " transDate, " & _
                                 " documentDate, " & _
                                 " tobrncd, " & _
                                 " tobrnnm, " & _
                                 " fromwarehouse, " & _
                                 " towarehouse, " & _
                                 " remarks, " & _
                                 " ttlqty, " & _
                                 " nobox, " & _
                                 " prfNo " & _
                                 " ) Values ( " & _
                                 " @transNo, " & _
                                 " '" & Session("brcode") & "', " & _
                                 " 'Posted', " & _
                                 " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                 " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                 " '" & Session("brcode") & "', " & _
                                 " '" & Session("brnme") & "', " & _
                                 " @fromWarehouse, " & _
                                 " @toWarehouse, " & _
                                 " @remarks, " & _
                                 " '" & CDbl(lblTotalQty.Text) & "', " & _
                                 " '" & CDbl(txtNoofBox.Text) & "', " & _
                                 " @prfNo " & _
                                 " ) "
                        ' The header is inserted with status 'Posted', and the session branch
                        ' fills both brcode and tobrncd. Both dates are parsed from the textboxes
                        ' with CDate and stored as yyyy-MM-dd. lblTotalQty and txtNoofBox go
                        ' through CDbl, so non-numeric text throws here and the post rolls back.
                        With Cmd
                            .CommandText = strSQL
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With
                        '2. DETAIL
                        strSQL = "Update InventoryTransferl set " & _
                                 "   transno=@transNo, " & _
                                 "   lnstatus='Received'" & _
                                 " where transno=''" & _
                                 "        and lnstatus=''" & _
                                 "        and brcode='" & Session("brcode") & "'" & _
                                 "       and usercd='" & Session("usercd") & "'"
                        ' Claims the pending lines of this branch and user. AddItem inserts lines
                        ' with empty transno and lnstatus, and those blanks mark lines that are
                        ' not yet posted. The claimed lines get the new number and status
                        ' 'Received'.
                        With Cmd
                            .CommandText = strSQL
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With

                        ' Pending serial picks are claimed the same way, matched by module 'IT',
                        ' the active flag and the adding user. Branch is not part of this match.
                        strSQL = "Update serialtrans set " & _
                                 "   transno=@transNo" & _
                                 " where transno=''" & _
                                 "        and fromModule = 'IT'" & _
                                 "        and isActive = '1'" & _
                                 "        and addedByUser='" & Session("usercd") & "'"
                        With Cmd
                            .CommandText = strSQL
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With
                        'INSERT MOVEMENT
                        Dim pubBranch As String = Session("brcode")
                        Dim dttableItems As New DataTable
                        ' onhand is reused within each line. It first holds the source warehouse
                        ' quantity for the outbound movement, then the destination quantity for
                        ' the inbound one.
                        Dim onhand As Double = 0.0
                        ' This select runs on the same transaction, so it sees the lines just
                        ' claimed above even though they are not committed. The left join gives
                        ' the source warehouse on-hand, or 0 when the item has no itembranch row
                        ' there. ManageItemBy becomes 'NONE' when the item record is missing,
                        ' which skips serial handling.
                        strSQL = " Select ifnull(o.stat,0) as stat, " & _
                                 "        t.troutln, " & _
                                 "        ifnull(i.itmnme,'') as itemname, " & _
                                 "        ifnull(i.ManageItemBy,'NONE') as ManageItemBy, " & _
                                 "        ifnull(o.onhand,0) as onhand, " & _
                                 "        t.qty, " & _
                                 "        t.itemcd as itemcode " & _
                                 " From InventoryTransferl t " & _
                                 " Left Join itembranch o on t.itemcd=o.itemcode and o.brcode='" & Session("brcode") & "' and o.warehouse=@fromWarehouse " & _
                                 " Left outer Join Item i on t.itemcd=i.itmcode " & _
                                 " where t.transno=@transNo " & _
                                 "       and t.brcode='" & Session("brcode") & "'"
                        Cmd.CommandText = strSQL
                        ' The 360-second timeout stays set on Cmd for every statement that
                        ' follows, not just this select.
                        Cmd.CommandTimeout = 360
                        ' The new adapter uses Cmd as its select command, so Fill runs on the open
                        ' transaction with the shared parameters. dst is new for this post, so
                        ' Tables(0) holds only this result.
                        objMsda = New MySqlDataAdapter(Cmd)
                        objMsda.Fill(dst)
                        dttableItems = dst.Tables(0)

                        ' Each line goes through the same steps in order: outbound movement,
                        ' source decrement, destination insert or increment, inbound movement,
                        ' then per-serial work when the item is managed by serial or batch.
                        For Each dRow In dttableItems.Rows
                            '############## MOVEMENT ###################
                            onhand = dRow("onhand")
                            ' The outbound movement uses the on-hand read before the decrement,
                            ' and endQty is beginQty minus qty. With 10 on hand and qty 3, the row
                            ' records 10 and 7. Unit price is 0, currency is 'PHP', and serialNo
                            ' is blank at item level.
                            strSQL = "Insert Into InventoryMovement ( " & _
                                               "   itemcode, " & _
                                               "   itemname, " & _
                                               "   fromModule, " & _
                                               "   transno, " & _
                                               "   lineID, " & _
                                               "   InQty, " & _
                                               "   OutQty, " & _
                                               "   unitPrice, " & _
                                               "   CurrencyCode, " & _
                                               "   serialNo, " & _
                                               "   warehouseCode, " & _
                                               "   dtAdded, " & _
                                               "   addedByUser, " & _
                                               "   beginQty, " & _
                                               "   endQty " & _
                                               "   ) Values ( " & _
                                               "   '" & Replace(Trim(dRow("itemcode")), "'", "''") & "', " & _
                                               "   '" & Replace(Trim(dRow("itemname")), "'", "''") & "', " & _
                                               "   'IT', " & _
                                               "   @transNo, " & _
                                               "   '" & dRow("troutln") & "', " & _
                                               "   '0', " & _
                                               "   '" & CDbl(dRow("qty")) & "', " & _
                                               "   '" & 0 & "', " & _
                                               "   'PHP', " & _
                                               "   '', " & _
                                               "   '" & Replace(Trim(cboFromWarehouse.SelectedValue), "'", "''") & "', " & _
                                               "   now(), " & _
                                               "   '" & Session("usercd") & "', " & _
                                               "   '" & onhand & "', " & _
                                               "   '" & (onhand - CDbl(dRow("qty"))) & "' " & _
                                               "  )     "
                            With Cmd
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With

                            ' The decrement is applied in SQL to the stored value, not to the
                            ' value read earlier. When the item has no row for the source
                            ' warehouse, this update matches nothing, and the movement row above
                            ' shows 0 going to minus the qty.
                            strSQL = "Update itemBranch Set " & _
                                     "    onHand = (onhand - " & dRow("qty") & ") " & _
                                     "where itemCode = '" & Replace(dRow("itemcode"), "'", "''") & "' " & _
                                     "   and brcode = '" & Session("brcode") & "'" & _
                                     "   and warehouse = @fromWarehouse"
                            With Cmd
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With

                            Dim dttab As New DataTable
                            Dim dts As New DataSet
                            ' Reads the destination warehouse stock for the same item in the
                            ' session branch. The result decides between inserting a new
                            ' itembranch row and updating the existing one.
                            strSQL = " Select itemcode, " & _
                                     "         ifnull(onhand,0) as onhand " & _
                                     " From itembranch t " & _
                                     " where itemcode='" & Replace(dRow("itemcode"), "'", "''") & "' " & _
                                     "       and brcode='" & Replace(pubBranch, "'", "''") & "'" & _
                                     "       and warehouse = @toWarehouse"
                            Cmd.CommandText = strSQL
                            Cmd.CommandTimeout = 360
                            objMsda = New MySqlDataAdapter(Cmd)
                            objMsda.Fill(dts)
                            dttab = dts.Tables(0)
                            ' With no destination row, one is created holding the line qty, with
                            ' stat '1' and zero committed and on-order. onhand is set to 0 so the
                            ' inbound movement begins at 0.
                            If dttab.Rows.Count = 0 Then
                                onhand = 0.0
                                strSQL = "Insert into itemBranch ( " & _
                                         "itemcode, " & _
                                         " brcode, " & _
                                         " warehouse, " & _
                                         " onHand, " & _
                                         " isComitted, " & _
                                         " onOrder, " & _
                                         " stat " & _
                                         " ) Values ( " & _
                                         " '" & Replace(Trim(dRow("itemcode")), "'", "''") & "', " & _
                                         " '" & Replace(pubBranch, "'", "''") & "', " & _
                                         " '" & Replace(cboToWarehouse.SelectedValue, "'", "''") & "', " & _
                                         " '" & CDbl(dRow("qty")) & "', " & _
                                         " '0', " & _
                                         " '0', " & _
                                         " '1' " & _
                                         " ) "
                                With Cmd
                                    .CommandText = strSQL
                                    .CommandType = CommandType.Text
                                    .ExecuteNonQuery()
                                End With
                            Else
                                ' Item(1) is the onhand column of this select. Its value becomes
                                ' the begin quantity, and then the stored on-hand is increased in
                                ' SQL.
                                onhand = dttab.Rows(0).Item(1)
                                strSQL = "Update itemBranch Set " & _
                                         "    onHand = (onhand + " & dRow("qty") & ") " & _
                                         "where itemCode = '" & Replace(dRow("itemcode"), "'", "''") & "' " & _
                                         "   and brcode = '" & Replace(pubBranch, "'", "''") & "'" & _
                                         "   and warehouse = @toWarehouse"
                                With Cmd
                                    .CommandText = strSQL
                                    .CommandType = CommandType.Text
                                    .ExecuteNonQuery()
                                End With
                            End If

                            ' The inbound movement mirrors the outbound one, with InQty in place
                            ' of OutQty. With 5 already at the destination and qty 3, it records 5
                            ' and 8. A newly created destination row records 0 and 3.
                            strSQL = "Insert Into InventoryMovement ( " & _
                                                "   itemcode, " & _
                                                "   itemname, " & _
                                                "   fromModule, " & _
                                                "   transno, " & _
                                                "   lineID, " & _
                                                "   InQty, " & _
                                                "   OutQty, " & _
                                                "   unitPrice, " & _
                                                "   CurrencyCode, " & _
                                                "   serialNo, " & _
                                                "   warehouseCode, " & _
                                                "   dtAdded, " & _
                                                "   addedByUser, " & _
                                                "   beginQty, " & _
                                                "   endQty " & _
                                                "   ) Values ( " & _
                                                "   '" & Replace(Trim(dRow("itemcode")), "'", "''") & "', " & _
                                                "   '" & Replace(Trim(dRow("itemname")), "'", "''") & "', " & _
                                                "   'IT', " & _
                                                "   @transNo, " & _
                                                "   '" & dRow("troutln") & "', " & _
                                                "   '" & CDbl(dRow("qty")) & "', " & _
                                                "   '0', " & _
                                                "   '" & 0 & "', " & _
                                                "   'PHP', " & _
                                                "   '', " & _
                                                "   '" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "', " & _
                                                "   now(), " & _
                                                "   '" & Session("usercd") & "', " & _
                                                "   '" & onhand & "', " & _
                                                "   '" & (onhand + CDbl(dRow("qty"))) & "' " & _
                                                "  )     "
                            With Cmd
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With
                            '################## RECORD SERIAL ##############
                            If UCase(dRow("ManageItemBy")) <> "NONE" Then
                                ' Serial work runs only when ManageItemBy is not 'NONE', compared
                                ' in upper case. Serial picks are tied to this line by LID equal
                                ' to troutln plus the new transaction number, so each line moves
                                ' only its own serials.
                                Dim dttableSerials As New DataTable
                                Dim dtsSerials As New DataSet
                                '################## MOVEMENT ###################
                                strSQL = "Select serialNo, " & _
                                         "        itemcode, " & _
                                         "        transID, " & _
                                         "        expirationDate, " & _
                                         "        qty, " & _
                                         "        ifnull((select wrhse from arcreditmemol where invlID=S.lid),'') as wrhse From SerialTrans S " & _
                                         " where itemcode='" & Replace(Trim(dRow("itemcode")), "'", "''") & "' " & _
                                         "       and LID = '" & dRow("troutln") & "' " & _
                                         "       and transNo =@transNo"
                                Cmd.CommandText = strSQL
                                Cmd.CommandTimeout = 360
                                objMsda = New MySqlDataAdapter(Cmd)
                                objMsda.Fill(dtsSerials)
                                dttableSerials = dtsSerials.Tables(0)

                                ' For each picked serial, the source OSRI record is reduced and
                                ' the destination record increased. Each side gets its own
                                ' serial-level movement row.
                                For Each dRowSerial In dttableSerials.Rows
                                    '###### MOVEMENT PER SERIAL ########
                                    Dim dtsMove As New DataSet
                                    Dim obTab As New DataTable
                                    ' OnhandSerial starts at 0 for every serial, so a serial with
                                    ' no source record begins its outbound movement at 0.
                                    Dim OnhandSerial As Double = 0.0
                                    ' Finds this serial's record at the source warehouse. Item(1)
                                    ' of the result is remQty, read as 0 when null.
                                    strSQL = "Select serialNo, ifnull(remQty,0) as remQty " & _
                                             " From OSRI  " & _
                                             " where itemcode='" & Replace(Trim(dRow("itemcode")), "'", "''") & "' " & _
                                             "   and serialNo='" & Replace(Trim(dRowSerial("serialNo")), "'", "''") & "' " & _
                                             "   and warehouseCode ='" & Replace(Trim(cboFromWarehouse.SelectedValue), "'", "''") & "' "
                                    Cmd.CommandText = strSQL
                                    Cmd.CommandTimeout = 360
                                    objMsda = New MySqlDataAdapter(Cmd)
                                    objMsda.Fill(dtsMove)
                                    obTab = dtsMove.Tables(0)

                                    ' With no source record, one is inserted with status '0',
                                    ' sysserial set to the line id, and remqty equal to minus the
                                    ' serial qty. A qty of 2 gives remqty -2. An expiration that
                                    ' IsDate rejects is written as SQL null.
                                    If obTab.Rows.Count = 0 Then
                                        Dim dExpiration As Date? = Nothing
                                        If IsDate(dRowSerial("expirationDate")) = True Then
                                            dExpiration = CDate(dRowSerial("expirationDate"))
                                        Else
                                            dExpiration = Nothing
                                        End If
                                        strSQL = "Insert Into osri ( " & _
                                                          "    itemCode, " & _
                                                          "    sysserial, " & _
                                                          "    serialno, " & _
                                                          "    `status`, " & _
                                                          "    brcode, " & _
                                                          "    dtAdded, " & _
                                                          "    isLayAway, " & _
                                                          "    qty, " & _
                                                          "    remqty, " & _
                                                          "    warehousecode, " & _
                                                          "    expirationDate " & _
                                                          "    ) " & _
                                                          "    Values ( " & _
                                                          "        '" & Replace(Trim(dRow("itemcode")), "'", "''") & "', " & _
                                                          "        '" & Replace(Trim(dRow("troutln")), "'", "''") & "', " & _
                                                          "        '" & Replace(Trim(dRowSerial("serialNo")), "'", "''") & "', " & _
                                                          "        '0', " & _
                                                          "        '" & Session("brcode") & "', " & _
                                                          "       now(), " & _
                                                          "       '0', " & _
                                                          "       '" & CDbl(dRowSerial("qty")) & "', " & _
                                                          "       '" & (0 - CDbl(dRowSerial("qty"))) & "', " & _
                                                          "       '" & Replace(Trim(cboFromWarehouse.SelectedValue), "'", "''") & "', " & _
                                                          "      " & IIf(IsNothing(dExpiration) = True, "null", "'" & Format(dExpiration, "yyyy-MM-dd") & "'") & " " & _
                                                          "  )     "
                                        With Cmd
                                            .CommandText = strSQL
                                            .CommandType = CommandType.Text
                                            .ExecuteNonQuery()
                                        End With
                                    Else
                                        ' Otherwise OnhandSerial keeps remQty as it was before the
                                        ' change. The status expression uses the same subtraction
                                        ' as the new remQty, so status is '1' exactly when the
                                        ' result is 0. Example: remQty 1 and qty 1 give 0 and
                                        ' status '1'; remQty 5 and qty 2 give 3 and status '0'.
                                        OnhandSerial = obTab.Rows(0).Item(1)
                                        strSQL = "Update OSRI set " & _
                                                 "    `status`= (case (`remQty` - " & CDbl(dRowSerial("qty")) & ") when 0 then '1' else '0'  end), " & _
                                                 "    `remQty`= (`remQty` - " & CDbl(dRowSerial("qty")) & ") " & _
                                                 " where itemcode='" & Replace(Trim(dRow("itemcode")), "'", "''") & "' " & _
                                                 "   and serialNo='" & Replace(Trim(dRowSerial("serialNo")), "'", "''") & "' " & _
                                                 "   and warehouseCode ='" & Replace(Trim(cboFromWarehouse.SelectedValue), "'", "''") & "' "
                                        With Cmd
                                            .CommandText = strSQL
                                            .CommandType = CommandType.Text
                                            .ExecuteNonQuery()
                                        End With
                                    End If
                                    ' The serial-level outbound movement is booked to the source
                                    ' warehouse. It begins at OnhandSerial and ends at
                                    ' OnhandSerial minus the serial qty, so remQty 5 with qty 2
                                    ' records 5 and 3.
                                    strSQL = "Insert Into serialbatchinventorymovement ( " & _
                                                     "   itemcode, " & _
                                                     "   itemname, " & _
                                                     "   fromModule, " & _
                                                     "   transno, " & _
                                                     "   lineID, " & _
                                                     "   InQty, " & _
                                                     "   OutQty, " & _
                                                     "   unitPrice, " & _
                                                     "   CurrencyCode, " & _
                                                     "   serialNo, " & _
                                                     "   warehouseCode, " & _
                                                     "   dtAdded, " & _
                                                     "   addedByUser, " & _
                                                     "   beginQty, " & _
                                                     "   endQty " & _
                                                     "   ) Values ( " & _
                                                     "   '" & Replace(Trim(dRow("itemcode")), "'", "''") & "', " & _
                                                     "   '" & Replace(Trim(dRow("itemname")), "'", "''") & "', " & _
                                                     "   'IT', " & _
                                                     "   @transNo, " & _
                                                     "   '" & dRow("troutln") & "', " & _
                                                     "   '0', " & _
                                                     "   '" & CDbl(dRowSerial("qty")) & "', " & _
                                                     "   '" & 0 & "', " & _
                                                     "   'PHP', " & _
                                                     "   '" & Replace(Trim(dRowSerial("serialNo")), "'", "''") & "', " & _
                                                     "   '" & Replace(Trim(cboFromWarehouse.SelectedValue), "'", "''") & "', " & _
                                                     "   now(), " & _
                                                     "   '" & Session("usercd") & "', " & _
                                                     "   '" & OnhandSerial & "', " & _
                                                     "   '" & (OnhandSerial - CDbl(dRowSerial("qty"))) & "' " & _
                                                     "  )     "
                                    With Cmd
                                        .CommandText = strSQL
                                        .CommandType = CommandType.Text
                                        .ExecuteNonQuery()
                                    End With

                                    Dim obTold As New DataSet
                                    Dim obTold1 As New DataTable
                                    ' Reset so that a missing destination record starts the
                                    ' inbound movement at 0 instead of carrying over the source
                                    ' value.
                                    OnhandSerial = 0.0
                                    ' The same lookup as the source side, now against the
                                    ' destination warehouse code.
                                    strSQL = "Select serialNo, ifnull(remQty,0) as remQty " & _
                                             " From OSRI  " & _
                                             " where itemcode='" & Replace(Trim(dRow("itemcode")), "'", "''") & "' " & _
                                             "   and serialNo='" & Replace(Trim(dRowSerial("serialNo")), "'", "''") & "' " & _
                                             "   and warehouseCode ='" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "' "
                                    Cmd.CommandText = strSQL
                                    Cmd.CommandTimeout = 360
                                    objMsda = New MySqlDataAdapter(Cmd)
                                    objMsda.Fill(obTold)
                                    obTold1 = obTold.Tables(0)

                                    ' With no destination record, a new one holds qty and remqty
                                    ' both equal to the serial qty, with status '0'. Expiration is
                                    ' handled as on the source side.
                                    If obTold1.Rows.Count = 0 Then
                                        Dim dExpiration As Date? = Nothing
                                        If IsDate(dRowSerial("expirationDate")) = True Then
                                            dExpiration = CDate(dRowSerial("expirationDate"))
                                        Else
                                            dExpiration = Nothing
                                        End If
                                        strSQL = "Insert Into osri ( " & _
                                                          "    itemCode, " & _
                                                          "    sysserial, " & _
                                                          "    serialno, " & _
                                                          "    `status`, " & _
                                                          "    brcode, " & _
                                                          "    dtAdded, " & _
                                                          "    isLayAway, " & _
                                                          "    qty, " & _
                                                          "    remqty, " & _
                                                          "    warehousecode, " & _
                                                          "    expirationDate " & _
                                                          "    ) " & _
                                                          "    Values ( " & _
                                                          "        '" & Replace(Trim(dRow("itemcode")), "'", "''") & "', " & _
                                                          "        '" & Replace(Trim(dRow("troutln")), "'", "''") & "', " & _
                                                          "        '" & Replace(Trim(dRowSerial("serialNo")), "'", "''") & "', " & _
                                                          "        '0', " & _
                                                          "        '" & Session("brcode") & "', " & _
                                                          "       now(), " & _
                                                          "       '0', " & _
                                                          "       '" & CDbl(dRowSerial("qty")) & "', " & _
                                                          "       '" & CDbl(dRowSerial("qty")) & "', " & _
                                                          "       '" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "', " & _
                                                          "      " & IIf(IsNothing(dExpiration) = True, "null", "'" & Format(dExpiration, "yyyy-MM-dd") & "'") & " " & _
                                                          "  )     "
                                        With Cmd
                                            .CommandText = strSQL
                                            .CommandType = CommandType.Text
                                            .ExecuteNonQuery()
                                        End With
                                    Else
                                        ' For an existing destination record, remQty is increased.
                                        ' Status becomes '1' only when the sum is 0, so adding a
                                        ' positive qty to a remainder of 0 or more sets it to '0'.
                                        OnhandSerial = obTold1.Rows(0).Item(1)
                                        strSQL = "Update OSRI set " & _
                                                 "    `status`= (case (`remQty` + " & CDbl(dRowSerial("qty")) & ") when 0 then '1' else '0'  end), " & _
                                                 "    `remQty`= (`remQty` + " & CDbl(dRowSerial("qty")) & ") " & _
                                                 " where itemcode='" & Replace(Trim(dRow("itemcode")), "'", "''") & "' " & _
                                                 "   and serialNo='" & Replace(Trim(dRowSerial("serialNo")), "'", "''") & "' " & _
                                                 "   and warehouseCode ='" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "' "
                                        With Cmd
                                            .CommandText = strSQL
                                            .CommandType = CommandType.Text
                                            .ExecuteNonQuery()
                                        End With
                                    End If
                                    ' The serial-level inbound movement is booked to the
                                    ' destination warehouse. It ends at OnhandSerial plus the
                                    ' serial qty, so an existing remainder of 1 with qty 2 records
                                    ' 1 and 3.
                                    strSQL = "Insert Into serialbatchinventorymovement ( " & _
                                                        "   itemcode, " & _
                                                        "   itemname, " & _
                                                        "   fromModule, " & _
                                                        "   transno, " & _
                                                        "   lineID, " & _
                                                        "   InQty, " & _
                                                        "   OutQty, " & _
                                                        "   unitPrice, " & _
                                                        "   CurrencyCode, " & _
                                                        "   serialNo, " & _
                                                        "   warehouseCode, " & _
                                                        "   dtAdded, " & _
                                                        "   addedByUser, " & _
                                                        "   beginQty, " & _
                                                        "   endQty " & _
                                                        "   ) Values ( " & _
                                                        "   '" & Replace(Trim(dRow("itemcode")), "'", "''") & "', " & _
                                                        "   '" & Replace(Trim(dRow("itemname")), "'", "''") & "', " & _
                                                        "   'IT', " & _
                                                        "   @transNo, " & _
                                                        "   '" & dRow("troutln") & "', " & _
                                                        "   '" & CDbl(dRowSerial("qty")) & "', " & _
                                                        "   '0', " & _
                                                        "   '" & 0 & "', " & _
                                                        "   'PHP', " & _
                                                        "   '" & Replace(Trim(dRowSerial("serialNo")), "'", "''") & "', " & _
                                                        "   '" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "', " & _
                                                        "   now(), " & _
                                                        "   '" & Session("usercd") & "', " & _
                                                        "   '" & OnhandSerial & "', " & _
                                                        "   '" & (OnhandSerial + CDbl(dRowSerial("qty"))) & "' " & _
                                                        "  )     "
                                    With Cmd
                                        .CommandText = strSQL
                                        .CommandType = CommandType.Text
                                        .ExecuteNonQuery()
                                    End With
                                Next
                            End If
                        Next

                        ' None of the header, line, serial or stock changes above are visible to
                        ' other connections until this commit.
                        trans.Commit()
                        objMsda.Dispose()
                        Cmd.Dispose()
                        Cnn.Close()
                        ' The session number is stored before GetPrintLayout, which builds the
                        ' print links from Session("transNo"). The steps that follow repeat
                        ' LoadData's branch for an existing transaction, leaving the page in its
                        ' read-only posted view.
                        Session("transNo") = txtTransNo.Text
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Posted"
                        InitializeSession()
                        ViewData()
                        GetPrintLayout()
                        btnPost.Visible = False
                        btnCancel.Visible = False
                        ' The status is read after ViewData has run, so the print button follows
                        ' the status ViewData loaded.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        ' The Add New button is made visible only when CreateButtons has placed it
                        ' in ActionPanel; otherwise the lookup finds nothing and is skipped.
                        Dim LLL As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(LLL) Then
                            LLL.Visible = True
                        End If
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False
                        ' PopulateItems runs last, after the session and status have been updated
                        ' for the posted record.
                        PopulateItems()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                    Catch ex As Exception
                        ' Rollback runs only while the connection is open. It undoes the header,
                        ' the line and serial claims, the stock changes and the movement rows
                        ' together, so the lines keep their blank transno and remain pending.
                        If Cnn.State = ConnectionState.Open Then trans.Rollback()
                        objMsda.Dispose()
                        Cmd.Dispose()
                        Cnn.Close()
                        ' flagBool was set to False before the Try, so the loop ends after this
                        ' message and the post is not attempted again.
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            Loop

        End If

    End Sub


End Class
