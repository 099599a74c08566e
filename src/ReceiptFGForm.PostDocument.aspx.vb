' Posts a receipt of finished goods from a production order. When the form validates, it loads the
' order header and picks a receipt number not yet used in receiptfromproductionh. It then does the
' whole posting inside one MySQL transaction on a single command object. Inside that transaction
' it writes the receipt header, stamps the user's unposted detail lines and RP serial records with
' the new number, and then walks each detail line. For each line it adds the quantity to the
' order's counters, to branch/warehouse and item stock, and, for tracked items, to per-serial
' records in OSRI. On success it commits and switches the page to its posted, read-only state; on
' any exception it rolls everything back and shows an error popup.
Imports MySql.Data.MySqlClient
Imports QCore.BaseClass

Partial Public Class ReceiptFGForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Every statement after the number check shares one connection, one command and one
    ''' transaction. The command's parameters are cleared before each new statement, so values bound
    ''' for one statement do not carry into the next.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim obj As New BasePage
        Dim sql As String

        ' When ValidateFields returns False, nothing is read or written.
        If ValidateFields() = True Then
            sql = ""
            Dim currPO As New System.Data.DataTable
            ' Loads the production order named in txtProductionOrder; its warehouse, production
            ' type, BOM, date and planned quantity become the receipt header values. The item join
            ' is a left join, so an order whose product has no item row still returns, with itmnme
            ' as an empty string.
            sql = "select    p.transno,    p.brcode,    p.transDate,    p.productionType,    p.productNo,    ifnull(i.itmnme,'') as itmnme,    ifnull(p.warehouse,'') as warehouse,    p.bomID,    p.plannedQty,    p.UoMName,    p.remarks,    p.isActive " &
                  "From productionorderh p " &
                  "Left Join item i on i.itmCode = p.productNo " &
                  "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtProductionOrder.Text)) & "' "
            currPO = obj.GetSQLQuery(sql, Session("dbName"))

            Dim dt As New System.Data.DataTable
            Dim isExists As Boolean = True
            ' Loops until the number in txtTransNo is unused. A hit replaces it with
            ' GenerateNewTransNo() and checks again. A miss runs the posting once and sets
            ' isExists to False, so the loop ends after that single attempt, whether it commits or
            ' rolls back.
            While isExists = True
                sql = "Select * From receiptfromproductionh where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
                dt = obj.GetSQLQuery(sql, Session("dbName"))

                If dt.Rows.Count > 0 Then
                    isExists = True
                    ' The regenerated number is written back to the text box, so the header, the
                    ' stamping updates and the session value all use the same final number.
                    txtTransNo.Text = GenerateNewTransNo()
                Else
                    isExists = False

                    Dim conn As New MySqlConnection
                    Dim cmd As New MySqlCommand
                    Dim sqlDA As New MySqlDataAdapter
                    Dim sqlDs As New DataSet

                    Dim da As New MySqlDataAdapter
                    Dim ds As New DataSet

                    ' The connection for the session's database is opened here so the transaction
                    ' can be started on it.
                    conn = obj.GetConnection(Session("dbName"))
                    conn.Open()
                    ' With ReadCommitted, each statement sees rows committed by others before it
                    ' runs. Attaching the transaction to cmd once covers every statement below,
                    ' including the adapter fills, because they all reuse cmd.
                    Dim myTrans As MySqlTransaction = conn.BeginTransaction(IsolationLevel.ReadCommitted)

                    With cmd
                        .Connection = conn
                        .Transaction = myTrans
                    End With

                    Try
                        ' Only the first order row is used: its parameters are bound and the loop
                        ' is left at once. The INSERT itself runs after the loop.
                        For Each row In currPO.Rows
                            ' The order's date (formatted yyyy-MM-dd) and its planned quantity are
                            ' put into the SQL text rather than bound. The product number comes
                            ' from txtProductCode, not from the order row.
                            sql = "Insert Into receiptfromproductionh " &
                               "( " &
                               " transno, " &
                               " brcode, " &
                               " warehouse, " &
                               " transDate, " &
                               " productionType, " &
                               " productionTransNo, " &
                               " productNo, " &
                               " bomID, " &
                               " plannedQty, " &
                               " isActive, " &
                               " dtAdded, " &
                               " addedByuser " &
                               " ) " &
                               "Values " &
                               "( " &
                               " @transno, " &
                               " @brcode, " &
                               " @warehouse, " &
                               " '" & Format(CDate(row("transDate")), "yyyy-MM-dd") & "', " &
                               " @productionType, " &
                               " @productionTransNo, " &
                               " @productNo, " &
                               " @bomID, " &
                               " '" & CDbl(row("plannedQty")) & "', " &
                               " '1', " &
                               " now(), " &
                               " @addedByuser " &
                               " ) "
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                            cmd.Parameters.AddWithValue("@brcode", Trim(Session("brcode")))
                            cmd.Parameters.AddWithValue("@warehouse", Trim(row("warehouse")))
                            cmd.Parameters.AddWithValue("@productionType", Trim(row("productionType")))
                            cmd.Parameters.AddWithValue("@productionTransNo", Trim(CStr(txtProductionOrder.Text)))
                            cmd.Parameters.AddWithValue("@productNo", Trim(txtProductCode.Text))
                            cmd.Parameters.AddWithValue("@bomID", Trim(row("bomID")))
                            cmd.Parameters.AddWithValue("@addedByuser", Session("usercd"))
                            Exit For
                        Next

                        ' Runs the header INSERT with the parameters bound for the first order
                        ' row.
                        cmd.CommandText = sql
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Detail lines exist before posting with a blank transno; this claims
                        ' those belonging to the same branch and user by giving them the new
                        ' number. Without this step the detail query below would return no rows,
                        ' and no quantities or stock would be posted.
                        sql = "Update receiptfromproductionl irl  " &
                              "SET    irl.transno=@transno " &
                              "where irl.transno=''        and irl.brcode=@brcode" &
                              "       and irl.addedByuser=@addedByuser"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                        cmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                        cmd.Parameters.AddWithValue("@addedByuser", Session("usercd"))
                        cmd.CommandText = sql
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Does the same claiming for serial records entered from module 'RP':
                        ' active, unnumbered ones added by this user get the new number, which the
                        ' serial lookup further down filters on.
                        sql = "Update serialtrans set " &
                              "   transno=@transno " &
                              "where transno=''        and fromModule = 'RP'        and isActive = '1'        and addedByUser=@addedByuser"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                        cmd.Parameters.AddWithValue("@addedByuser", Session("usercd"))
                        cmd.CommandText = sql
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        Dim dlList As New DataTable
                        Dim dtitem As New DataTable

                        ' Reads the now-numbered detail lines, with qty falling back to 0 when
                        ' null.
                        sql = " Select ifnull(t.qty,0) as qty,         t.itemcd,         i.manageItemBy,         t.transType,         t.LID,         t.wrhse " &
                              " From receiptfromproductionl t " &
                              " Left Join Item I on t.itemcd = I.itmcode " &
                              " where t.transno=@transno "

                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                        cmd.CommandText = sql
                        ' This timeout stays on cmd for every later statement in this posting.
                        cmd.CommandTimeout = 360
                        sqlDA = New MySqlDataAdapter(cmd)
                        sqlDA.Fill(sqlDs)
                        dlList = sqlDs.Tables(0)

                        ' Each detail line updates, in this order, the order's counter for its
                        ' transType, warehouse stock and item stock; tracked items also get serial
                        ' updates.
                        For Each r In dlList.Rows
                            Dim wrhse As String = r("wrhse")

                            ' transType is compared in upper case, so 'Completed' and 'COMPLETED'
                            ' take the same branch. Each case adds the line's qty to one column of
                            ' the order header; e.g. a COMPLETED line of 5 on an order at
                            ' completedQty 20 leaves 25. A type that matches no case changes no
                            ' order counter but still updates stock below.
                            Select Case UCase(r("transType"))
                                Case "COMPLETED"
                                    sql = "Update productionorderh set " &
                                            "   completedQty = (completedQty + " & CDbl(r("qty")) & ") " &
                                            " where transNo=@productionTransNo "
                                    cmd.Parameters.Clear()
                                    cmd.Parameters.AddWithValue("@productionTransNo", Trim(txtProductionOrder.Text))
                                    cmd.CommandText = sql
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()

                                Case "REJECTED"
                                    sql = "Update productionorderh set " &
                                            "   rejectedQty = (rejectedQty + " & CDbl(r("qty")) & ") " &
                                            " where transNo=@productionTransNo "
                                    cmd.Parameters.Clear()
                                    cmd.Parameters.AddWithValue("@productionTransNo", Trim(txtProductionOrder.Text))
                                    cmd.CommandText = sql
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()

                                Case "REWORKED"
                                    sql = "Update productionorderh set " &
                                            "   reWorkedQty = (reWorkedQty + " & CDbl(r("qty")) & ") " &
                                            " where transNo=@productionTransNo "
                                    cmd.Parameters.Clear()
                                    cmd.Parameters.AddWithValue("@productionTransNo", Trim(txtProductionOrder.Text))
                                    cmd.CommandText = sql
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()

                                Case "BY-PRODUCT"
                                    sql = "Update productionorderh set " &
                                            "   byProductQty = (byProductQty + " & CDbl(r("qty")) & ") " &
                                            " where transNo=@productionTransNo "
                                    cmd.Parameters.Clear()
                                    cmd.Parameters.AddWithValue("@productionTransNo", Trim(txtProductionOrder.Text))
                                    cmd.CommandText = sql
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()
                            End Select

                            ' A new DataSet per line keeps Tables(0) limited to this lookup;
                            ' filling a reused DataSet would append rows from earlier lines to the
                            ' same table.
                            Dim dt1 As New DataSet
                            Dim dtitembranch As New DataTable

                            sql = " Select itemcode " &
                                  " From itemBranch  " &
                                  " where itemcode=@itemcode " &
                                  "   and brcode =@brcode " &
                                  "   and warehouse = @warehouse"

                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@itemcode", Trim(r("itemcd")))
                            cmd.Parameters.AddWithValue("@brcode", Trim(Session("brcode")))
                            cmd.Parameters.AddWithValue("@warehouse", Trim(r("wrhse")))
                            cmd.CommandText = sql
                            cmd.CommandTimeout = 360
                            sqlDA = New MySqlDataAdapter(cmd)
                            sqlDA.Fill(dt1)
                            dtitembranch = dt1.Tables(0)

                            ' itemBranch holds stock per item, branch and warehouse. With no row
                            ' yet, one is created with onHand equal to the line qty and committed
                            ' and on-order quantities at 0. Otherwise qty is added; e.g. onHand 10
                            ' plus a line of 4 gives 14.
                            If dtitembranch.Rows.Count = 0 Then
                                sql = "Insert into itemBranch " &
                                      "( " &
                                      " itemcode, " &
                                      " brcode, " &
                                      " warehouse, " &
                                      " onHand, " &
                                      " isComitted, " &
                                      " onOrder, " &
                                      " stat " &
                                      " ) " &
                                      "Values " &
                                      "( " &
                                      " @itemcode, " &
                                      " @brcode, " &
                                      " @warehouse, " &
                                      " '" & CDbl(r("qty")) & "', " &
                                      " '0', " &
                                      " '0', " &
                                      " '1' " &
                                      " ) "
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("@itemcode", Trim(r("itemcd")))
                                cmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                                cmd.Parameters.AddWithValue("@warehouse", r("wrhse"))
                                cmd.CommandText = sql
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()
                            Else
                                sql = "Update itemBranch set " &
                                      "   onHand = (onHand + " & CDbl(r("qty")) & ") " &
                                      " where itemcode=@itemcode " &
                                      "   and brcode =@brcode " &
                                      "   and warehouse = @warehouse"
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("@itemcode", Trim(r("itemcd")))
                                cmd.Parameters.AddWithValue("@brcode", Trim(Session("brcode")))
                                cmd.Parameters.AddWithValue("@warehouse", Trim(r("wrhse")))
                                cmd.CommandText = sql
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()
                            End If

                            ' The item-wide onHand is raised for every line whatever its
                            ' transType, so rejected quantities count here too, as they do in
                            ' itemBranch.
                            sql = "Update item set " &
                                  "   onHand = (onHand + " & CDbl(r("qty")) & ") " &
                                  " where itmcode=@itemcode "
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@itemcode", Trim(r("itemcd")))
                            cmd.CommandText = sql
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            ' Serial or batch records are kept only for items whose manageItemBy
                            ' is not NONE, and only for COMPLETED, REWORKED or BY-PRODUCT lines.
                            ' REJECTED lines and untracked items skip this block. VB's And/Or
                            ' evaluate every operand, so each column is read even when the first
                            ' test fails.
                            If UCase(Trim(r("manageItemBy"))) <> "NONE" And (UCase(r("transtype")) = "COMPLETED" Or UCase(r("transtype")) = "REWORKED" Or UCase(r("transtype")) = "BY-PRODUCT") Then
                                Dim ds1 As New DataSet
                                Dim dtSTrans As New DataTable

                                ' Finds the serials stamped with this receipt number for this item
                                ' and this detail line (LID), so serials of one line are not
                                ' applied to another line with the same item.
                                sql = "Select serialNo,          itemcode,        transID,        expirationDate,        qty " &
                                      "From SerialTrans S " &
                                      "Where transNo =@transno " &
                                      "   and itemcode = @itemcode " &
                                      "   and LID = @LID "
                                cmd.Parameters.Clear()
                                cmd.Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                                cmd.Parameters.AddWithValue("@itemcode", Trim(r("itemcd")))
                                cmd.Parameters.AddWithValue("@LID", r("LID"))
                                cmd.CommandText = sql
                                cmd.CommandTimeout = 360
                                sqlDA = New MySqlDataAdapter(cmd)
                                sqlDA.Fill(ds1)
                                dtSTrans = ds1.Tables(0)

                                ' Each serial row is merged into OSRI, keyed by item, serial
                                ' number and the detail line's warehouse.
                                For Each rw In dtSTrans.Rows
                                    Dim ds11 As New DataSet
                                    Dim dtOSRI As New DataTable

                                    sql = "Select serialNo  " &
                                          " From OSRI  " &
                                          " where itemcode=@itemcode " &
                                          "   and serialNo=@serialNo " &
                                          "   and warehouseCode =@warehouse "

                                    cmd.Parameters.Clear()
                                    cmd.Parameters.AddWithValue("@itemcode", Trim(rw("itemcode")))
                                    cmd.Parameters.AddWithValue("@serialNo", Trim(rw("serialNo")))
                                    cmd.Parameters.AddWithValue("@warehouse", r("wrhse"))
                                    cmd.CommandText = sql
                                    cmd.CommandTimeout = 360
                                    sqlDA = New MySqlDataAdapter(cmd)
                                    sqlDA.Fill(ds11)
                                    dtOSRI = ds11.Tables(0)

                                    If dtOSRI.Rows.Count = 0 Then
                                        ' expirationDate is optional: anything IsDate rejects,
                                        ' including DBNull, leaves expDate empty, so the insert
                                        ' writes SQL null.
                                        Dim expDate As Date?
                                        If IsDate(rw("expirationDate")) Then
                                            expDate = CDate(rw("expirationDate"))
                                        Else
                                            expDate = Nothing
                                        End If

                                        ' A new serial starts with qty and remqty both equal to
                                        ' the received quantity, status '0' and not on lay-away;
                                        ' sysserial takes the serial record's transID.
                                        sql = "Insert Into osri " &
                                            "( " &
                                            "   itemCode, " &
                                            "   sysserial, " &
                                            "   serialno, " &
                                            "   `status`, " &
                                            "   brcode, " &
                                            "   dtAdded, " &
                                            "   isLayAway, " &
                                            "   qty, " &
                                            "   remqty, " &
                                            "   warehousecode, " &
                                            "   expirationDate " &
                                            "   ) Values " &
                                            "( " &
                                            "       @itemcode, " &
                                            "       @sysserial, " &
                                            "       @serialNo, " &
                                            "       '0', " &
                                            "       @brcode, " &
                                            "       now(), " &
                                            "       '0', " &
                                            "       '" & CDbl(rw("qty")) & "', " &
                                            "       '" & CDbl(rw("qty")) & "', " &
                                            "       @warehouse, " &
                                            "      " & IIf(IsNothing(expDate), "null", "'" & Format(expDate, "yyyy-MM-dd") & "'") & " " &
                                            "  )     "
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@itemcode", Trim(rw("itemcode")))
                                        cmd.Parameters.AddWithValue("@sysserial", Trim(rw("transID")))
                                        cmd.Parameters.AddWithValue("@serialNo", Trim(rw("serialNo")))
                                        cmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                                        cmd.Parameters.AddWithValue("@warehouse", Trim(r("wrhse")))
                                        cmd.CommandText = sql
                                        cmd.CommandType = CommandType.Text
                                        cmd.ExecuteNonQuery()
                                    Else
                                        ' status is set first, from the old remQty plus qty, which
                                        ' equals the new remQty. MySQL applies SET assignments
                                        ' left to right, so moving this after remQty would add qty
                                        ' twice. It becomes '1' only when the sum is 0: remQty -3
                                        ' with qty 3 gives 0 and '1', while remQty 2 with qty 3
                                        ' gives 5 and '0'.
                                        sql = "Update OSRI set " &
                                            "   `status`= (case (`remQty` + " & CDbl(rw("qty")) & ") when 0 then '1' else '0'  end), " &
                                            "   `qty`= (`qty` + " & CDbl(rw("qty")) & "), " &
                                            "   `remQty`= (`remQty` + " & CDbl(rw("qty")) & ") " &
                                            " where itemcode=@itemcode " &
                                            "   and serialNo=@serialNo " &
                                            "   and warehouseCode =@warehouse "
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@itemcode", Trim(rw("itemcode")))
                                        cmd.Parameters.AddWithValue("@serialNo", Trim(rw("serialNo")))
                                        cmd.Parameters.AddWithValue("@warehouse", Trim(r("wrhse")))
                                        cmd.CommandText = sql
                                        cmd.CommandType = CommandType.Text
                                        cmd.ExecuteNonQuery()
                                    End If
                                Next
                            End If
                        Next

                        ' The commit happens only after every line has been processed, so header,
                        ' stamping, counters and stock are saved together.
                        myTrans.Commit()
                        sqlDA.Dispose()
                        cmd.Dispose()
                        conn.Close()

                        ' The committed number is kept in session state under transNo.
                        Session("transNo") = txtTransNo.Text

                        ' The form then switches to the posted state: fields locked, status shown
                        ' as Posted, post and cancel hidden, print and add-new shown, grid and
                        ' search disabled.
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Posted"

                        InitializeSession()
                        ViewData()
                        btnPost.Visible = False
                        btnCancel.Visible = False
                        btnPrint.Visible = True
                        btnAddNew.Visible = True

                        PopulateItems()
                        EnableDisableGvList(False)

                        btnEditList.Enabled = False
                        lnkSearch.Style("display") = "none"
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                    Catch ex As Exception
                        ' Any exception undoes every statement in this posting, including the
                        ' header insert and the stamping, so the detail lines and serials keep a
                        ' blank transno and remain available to a later post. Apostrophes are
                        ' removed from the message before it is shown.
                        myTrans.Rollback()
                        sqlDA.Dispose()
                        cmd.Dispose()
                        conn.Close()
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            End While
        End If
    End Sub

End Class
