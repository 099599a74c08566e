' Posts a goods return from the page's form fields inside one serializable MySQL transaction,
' which every query shares through a single command object. The post button first makes sure the
' document number is unused and generates the next branch number when it is taken. It then writes
' the header, claims the user's staged return lines and serial rows under that number, and
' recomputes the header status. Each line then lowers branch and item stock, reduces any GRPO
' receipt line it came from and records inventory movements, with serial or batch quantities
' deducted one serial at a time. Only after commit does it lock the form and refresh the page.
Imports System.Web.Services
Imports MySql.Data.MySqlClient
Imports Newtonsoft
Imports Newtonsoft.Json

Partial Public Class GoodsReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs the whole post. It ends in one of three ways: everything commits; an exception rolls
    ''' back everything written; or an unknown serial rolls back and leaves the method early.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        ' Used only to obtain the connection for the database named in the session.
        Dim db As New BasePage
        ' Invalid input leaves the handler before any connection is opened.
        If ValidateFields() = True Then
            Dim strQuery As String = ""
            Dim dt As New DataTable
            ' Stays True while the typed number already exists in goodsreturnh. The posting branch
            ' sets it False, so the loop body posts at most once.
            Dim getValidLoop As Boolean = True
            Dim cnn As New MySqlConnection
            Dim cmd As New MySqlCommand
            Dim da As New MySqlDataAdapter
            ' Filled only once, with the posted lines, because the posting branch runs a single
            ' time.
            Dim ds As New DataSet
            ' Holds the highest numeric suffix found for the branch when the typed number is
            ' already taken.
            Dim i As Long = 0
            Dim daBrcode As New MySqlDataAdapter
            Dim dsBrCode As New DataSet

            ' The database name comes from the session, so the post goes into whichever database
            ' the user's session selected.
            cnn = db.GetConnection(Session("dbName"))
            cnn.Open()
            ' Serializable isolation covers the number check, the numbering query and every write
            ' below, because cmd carries this transaction. Under this level InnoDB turns the plain
            ' selects into shared locking reads held until commit or rollback.
            Dim cmdTrans As MySqlTransaction = cnn.BeginTransaction(IsolationLevel.Serializable)

            ' Every statement below reuses this one command and reassigns its text and parameters
            ' each time. Parameters.Clear before each use keeps values from the previous statement
            ' out of the next one.
            With cmd
                .Connection = cnn
                .Transaction = cmdTrans
            End With

            ' Repeats until a free number is found. For example, if the typed number exists, a new
            ' one is generated and checked again on the next pass. When the check finds no row,
            ' the post runs once and the flag it clears ends the loop.
            Do While getValidLoop = True
                Dim dsGenerate As New DataSet
                strQuery = "Select * From goodsreturnh where transNo = @transNo"
                With cmd
                    .CommandText = strQuery
                    .CommandTimeout = 360
                    .Parameters.Clear()
                    ' The number is trimmed here and in every later parameter, so spaces typed
                    ' around it are never compared or stored.
                    .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                End With
                ' A new adapter is built over the shared cmd for each read, so every select runs
                ' on the same connection and transaction.
                da = New MySqlDataAdapter(cmd)
                da.Fill(dsGenerate)
                dt = dsGenerate.Tables(0)
                If dt.Rows.Count > 0 Then
                    getValidLoop = True
                    Dim dsMaxTrans As New DataSet
                    ' Takes the last six characters of each of the branch's numbers, casts them to
                    ' unsigned and keeps the largest. ifnull returns 0 when the branch has no
                    ' documents, so numbering starts at 000001.
                    strQuery = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM goodsreturnh where brcode=@brcode"
                    With cmd
                        .CommandText = strQuery
                        .CommandTimeout = 360
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@brcode", Session("brcode"))
                    End With
                    da = New MySqlDataAdapter(cmd)
                    da.Fill(dsMaxTrans)
                    dt = dsMaxTrans.Tables(0)
                    ' The aggregate yields a single row; the loop reads it and stops.
                    For Each dtRow In dt.Rows
                        i = dtRow("MaxTrans")
                        Exit For
                    Next
                    ' Example: branch B01 with a highest suffix of 41 gives GRET-B01-000042.
                    ' PadLeft only pads, so a value above 999999 keeps all its digits.
                    txtTransNo.Text = "GRET-" & Session("brcode") & "-" & (i + 1).ToString().PadLeft(6, "0")
                Else
                    ' Clearing the flag here ends the loop after this branch, whether the post
                    ' commits or fails.
                    getValidLoop = False
                    ' Set right after Commit. The catch block reads it to decide whether to call
                    ' Rollback and which popup title to show.
                    Dim isCommitted As Boolean = False
                    Try


                        'ITEMS HEADER
                        strQuery = "Insert Into goodsreturnh ( " &
                            "transno, " &
                            " brcode, " &
                            " status, " &
                            " transDate, " &
                            " deliveryDate, " &
                            " documentDate, " &
                            " vendorcode, " &
                            " doctype, " &
                            " vendorRefNo, " &
                            " remarks, " &
                            " totalBeforeDiscount, " &
                            " discount, " &
                            " freight, " &
                            " tax, " &
                            " totalPaymentDue, " &
                            " buyer, " &
                            " GRPOReference, " &
                            " PurchaseOrderReference, " &
                            " purchaseRequisition, " &
                            " receivingSlip, " &
                            " paymentTerms, " &
                            " dtAdded, " &
                            " addedByuser " &
                            " ) Values (  " &
                            "@transNo, " &
                            " @brcode, " &
                            " 'Open', " &
                            " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                            " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                            " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " &
                            " @vendorCode, " &
                            " @docType, " &
                            " @vendorRefNo, " &
                            " @remarks, " &
                            " '" & CDbl(txtTotalBeforeDiscount.Text) & "', " &
                            " '" & CDbl(txtDiscount.Text) & "', " &
                            " '" & CDbl(txtFreight.Text) & "', " &
                            " '" & CDbl(txtTax.Text) & "', " &
                            " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                            " @buyer, " &
                            " @grpoReference, " &
                            " @purchaseOrderReference, " &
                            " @purchaseRequisition, " &
                            " @receivingSlip, " &
                            " @paymentTerms, " &
                            " now(), " &
                            " @usercd " &
                            " ) "
                        'STATUS
                        'Legend
                        '------------
                        'Open- The open purchase order quantities haven"t arrived (as indicated by the delivery date by default) OR haven"t been paid. 
                        'In this status you can update all the fields in the document. 
                        'Closed- The purchase order has been fully delivered and paid. As such, you cannot update the document - not even to add comments.
                        With cmd
                            ' The text just built gives the header status 'Open'. Its three dates
                            ' pass through CDate, which uses the current culture, and are
                            ' rewritten as yyyy-MM-dd. The five totals go through CDbl into the
                            ' SQL text. An unparseable date or amount therefore throws while the
                            ' string is built, inside the Try, and the post rolls back before this
                            ' insert runs.
                            .CommandText = strQuery
                            .CommandType = CommandType.Text
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                            .Parameters.AddWithValue("@brcode", Session("brcode"))
                            .Parameters.AddWithValue("@vendorCode", Trim(txtVendorCode.Text))
                            ' The same selected document type later decides, in the stock loop,
                            ' whether lines move stock at all.
                            .Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                            .Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                            .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                            .Parameters.AddWithValue("@buyer", txtBuyer.Text)
                            .Parameters.AddWithValue("@grpoReference", txtGRPOReference.Text)
                            .Parameters.AddWithValue("@purchaseOrderReference", txtPurchaseOrderReference.Text)
                            .Parameters.AddWithValue("@purchaseRequisition", txtPurchaseRequisition.Text)
                            .Parameters.AddWithValue("@receivingSlip", txtReceivingSlip.Text)
                            .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                            ' The session user is stored as the adding user and is also the key
                            ' used to claim the staged lines and serials below.
                            .Parameters.AddWithValue("@usercd", Session("usercd"))
                            .ExecuteNonQuery()
                        End With

                        'ITEMS DETAIL
                        strQuery = "Update goodsreturnl set " &
                             "   transno=@transNo, " &
                             "   openqty=0, " &
                             "   lnstatus='POSTED' where transno='' " &
                             "       and lnstatus='' " &
                             "       and brcode=@brcode" &
                             "       and usercd=@usercd"
                        ' Claims draft lines: rows with an empty transno and lnstatus, for this
                        ' branch and user, get the new number, openqty 0 and lnstatus POSTED.
                        ' Lines staged by another user or branch are untouched. If none exist, the
                        ' header is posted with no lines and the stock loop below does nothing.
                        With cmd
                            .CommandText = strQuery
                            .CommandType = CommandType.Text
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                            .Parameters.AddWithValue("@brcode", Session("brcode"))
                            .Parameters.AddWithValue("@usercd", Session("usercd"))
                            .ExecuteNonQuery()
                        End With

                        'SERIAL TRANSACTION
                        strQuery = "Update serialtrans set " &
                            "   transno=@transNo where transno='' " &
                            "       and fromModule = 'GRT' " &
                            "       and isActive = '1' " &
                            "       and addedByUser=@usercd"
                        ' Attaches this user's active, unassigned serial rows from module GRT to
                        ' the document. The serial lookup further down finds serials only through
                        ' this transno, so this update must come before it.
                        With cmd
                            .CommandText = strQuery
                            .CommandType = CommandType.Text
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                            .Parameters.AddWithValue("@usercd", Session("usercd"))
                            .ExecuteNonQuery()
                        End With

                        'CloseOldQuotation
                        strQuery = "Update goodsreturnh set " &
                            "   `status` = (Case ifnull((Select sum(openQty) " &
                            "                           From goodsreturnl " &
                            "                            Where TransNo = @transNo),0) " &
                            "                   When 0 then 'Closed' " &
                            "                   Else 'Open' " &
                            "              End), " &
                            "   dtClosed = now(), " &
                            "   closedByuser = @usercd, " &
                            "   closedFromModule = 'Goods Return' " &
                            "where transno=@transNo "
                        ' Every line just claimed has openqty 0, and ifnull also gives 0 when
                        ' there are no lines. The sum is therefore normally 0, so the header moves
                        ' from 'Open' to 'Closed' at once, stamped with the time, the user and the
                        ' module.
                        With cmd
                            .CommandText = strQuery
                            .CommandType = CommandType.Text
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                            .Parameters.AddWithValue("@usercd", Session("usercd"))
                            .ExecuteNonQuery()
                        End With

                        'UPDATE STOCK
                        Dim dt_Items_Det As New DataTable
                        Dim dt_Items_Det_Check As New DataTable
                        ' Reads the posted lines with defaults for missing values. A line with no
                        ' item master row gets ManageItemBy 'NONE' and an empty name. Missing
                        ' unitPrice and itemsperunit become 0 and 1, and missing based-from fields
                        ' become empty or 0.
                        strQuery = " Select t.qty, t.grlID, t.wrhse, " &
                                "        t.serNo, " &
                                "        ifnull(t.basedFrom,'') as basedFrom, " &
                                "        ifnull(t.basedLineID,'0') as basedLineID, " &
                                "        ifnull(t.basedTransNo,'') as basedTransNo, " &
                                "        ifnull(t.wrhse,'') as wrhse, " &
                                "        ifnull(i.ManageItemBy,'NONE') as ManageItemBy, " &
                                "        ifnull(i.itmnme,'') as itemname, " &
                                "        ifnull(t.unitPrice,'0') as unitPrice, " &
                                "        ifnull(t.itemsperunit,'1') as itemsperunit, " &
                                "        t.itemcd " &
                                " From goodsreturnl t " &
                                " Left outer Join Item i on t.itemcd=i.itmcode " &
                                " where transno=@transNo "
                        With cmd
                            .CommandText = strQuery
                            .CommandTimeout = 360
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                        End With
                        da = New MySqlDataAdapter(cmd)
                        da.Fill(ds)
                        dt_Items_Det = ds.Tables(0)
                        ' Lines are processed in order. Any exception jumps to the catch and
                        ' undoes the lines already done, because nothing is committed until after
                        ' this loop.
                        For Each dtRow In dt_Items_Det.Rows
                            Dim unitDefault As Double = 0
                            Dim oldOnHand As Double = 0
                            ' For Service documents unitDefault stays 0, so every stock quantity
                            ' below (qty times unitDefault) is 0. For other documents it is the
                            ' units per item: qty 3 with itemsperunit 12 moves 36.
                            If Not cboDocType.SelectedValue = "Service" Then
                                unitDefault = dtRow("itemsperunit")
                            End If
                            ' Stock tables are touched only for non-Service documents; otherwise
                            ' oldOnHand stays 0.
                            If Not cboDocType.SelectedValue = "Service" Then
                                'display onhand stock
                                Dim dsItem As New DataSet
                                Dim dtItem As New DataTable
                                strQuery = " Select itemcode, " &
                                    "        ifnull(onhand,0) as onhand " &
                                    " From itemBranch  " &
                                    " where itemcode=@itemcd " &
                                    "   and brcode =@brcode " &
                                    "   and warehouse =@wrhse "
                                With cmd
                                    .CommandText = strQuery
                                    .CommandTimeout = 360
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@itemcd", Trim(dtRow("itemcd")))
                                    .Parameters.AddWithValue("@brcode", Trim(Session("brcode")))
                                    .Parameters.AddWithValue("@wrhse", Trim(dtRow("wrhse")))
                                End With
                                da = New MySqlDataAdapter(cmd)
                                da.Fill(dsItem)
                                dtItem = dsItem.Tables(0)
                                ' With no branch stock row yet, one is created holding negative
                                ' stock. Returning 36 units gives onHand -36, and oldOnHand stays
                                ' 0 for the movement record.
                                If dtItem.Rows.Count = 0 Then
                                    'INSERT ITEMBRANCH
                                    strQuery = "Insert into itemBranch ( " &
                                        " itemcode, " &
                                        " brcode, " &
                                        " warehouse, " &
                                        " onHand, " &
                                        " isComitted, " &
                                        " onOrder, " &
                                        " stat " &
                                        " ) Values (  " &
                                        "@itemcd, " &
                                        " @brcode, " &
                                        " @wrhse, " &
                                        " '" & -(CDbl(dtRow("qty")) * unitDefault) & "', " &
                                        " '0', " &
                                        " '0', " &
                                        " '1' " &
                                        " ) "
                                    With cmd
                                        .CommandText = strQuery
                                        .CommandType = CommandType.Text
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@itemcd", Trim(dtRow("itemcd")))
                                        .Parameters.AddWithValue("@brcode", Session("brcode"))
                                        .Parameters.AddWithValue("@wrhse", Trim(dtRow("wrhse")))
                                        .ExecuteNonQuery()
                                    End With
                                Else
                                    ' Column 1 is the onhand value, with null read as 0, kept as
                                    ' the opening balance for the movement row. The update then
                                    ' subtracts in SQL from the stored value.
                                    oldOnHand = dtItem.Rows(0)(1)
                                    strQuery = "Update itemBranch set " &
                                        "   onHand = (onHand - " & CDbl(dtRow("qty")) * unitDefault & ")  " &
                                        "where itemcode=@itemcd " &
                                        "   and brcode =@brcode " &
                                        "   and warehouse =@wrhse "
                                    With cmd
                                        .CommandText = strQuery
                                        .CommandType = CommandType.Text
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@itemcd", Trim(dtRow("itemcd")))
                                        .Parameters.AddWithValue("@brcode", Trim(Session("brcode")))
                                        .Parameters.AddWithValue("@wrhse", Trim(dtRow("wrhse")))
                                        .ExecuteNonQuery()
                                    End With

                                End If
                                'UPDATE ITEM
                                strQuery = "Update item set " &
                                    "   onHand = (onHand - " & CDbl(dtRow("qty")) * unitDefault & ")  " &
                                    "where itmcode=@itemcd "
                                ' The item master total drops by the same amount as the branch
                                ' row, matched only by item code.
                                With cmd
                                    .CommandText = strQuery
                                    .CommandType = CommandType.Text
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@itemcd", Trim(dtRow("itemcd")))
                                    .ExecuteNonQuery()
                                End With
                            End If



                            ' Lines copied from a GRPO receipt give back open quantity there. This
                            ' uses the raw qty, not multiplied by itemsperunit, and it runs for
                            ' Service documents too.
                            If dtRow("basedFrom") = "GRPO" Then
                                'update GRPO LINE open quantity
                                strQuery = "Update grpol set " &
                                    "   openQty = (openQty - " & CDbl(dtRow("qty")) & ")  " &
                                    "where itemcd=@itemcd " &
                                    "   and transNo =@basedTransNo  " &
                                    " and grpolID = @basedLineID "
                                With cmd
                                    .CommandText = strQuery
                                    .CommandType = CommandType.Text
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@itemcd", Trim(dtRow("itemcd")))
                                    .Parameters.AddWithValue("@basedTransNo", Trim(dtRow("basedTransNo")))
                                    .Parameters.AddWithValue("@basedLineID", dtRow("basedLineID"))
                                    .ExecuteNonQuery()
                                End With

                                'update GRPO POLINE
                                strQuery = "Update grpol set " &
                                    "   openQty = 0  " &
                                    "where itemcd=@itemcd " &
                                    "   and transNo =@basedTransNo  " &
                                    " and grpolID = @basedLineID " &
                                    "   and openQty < 0 "
                                ' Clamps a negative result to 0: an open quantity of 5 reduced by
                                ' 8 becomes -3 and is reset to 0.
                                With cmd
                                    .CommandText = strQuery
                                    .CommandType = CommandType.Text
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@itemcd", Trim(dtRow("itemcd")))
                                    .Parameters.AddWithValue("@basedTransNo", Trim(dtRow("basedTransNo")))
                                    .Parameters.AddWithValue("@basedLineID", dtRow("basedLineID"))
                                    .ExecuteNonQuery()
                                End With

                                'update GRPO HEADER
                                strQuery = "Update grpoh set " &
                                    "   `status` = (Case ifnull((Select sum(openQty) " &
                                    "                           From grpol " &
                                    "                            Where TransNo = @basedTransNo),0) " &
                                    "                   When 0 then 'Closed' " &
                                    "                   Else 'Open' " &
                                    "              End), " &
                                    "   dtClosed = if(`status` = 'Closed', now(), dtClosed), " &
                                    "   closedByuser = if(`status` = 'Closed', @usercd, closedByuser), " &
                                    "   closedFromModule = if(`status` = 'Closed', 'Goods Return', closedFromModule) " &
                                    " where transNo =@basedTransNo " &
                                    "   and `status` <> 'Closed' "
                                ' MySQL evaluates single-table UPDATE assignments left to right,
                                ' so the later if() tests see the status just computed. A receipt
                                ' that closes gets the date, user and module stamped; one that
                                ' stays open keeps its old values. Receipts already Closed are
                                ' skipped by the where clause.
                                With cmd
                                    .CommandText = strQuery
                                    .CommandType = CommandType.Text
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@basedTransNo", Trim(dtRow("basedTransNo")))
                                    .Parameters.AddWithValue("@usercd", Session("usercd"))
                                    .ExecuteNonQuery()
                                End With
                            End If

                            'INSERT INVENTORY MOVEMENT
                            strQuery = "Insert Into InventoryMovement ( " &
                            "   itemcode, " &
                            "   itemname, " &
                            "   fromModule, " &
                            "   transno, " &
                            "   lineID, " &
                            "   InQty, " &
                            "   OutQty, " &
                            "   unitPrice, " &
                            "   CurrencyCode, " &
                            "   serialNo, " &
                            "   warehouseCode, " &
                            "   dtAdded, " &
                            "   addedByUser, " &
                            "   beginQty, " &
                            "   endQty " &
                            "   ) Values ( " &
                            "   @itemcd, " &
                            "   @itemname, " &
                            "   'GOODS RETURN', " &
                            "   @transNo, " &
                            "   @lineID, " &
                            "   '0', " &
                            "   '" & CDbl(dtRow("qty")) * unitDefault & "', " &
                            "   '" & CDbl(dtRow("unitprice")) & "', " &
                            "   @currency, " &
                            "   '', " &
                            "   @wrhse, " &
                            "   now(), " &
                            "   @usercd, " &
                            "   '" & oldOnHand & "', " &
                            "   '" & oldOnHand - CDbl(dtRow("qty")) * unitDefault & "' " &
                            "  )     "
                            ' Writes one movement row per line: InQty 0, OutQty the stock
                            ' quantity, and balances taken from oldOnHand. For example, 100 on
                            ' hand less 36 records 100 and 64; with no prior branch row it records
                            ' 0 and -36. An empty currency selection falls back to the literal
                            ' 'PHP'.
                            With cmd
                                .CommandText = strQuery
                                .CommandType = CommandType.Text
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@itemcd", Trim(dtRow("itemcd")))
                                .Parameters.AddWithValue("@itemname", Trim(dtRow("itemname")))
                                .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                                .Parameters.AddWithValue("@lineID", dtRow("grlID"))
                                .Parameters.AddWithValue("@currency", Trim(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue)))
                                .Parameters.AddWithValue("@wrhse", Trim(dtRow("wrhse")))
                                .Parameters.AddWithValue("@usercd", Session("usercd"))
                                .ExecuteNonQuery()
                            End With

                            ' UCase makes the test case-insensitive. Lines whose item has no
                            ' master row were given 'NONE' and skip serial handling.
                            If UCase(dtRow("ManageItemBy")) <> "NONE" Then
                                'INSERT serial/batch number
                                Dim dsDocSerials As New DataSet
                                Dim dtDocSerials As New DataTable
                                strQuery = "Select serialNo, " &
                                    "         itemcode, " &
                                    "       transID, " &
                                    "       expirationDate, " &
                                    "       qty From SerialTrans S " &
                                    " where itemcode=@itemcd " &
                                    "       and LID = @lineID " &
                                    "       and transNo =@transNo"
                                ' Serials are matched by item, by LID against the line's grlID,
                                ' and by the transno assigned in the serialtrans update above. A
                                ' managed item with no matching serial rows simply records no
                                ' serial movements.
                                With cmd
                                    .CommandText = strQuery
                                    .CommandTimeout = 360
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@itemcd", Trim(dtRow("itemcd")))
                                    .Parameters.AddWithValue("@lineID", dtRow("grlID"))
                                    .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                                End With
                                da = New MySqlDataAdapter(cmd)
                                da.Fill(dsDocSerials)
                                dtDocSerials = dsDocSerials.Tables(0)
                                For Each dtRowSerial In dtDocSerials.Rows
                                    Dim dsCheckExistsSerail As New DataSet
                                    Dim dtCheckExistsSerail As New DataTable
                                    Dim onHandCheck As Double = 0
                                    strQuery = "Select serialNo, " &
                                        "ifnull(remQty,0) as remQty " &
                                        " From OSRI " &
                                        "  where itemcode=@itemcd " &
                                        "   and serialNo=@serialNo " &
                                        "   and warehouseCode =@wrhse "
                                    ' Looks up the serial or batch in OSRI for the line's
                                    ' warehouse; a null remQty is read as 0.
                                    With cmd
                                        .CommandText = strQuery
                                        .CommandTimeout = 360
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@itemcd", Trim(dtRow("itemcd")))
                                        .Parameters.AddWithValue("@serialNo", Trim(dtRowSerial("serialNo")))
                                        .Parameters.AddWithValue("@wrhse", Trim(dtRow("wrhse")))
                                    End With
                                    da = New MySqlDataAdapter(cmd)
                                    da.Fill(dsCheckExistsSerail)
                                    dtCheckExistsSerail = dsCheckExistsSerail.Tables(0)
                                    ' An unknown serial aborts the whole post. The transaction is
                                    ' rolled back, the connection is closed and the method is
                                    ' left, so the loop never runs again and no success message
                                    ' appears. Apostrophes are removed from the serial shown in
                                    ' the popup.
                                    If dtCheckExistsSerail.Rows.Count = 0 Then
                                        ShowPopupMessage("Serial/Batch No " & Replace(dtRowSerial("serialNo"), "'", "") & " does not exists.", "Invalid serial/batch no")
                                        cmdTrans.Rollback()
                                        da.Dispose()
                                        cmd.Dispose()
                                        cnn.Close()
                                        Exit Sub
                                    Else
                                        ' Keeps remQty before the deduction as the opening balance
                                        ' for the serial movement row.
                                        onHandCheck = dtCheckExistsSerail.Rows(0)(1)
                                        'Deduct serial/Batch no
                                        strQuery = "Update OSRI set " &
                                            "   `status`= (case (`remQty` - " & CDbl(dtRowSerial("qty")) & ") when 0 then '1' else '0'  end), " &
                                            "   `remQty`= (`remQty` - " & CDbl(dtRowSerial("qty")) & ")  " &
                                            "where itemcode=@itemcode " &
                                            "   and serialNo=@serialNo " &
                                            "   and warehouseCode =@wrhse "
                                        ' status is assigned before remQty, so with left-to-right
                                        ' evaluation the case sees the old remQty. remQty 5 less
                                        ' qty 5 gives status '1' and remQty 0; less 2 gives '0'
                                        ' and 3. The qty here is the serial row's own quantity,
                                        ' not multiplied by itemsperunit.
                                        With cmd
                                            .CommandText = strQuery
                                            .CommandType = CommandType.Text
                                            .Parameters.Clear()
                                            .Parameters.AddWithValue("@itemcode", Trim(dtRowSerial("itemcode")))
                                            .Parameters.AddWithValue("@serialNo", Trim(dtRowSerial("serialNo")))
                                            .Parameters.AddWithValue("@wrhse", Trim(dtRow("wrhse")))
                                            .ExecuteNonQuery()
                                        End With

                                    End If


                                    'INSERT SERIAL/BATCH INVENTORY MOVEMENT
                                    strQuery = "Insert Into SerialBatchInventoryMovement ( " &
                                    "   itemcode, " &
                                    "   itemname, " &
                                    "   fromModule, " &
                                    "   transno, " &
                                    "   lineID, " &
                                    "   InQty, " &
                                    "   OutQty, " &
                                    "   unitPrice, " &
                                    "   CurrencyCode, " &
                                    "   serialNo, " &
                                    "   warehouseCode, " &
                                    "   dtAdded, " &
                                    "   addedByUser, " &
                                    "   beginQty, " &
                                    "   endQty " &
                                    "   ) Values ( " &
                                    "   @itemcd, " &
                                    "   @itemname, " &
                                    "   'GOODS RETURN', " &
                                    "   @transNo, " &
                                    "   @lineID, " &
                                    "   '0', " &
                                    "   '" & CDbl(dtRowSerial("qty")) & "', " &
                                    "   '" & CDbl(dtRow("unitprice")) & "', " &
                                    "   @currency, " &
                                    "   @serialNo, " &
                                    "   @wrhse, " &
                                    "   now(), " &
                                    "   @usercd, " &
                                    "   '" & onHandCheck & "', " &
                                    "   '" & onHandCheck - CDbl(dtRowSerial("qty")) & "' " &
                                    "  )     "
                                    ' Mirrors the line movement, one row per serial. For example,
                                    ' remQty 5 and qty 2 record begin 5 and end 3. It is reached
                                    ' only after the OSRI update, because a missing serial has
                                    ' already left the method.
                                    With cmd
                                        .CommandText = strQuery
                                        .CommandType = CommandType.Text
                                        .Parameters.Clear()
                                        .Parameters.AddWithValue("@itemcd", Trim(dtRow("itemcd")))
                                        .Parameters.AddWithValue("@itemname", Trim(dtRow("itemname")))
                                        .Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                                        .Parameters.AddWithValue("@lineID", dtRow("grlID"))
                                        .Parameters.AddWithValue("@currency", Trim(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue)))
                                        .Parameters.AddWithValue("@serialNo", Trim(dtRowSerial("serialNo")))
                                        .Parameters.AddWithValue("@wrhse", Trim(dtRow("wrhse")))
                                        .Parameters.AddWithValue("@usercd", Session("usercd"))
                                        .ExecuteNonQuery()
                                    End With


                                Next
                            End If
                        Next

                        ' Commits only after every line and serial has succeeded. The steps that
                        ' follow update the page and are outside the transaction.
                        cmdTrans.Commit()
                        isCommitted = True

                        ' The connection is closed before the page refresh; the calls after this
                        ' point do not use it.
                        da.Dispose()
                        cmd.Dispose()
                        cnn.Close()

                        ' Stores the number actually posted, which differs from what was typed if
                        ' the loop regenerated it.
                        Session("transNo") = txtTransNo.Text
                        ' Locks the form against further edits now that the document is posted.
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False

                        lblStatus.Text = "Posted"

                        InitializeSession()
                        ViewData()
                        GetPrintLayout()

                        ' Post and Cancel are hidden, so the same document cannot be posted again
                        ' from this page.
                        btnPost.Visible = False
                        btnCancel.Visible = False
                        ' Print is enabled only when the label reads Draft, Closed or Open at this
                        ' point; with 'Posted' it stays disabled.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If

                        ' Shows Add New so the user can start another document.
                        btnAddNew.Visible = True
                        PopulateItems()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                    Catch ex As Exception
                        ' Any exception in the post rolls back the header, the lines, the stock,
                        ' the receipt updates and the movements together. Once committed, the
                        ' record is kept and reported as saved.
                        If Not isCommitted Then
                            cmdTrans.Rollback()
                        End If
                        ' da was created when it was declared, so it always refers to an adapter
                        ' here, even when the failure came before any read.
                        da.Dispose()
                        cmd.Dispose()
                        cnn.Close()
                        ' Apostrophes are stripped from the exception text before it is shown in
                        ' the popup.
                        ShowPopupMessage(Replace(ex.Message, "'", ""), IIf(isCommitted, "Saved!", "Not Saved!"))
                    End Try
                End If
            Loop
        End If
    End Sub
End Class
