' Posts a goods issue document by checking user-defined field entries, finding a transaction
' number not yet in gissueh, and then doing all the writes inside one MySQL transaction. A saved
' draft header is turned into a posted header, or a new posted header is inserted. In both cases
' the matching line and serial rows are stamped with the number. Each posted line then gets an
' outgoing InventoryMovement row and lowers on-hand stock, and serial- or batch-managed lines also
' lower OSRI remaining quantities and log serial movements. Session("stat") and Session("transNo")
' pick the path and are updated on success, after which the page switches to read-only.
Imports Microsoft.VisualBasic
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine

Partial Class GoodsIssueForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' The caller's transNo receives the number actually posted, which is newly generated for
    ''' drafts or after a collision. Nothing is written until every numeric user-defined field
    ''' passes the first validation pass.
    ''' </summary>
    Public Sub PostDocument(ByRef transNo As String)

        ' strVal collects the column names and strFld the matching parameter names for the insert
        ' path. Each entry ends with a comma so the insert can append ttlqty and @ttlqty straight
        ' after them.
        Dim strVal As String = ""
        Dim strFld As String = ""
        Dim dt As DataTable = New DataTable
        ' The custom-field rows are read again in the second pass below, and both passes must walk
        ' the rows in the same way so that columns, placeholders and bound parameters line up.
        dt = CustomFields(g_TableName)
        ' Example: fields "ref" (A/N) and "wt" (N/N), where "wt" holds "2.5", give strVal
        ' "U_ref,U_wt," and strFld "@U_ref,@U_wt,".
        For Each row In dt.Rows
            If Trim(strVal) = "" Then
                strVal = "U_" & row("aliasID") & ","
            Else
                strVal = strVal & "U_" & row("aliasID") & ","
            End If

            ' Text fields ('A') take whatever was typed; only validation types N and V add a
            ' placeholder here.
            If row("dataType") = "A" Then
                Select Case row("validationType")
                    Case "N"
                        If Trim(strFld) = "" Then
                            strFld = "@U_" & row("aliasID") & ","
                        Else
                            strFld = strFld & "@U_" & row("aliasID") & ","
                        End If
                    Case "V"
                        If Trim(strFld) = "" Then
                            strFld = "@U_" & row("aliasID") & ","
                        Else
                            strFld = strFld & "@U_" & row("aliasID") & ","
                        End If
                End Select

            ElseIf row("dataType") = "N" Then
                Select Case (row("validationType"))
                    Case "N"
                        ' The TextBox is found by the name "txtU_" plus the alias, so pnlUDF must
                        ' hold a control with exactly that ID.
                        Dim txt As TextBox = pnlUDF.FindControl("txtU_" & row("aliasID"))
                        ' IsNumeric accepts text such as "12.5" and rejects an empty box, so a
                        ' blank numeric field stops the post.
                        If IsNumeric(txt.Text) Then
                            If Trim(strFld) = "" Then
                                strFld = "@U_" & row("aliasID") & ","
                            Else
                                strFld = strFld & "@U_" & row("aliasID") & ","
                            End If
                        Else
                            ' Single quotes are stripped from the field description before it goes
                            ' into the message, and the method stops before any database work.
                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                            Exit Sub
                        End If

                    Case "V"
                        ' Numeric list fields take their value from the dropdown named "cboU_"
                        ' plus the alias, and the selected value must itself be numeric.
                        Dim cmb As DropDownList = pnlUDF.FindControl("cboU_" & row("aliasID"))
                        If IsNumeric(cmb.SelectedValue) Then
                            If Trim(strFld) = "" Then
                                ' These entries end in ", " with a space, which reads the same as
                                ' "," in the generated SQL.
                                strFld = "@U_" & row("aliasID") & ", "
                            Else
                                strFld = strFld & "@U_" & row("aliasID") & ", "
                            End If
                        Else
                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                            Exit Sub
                        End If
                End Select
            End If
        Next

        ' The BasePage instance supplies the query helper and the connection used below.
        Dim bp = New BasePage
        Dim strSQL As String = ""
        Dim dtCheck As New DataTable
        Dim found As Boolean = True
        ' A draft gets a fresh number because its current number stays in Session("transNo") and
        ' is used below to find the draft's rows.
        If Session("stat") = "Draft" Then
            transNo = GenerateNewTransNo()
        End If

        ' The loop repeats only while the candidate number already exists in gissueh. The pass
        ' that finds it free does the whole post and sets found to False, so posting runs at most
        ' once.
        While found
            ' The number is escaped because this lookup is built as a string rather than with
            ' parameters.
            strSQL = "Select * From gissueh where transNo = '" & MySqlHelper.EscapeString(Trim(transNo)) & "'"
            dtCheck = bp.GetSQLQuery(strSQL, Session("dbName"))
            If dtCheck.Rows.Count > 0 Then
                found = True
                transNo = GenerateNewTransNo()
            Else
                found = False
                Dim cnSO As New MySqlConnection
                Dim cmd As New MySqlCommand
                Dim da As New MySqlDataAdapter
                Dim dsSO As New DataSet
                cnSO = bp.GetConnection(Session("dbName"))
                cnSO.Open()

                ' Every later statement runs through cmd, which is bound to this transaction, so
                ' one commit or rollback covers the header, lines, serials and stock.
                Dim SQLTrans As MySqlTransaction = cnSO.BeginTransaction(IsolationLevel.ReadCommitted)

                With cmd
                    .Connection = cnSO
                    .Transaction = SQLTrans
                End With
                ' committed tells the Catch block whether a failure came before the commit, when
                ' the data must be rolled back, or after it during the page refresh, when the data
                ' is already saved.
                Dim committed As Boolean = False

                Try
                    ' Both parameters come from the same warehouse dropdown: @fromWarehouse is
                    ' untrimmed and serves the header and itemBranch, while @warehouseCode is
                    ' trimmed and serves the movement and OSRI statements.
                    cmd.Parameters.AddWithValue("@fromWarehouse", cboFromWarehouse.SelectedValue)
                    cmd.Parameters.AddWithValue("@warehouseCode", Trim(cboFromWarehouse.SelectedValue))
                    cmd.Parameters.AddWithValue("@issueType", cboType.SelectedValue)
                    cmd.Parameters.AddWithValue("@docReference", Trim(txtDocReference.Text))
                    cmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))

                    Dim strUDF As String = ""
                    ' The second pass repeats the validation, builds "U_x = @U_x," assignments for
                    ' the draft update and binds each value. Text is bound as a trimmed string and
                    ' numbers as Double, so "2.5" for "wt" binds @U_wt to 2.5. The same bound
                    ' parameters serve strFld on the insert path.
                    dt = CustomFields(g_TableName)
                    For Each row In dt.Rows
                        If row("dataType") = "A" Then
                            Select Case row("validationType")
                                Case "N"
                                    Dim txt As TextBox = pnlUDF.FindControl("txtU_" & row("aliasID"))
                                    If Trim(strUDF) = "" Then
                                        strUDF = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                    Else
                                        strUDF = strUDF & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                    End If
                                    cmd.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(txt.Text))

                                Case "V"
                                    Dim cmb As DropDownList = pnlUDF.FindControl("cboU_" & row("aliasID"))
                                    If Trim(strUDF) = "" Then
                                        strUDF = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                    Else
                                        strUDF = strUDF & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                    End If
                                    cmd.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(cmb.SelectedValue))

                            End Select

                        ElseIf row("dataType") = "N" Then
                            Select Case row("validationType")
                                Case "N"
                                    Dim txt As TextBox = pnlUDF.FindControl("txtU_" & row("aliasID"))
                                    If IsNumeric(txt.Text) Then
                                        If Trim(strUDF) = "" Then
                                            strUDF = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                        Else
                                            strUDF = strUDF & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                        End If
                                        cmd.Parameters.AddWithValue("@U_" & row("aliasID"), CDbl(txt.Text))
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If


                                Case "V"
                                    Dim cmb As DropDownList = pnlUDF.FindControl("cboU_" & row("aliasID"))
                                    If IsNumeric(cmb.SelectedValue) Then
                                        If Trim(strUDF) = "" Then
                                            strUDF = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ", "
                                        Else
                                            strUDF = strUDF & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ", "
                                        End If
                                        cmd.Parameters.AddWithValue("@U_" & row("aliasID"), CDbl(cmb.SelectedValue))
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                            End Select
                        End If
                    Next

                    ' These shared values are bound once and are read by the header, line, serial
                    ' and inventory statements alike.
                    cmd.Parameters.AddWithValue("@transNo", Trim(transNo))
                    cmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                    cmd.Parameters.AddWithValue("@usercd", Session("usercd"))
                    ' CDate parses the text boxes, and an unreadable date throws into the Catch,
                    ' where the transaction is rolled back. Both dates are sent as yyyy-MM-dd
                    ' text.
                    cmd.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                    cmd.Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                    ' The total label must hold numeric text, because a failed CDbl also lands in
                    ' the Catch.
                    cmd.Parameters.AddWithValue("@ttlqty", CDbl(lblTotalQty.Text))

                    ' The draft path needs both a Draft status and a stored draft number. A Draft
                    ' with an empty Session("transNo") falls through to the insert path with its
                    ' newly generated number.
                    If Session("stat") = "Draft" And Session("transNo") <> "" Then
                        cmd.Parameters.AddWithValue("@draftNo", Session("transNo"))
                        cmd.Parameters.AddWithValue("@draftTransNo", Trim(Session("transNo")))
                        ' The draft header is found by its old number in draftNo, and its transno
                        ' is replaced by the new one. The trailing comma of strUDF lines up with
                        ' lastModifiedByUser.
                        strSQL = "Update gissueh Set " &
                    "    transno = @transNo, " &
                                    "    status = 'Posted', " &
                                    "    transDate = @transDate, " &
                                    "    documentDate = @documentDate, " &
                        "    fromwarehouse = @fromWarehouse, " &
                        "    issuetype = @issueType, " &
                                    "    docReference = @docReference, " &
                                    "    remarks = @remarks, " &
                                    "    dtLastModified = now(), " & strUDF &
                                    "   lastModifiedByUser = @usercd, " &
                                    "   ttlqty = @ttlqty " &
                        "Where draftNo = @draftNo "
                        cmd.CommandText = strSQL
                        cmd.CommandType = System.Data.CommandType.Text
                        cmd.ExecuteNonQuery()



                        ' The header update does not touch gissuel, so the draft lines still carry
                        ' the old number here and are moved to the new one and marked POSTED.
                        strSQL = "Update gissuel set " &
                                 "    transno=@transNo, " &
                                 "    lnstatus='POSTED' where transno=@draftTransNo "
                        cmd.CommandText = strSQL
                        cmd.CommandType = System.Data.CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Serial rows of the draft are moved as well, so the serial lookup later,
                        ' which filters on @transNo, finds them.
                        strSQL = "Update serialtrans set " &
                        "    transno=@transNo where transno=@draftTransNo "
                        cmd.CommandText = strSQL
                        cmd.CommandType = System.Data.CommandType.Text
                        cmd.ExecuteNonQuery()

                    Else
                        ' strVal and strFld are spliced in just before ttlqty and @ttlqty, so the
                        ' column list and values list must stay the same length.
                        strSQL = "Insert Into gissueh ( " &
                        "transno, " &
                        " brcode, " &
                        " status, " &
                        " transDate, " &
                        " documentDate, " &
                        " fromwarehouse, " &
                        " issuetype, " &
                        " docReference, " &
                        " remarks, " &
                        " dtadded, " &
                        " addedByuser, " & strVal &
                        " ttlqty " &
                        " ) Values ( " &
                        " @transNo, " &
                        " @brcode, " &
                        " 'Posted', " &
                        " @transDate, " &
                        " @documentDate, " &
                        " @fromWarehouse, " &
                        " @issueType, " &
                        " @docReference, " &
                        " @remarks, " &
                        " now(), " &
                        " @usercd, " & strFld &
                        " @ttlqty " &
                        " ) "
                        cmd.CommandText = strSQL
                        cmd.CommandType = System.Data.CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Lines not yet on any document have an empty transno and lnstatus. Every
                        ' such line for this branch and user is claimed by the new number.
                        strSQL = "Update gissuel set " &
                                "    transno=@transNo, " &
                                "    lnstatus='POSTED' where transno='' " &
                                "       and lnstatus=''" &
                                "        and brcode=@brcode" &
                                "       and usercd=@usercd"
                        cmd.CommandText = strSQL
                        cmd.CommandType = System.Data.CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Unassigned serial rows are claimed only when they belong to module 'GI',
                        ' are active and were added by this user.
                        strSQL = "Update serialtrans set " &
                               "    transno=@transNo where transno='' " &
                               "        and fromModule = 'GI' " &
                               "        and isActive = '1' " &
                               "        and addedByUser=@usercd"
                        cmd.CommandText = strSQL
                        cmd.CommandType = System.Data.CommandType.Text
                        cmd.ExecuteNonQuery()



                    End If

                    'Here we update the inventory status
                    Dim dtInv As New DataTable
                    Dim onhnd As Double = 0.0
                    ' This reads the lines after they were stamped with @transNo, together with
                    ' stock in the issuing warehouse. A line with no itembranch row reads onhand
                    ' 0, and one with no Item row reads ManageItemBy NONE, so its serial handling
                    ' is skipped.
                    strSQL = " Select ifnull(o.stat,0) as stat, " &
                                    "        t.gissuelID as troutln, " &
                                    "        ifnull(i.itmnme,'') as itemname, " &
                                    "        ifnull(i.ManageItemBy,'NONE') as ManageItemBy, " &
                                    "        ifnull(o.onhand,0) as onhand, " &
                                    "        t.qty, " &
                                    "        t.itemcd as itemcode " &
                                    " From gissuel t " &
                                    " Left Join itembranch o on t.itemcd=o.itemcode and o.brcode=@brcode and o.warehouse=@fromWarehouse " &
                                    " Left outer Join Item i on t.itemcd=i.itmcode " &
                                    " where t.transno=@transNo " &
                                    "       and t.brcode=@brcode"
                    cmd.CommandText = strSQL
                    ' The 360-second timeout stays on the shared command for every statement after
                    ' this one.
                    cmd.CommandTimeout = 360
                    da = New MySqlDataAdapter(cmd)
                    da.Fill(dsSO)
                    dtInv = dsSO.Tables(0)

                    ' These parameters are added once with placeholder values and then only have
                    ' their Value set inside the loops, so each statement reuses one parameter per
                    ' name.
                    cmd.Parameters.AddWithValue("@itemCode", "")
                    cmd.Parameters.AddWithValue("@itemName", "")
                    cmd.Parameters.AddWithValue("@lineID", 0)
                    cmd.Parameters.AddWithValue("@qty", 0.0)
                    cmd.Parameters.AddWithValue("@beginQty", 0.0)
                    cmd.Parameters.AddWithValue("@endQty", 0.0)
                    cmd.Parameters.AddWithValue("@serialNo", "")
                    cmd.Parameters.AddWithValue("@serialQty", 0.0)
                    cmd.Parameters.AddWithValue("@serialBeginQty", 0.0)
                    cmd.Parameters.AddWithValue("@serialEndQty", 0.0)

                    For Each rw In dtInv.Rows
                        ' onhand comes from the select that ran before any line was applied, less
                        ' the qty of earlier lines of the same item. For example, onhand 10 and
                        ' qty 3 give beginQty 10 and endQty 7.
                        onhnd = CDbl(rw("onhand"))
                        For Each rwPrev In dtInv.Rows
                            ' The inner scan stops at the current row by reference, so only
                            ' earlier lines count. For item A with onhand 10 and lines of 3 then
                            ' 4, the second line begins at 7 and ends at 3.
                            If rwPrev Is rw Then Exit For
                            If Trim(rwPrev("itemcode")) = Trim(rw("itemcode")) Then onhnd = onhnd - CDbl(rwPrev("qty"))
                        Next
                        cmd.Parameters("@itemCode").Value = Trim(rw("itemcode"))
                        cmd.Parameters("@itemName").Value = Trim(rw("itemname"))
                        cmd.Parameters("@lineID").Value = rw("troutln")
                        cmd.Parameters("@qty").Value = CDbl(rw("qty"))
                        cmd.Parameters("@beginQty").Value = onhnd
                        cmd.Parameters("@endQty").Value = onhnd - CDbl(rw("qty"))
                        ' The movement row records the line quantity as OutQty with InQty and
                        ' unitPrice '0', currency 'PHP' and an empty serialNo. Per-serial detail
                        ' is logged separately below.
                        strSQL = "Insert Into InventoryMovement ( " &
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
                        "   @itemCode, " &
                        "   @itemName, " &
                        "   'GI', " &
                        "   @transNo, " &
                        "   @lineID, " &
                        "   '0', " &
                        "   @qty, " &
                        "   '0', " &
                        "   'PHP', " &
                        "   '', " &
                        "   @warehouseCode, " &
                        "   now(), " &
                        "   @usercd, " &
                        "   @beginQty, " &
                        "   @endQty " &
                         "  )     "
                        cmd.CommandText = strSQL
                        cmd.CommandType = System.Data.CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Stock drops only in this branch and warehouse. With no matching
                        ' itembranch row the update changes nothing, while the movement row above
                        ' still shows begin 0.
                        strSQL = "Update itemBranch Set " &
                                   "    onHand = (onhand - @qty) " &
                                   "where itemCode = @itemCode " &
                                   "   and brcode = @brcode" &
                                   "   and warehouse = @fromWarehouse"
                        cmd.CommandText = strSQL
                        cmd.CommandType = System.Data.CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' The item-wide on-hand figure is lowered by the same quantity whatever
                        ' the warehouse.
                        strSQL = "Update item Set " &
                                   "    onHand = (onhand - @qty) " &
                                   "where itmCode = @itemCode "
                        cmd.CommandText = strSQL
                        cmd.CommandType = System.Data.CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' UCase makes the test ignore case, and the NONE default from the select
                        ' covers items missing from Item.
                        If UCase(rw("ManageItemBy")) <> "NONE" Then
                            Dim dsSerial As New DataSet
                            Dim dtSerial As New DataTable

                            ' Serial rows belong to this line through LID matching the line ID,
                            ' and through the same item and transaction number.
                            strSQL = "Select serialNo," &
                                     "        itemcode," &
                                     "        transID," &
                                     "        expirationDate," &
                                     "        qty," &
                       "        ifnull((select wrhse from arcreditmemol where invlID=S.lid),'') as wrhse From SerialTrans S " &
                                     " where itemcode=@itemCode " &
                                     "        and LID = @lineID " &
                                     "       and transNo =@transNo"
                            cmd.CommandText = strSQL
                            cmd.CommandTimeout = 360
                            da = New MySqlDataAdapter(cmd)
                            da.Fill(dsSerial)
                            dtSerial = dsSerial.Tables(0)
                            For Each rw2 In dtSerial.Rows
                                Dim ds2 As New DataSet
                                Dim dt2 As New DataTable
                                Dim beginQty As Double = 0
                                cmd.Parameters("@serialNo").Value = Trim(rw2("serialNo"))
                                cmd.Parameters("@serialQty").Value = CDbl(rw2("qty"))
                                ' This lookup runs on the same transaction, so it sees OSRI
                                ' updates already made in this post. If the same serial appears
                                ' twice with qty 2 each and remQty 5, the second row begins at 3.
                                strSQL = "Select serialNo, ifnull(remQty,0) as remQty " &
                                          " From OSRI   " &
                                          " where itemcode=@itemCode " &
                                          "   and serialNo=@serialNo " &
                                          "   and warehouseCode = @warehouseCode "
                                cmd.CommandText = strSQL
                                cmd.CommandTimeout = 360
                                da = New MySqlDataAdapter(cmd)
                                da.Fill(ds2)
                                dt2 = ds2.Tables(0)
                                ' When this warehouse has no OSRI row for the serial, a new row
                                ' starts with qty at the issued quantity and remqty at minus it.
                                ' Its sysserial is the line ID. beginQty stays 0, so the movement
                                ' row records begin 0 and end at minus the quantity.
                                If dt2.Rows.Count = 0 Then
                                    ' The expiration date is written into the SQL text as a quoted
                                    ' yyyy-MM-dd value, or as null when the serial row's date is
                                    ' not a valid date.
                                    Dim expDate As Date?
                                    If IsDate(rw2("expirationDate")) Then
                                        expDate = CDate(rw2("expirationDate"))
                                    Else
                                        expDate = Nothing
                                    End If
                                    strSQL = "Insert Into osri ( " &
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
                                                "   ) Values ( " &
                                                "       @itemCode, " &
                                                "       @lineID, " &
                                                "       @serialNo, " &
                                                "       '0', " &
                                                "       @brcode, " &
                                                "       now(), " &
                                                "       '0', " &
                                                "       @serialQty, " &
                                                "       -@serialQty, " &
                                                "       @warehouseCode, " &
                                     "      " & IIf(IsNothing(expDate), "null", "'" & Format(expDate, "yyyy-MM-dd") & "'") & " " &
                                                " )     "
                                    cmd.CommandText = strSQL
                                    cmd.CommandType = System.Data.CommandType.Text
                                    cmd.ExecuteNonQuery()
                                Else
                                    ' The begin quantity is remQty, column 1 of the first OSRI
                                    ' match.
                                    beginQty = CDbl(dt2.Rows(0)(1))
                                    ' The status turns '1' when this issue empties the serial.
                                    ' With remQty 5, issuing 5 leaves 0 and '1', while issuing 2
                                    ' leaves 3 and '0'.
                                    strSQL = "Update OSRI set " &
                                                              "    `status`= (case (`remQty` - @serialQty) when 0 then '1' else '0'  end), " &
                                                              "    `remQty`= (`remQty` - @serialQty) " &
                                                               " where itemcode=@itemCode " &
                                                               "    and serialNo=@serialNo " &
                                                               "    and warehouseCode = @warehouseCode "
                                    cmd.CommandText = strSQL
                                    cmd.CommandType = System.Data.CommandType.Text
                                    cmd.ExecuteNonQuery()
                                End If

                                ' The serial movement runs from the OSRI begin value down by the
                                ' issued quantity, so begin 5 with qty 2 ends at 3.
                                cmd.Parameters("@serialBeginQty").Value = beginQty
                                cmd.Parameters("@serialEndQty").Value = beginQty - CDbl(rw2("qty"))
                                strSQL = "Insert Into serialbatchinventorymovement ( " &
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
                                     "   @itemCode, " &
                                     "   @itemName, " &
                                     "   'GI', " &
                                     "   @transNo, " &
                                     "   @lineID, " &
                                     "   '0', " &
                                     "   @serialQty, " &
                                     "   '0', " &
                                     "   'PHP', " &
                                     "   @serialNo, " &
                                     "   @warehouseCode, " &
                                     "   now(), " &
                                     "   @usercd, " &
                                     "   @serialBeginQty, " &
                                     "   @serialEndQty " &
                                      "  )     "
                                cmd.CommandText = strSQL
                                cmd.CommandType = System.Data.CommandType.Text
                                cmd.ExecuteNonQuery()
                            Next
                        End If
                    Next

                    ' The commit comes only after every header, line, serial and stock write, and
                    ' the connection is released before the page refresh.
                    SQLTrans.Commit()
                    committed = True
                    da.Dispose()
                    cmd.Dispose()
                    cnSO.Close()
                    ' The posted number is kept in session so the refresh and later actions load
                    ' this document.
                    Session("transNo") = transNo

                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False

                    lblStatus.Text = "Posted"
                    ' The status becomes Posted before InitializeSession and ViewData run.
                    Session("stat") = "Posted"
                    InitializeSession()
                    ViewData()

                    GetPrintLayout()

                    btnSaveAsDraft.Visible = False
                    btnPost.Visible = False
                    btnCancel.Visible = False

                    ' The print button is enabled whenever the status label reads Draft, Closed,
                    ' Open or Posted.
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If

                    ' btnAddNew is looked up in ActionPanel and shown only if the lookup returns a
                    ' control.
                    Dim b1 As Button = Me.ActionPanel.FindControl("btnAddNew")
                    If Not IsNothing(b1) Then
                        b1.Visible = True
                    End If

                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False
                    PopulateItems()
                    EnableDisableGvList(False)
                    Session("EditMode") = "False"
                    ShowPopupMessage("Record Successfully Saved!", "Saved!")

                Catch ex As Exception
                    ' Before the commit, rollback reverses the header, line, serial and stock writes.
                    ' Session("stat") and Session("transNo") then stay as they were, so a retry
                    ' follows the same path.
                    If Not committed Then SQLTrans.Rollback()
                    da.Dispose()
                    cmd.Dispose()
                    cnSO.Close()
                    ' The popup title is "Saved!" when the failure came after the commit and "Not
                    ' Saved!" otherwise. Single quotes are stripped from the error text first.
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), IIf(committed, "Saved!", "Not Saved!"))
                    Exit Sub
                End Try
            End If
        End While
    End Sub


End Class
