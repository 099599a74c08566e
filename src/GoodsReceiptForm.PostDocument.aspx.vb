Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class GoodsReceiptForm
    Inherits System.Web.UI.Page

    ' Post document
    Public Sub PostDocument(ByRef transNo As String)
        '/ CUSTOM FIELDS POPULATION / GET VALUES FROM THE DYNAMICALLY GENERATED CONTROLS
        '/ VARIABLE DECLARATION AND ASSIGNMENT
        Dim sUDF1 As String = ""
        ' sUDFValue builds the VALUES side of the header insert in the same order as the column
        ' list in sUDF1. A text field adds a parameter name, a date adds a quoted literal or NULL,
        ' and a numeric field adds a quoted number. Each entry ends with a comma, so the fixed
        ' ttlqty value can follow it in the insert.
        Dim sUDFValue As String = ""
        ' Maps parameter names such as @U_color to the trimmed text the user entered. Only text
        ' fields (dataType A or T) go in here. The same entries are bound later to the draft
        ' update and to the direct insert.
        Dim udfValues As New Dictionary(Of String, String)
        Dim ds As New DataTable
        ' Header custom-field definitions. This first pass builds the column list and the value
        ' list for the insert. The pass inside the transaction reads the definitions again to
        ' build the SET clause for the draft update.
        ds = CustomFields(g_TableName)
        For Each dr In ds.Rows
            ' Assigning and appending give the same result on an empty string. For example,
            ' aliases color and size give "U_color,U_size,".
            If Trim(sUDF1) = "" Then
                sUDF1 = "U_" & dr.Item("aliasID") & ","
            Else
                sUDF1 &= "U_" & dr.Item("aliasID") & ","
            End If
            '/ GET VALUE
            If dr.Item("dataType") = "A" OrElse dr.Item("dataType") = "T" Then
                Select Case dr.Item("validationType")
                    Case "N"
                        ' The control is looked up in pnlUDF, where pnlUDF_Init rebuilds the
                        ' header field controls on every request, so the posted text is available
                        ' here.
                        Dim txtEdit As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr.Item("aliasID")), TextBox)
                        udfValues("@U_" & dr.Item("aliasID")) = Trim(txtEdit.Text)
                        If Trim(sUDFValue) = "" Then
                            ' Only the parameter name goes into the SQL text. The value itself
                            ' travels separately through udfValues.
                            sUDFValue = "@U_" & dr.Item("aliasID") & ","
                        Else
                            sUDFValue &= "@U_" & dr.Item("aliasID") & ","
                        End If
                    Case "V"
                        Dim cboEdit As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr.Item("aliasID")), DropDownList)
                        udfValues("@U_" & dr.Item("aliasID")) = Trim(cboEdit.SelectedValue)
                        If Trim(sUDFValue) = "" Then
                            sUDFValue = "@U_" & dr.Item("aliasID") & ","
                        Else
                            sUDFValue &= "@U_" & dr.Item("aliasID") & ","
                        End If
                End Select
            ElseIf dr.Item("dataType") = "D" Then
                Dim txtDate As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr.Item("aliasID")), TextBox)
                ' A blank date becomes SQL NULL. Otherwise the text is parsed with CDate and
                ' written as a quoted yyyy-MM-dd HH:mm:ss literal, so the stored value does not
                ' depend on how the date was typed.
                sUDFValue &= If(Trim(txtDate.Text) = "", "NULL,", "'" & Format(CDate(txtDate.Text), "yyyy-MM-dd HH:mm:ss") & "',")
            ElseIf dr.Item("dataType") = "N" Then
                Select Case dr.Item("validationType")
                    Case "N"
                        Dim txtEdit As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr.Item("aliasID")), TextBox)
                        ' The typed text must pass IsNumeric. CDbl then normalises it, so 012.50
                        ' is written as '12.5' under a culture with a dot decimal separator.
                        If IsNumeric(txtEdit.Text) Then
                            If Trim(sUDFValue) = "" Then
                                sUDFValue = "'" & CDbl(txtEdit.Text) & "',"
                            Else
                                sUDFValue &= "'" & CDbl(txtEdit.Text) & "',"
                            End If
                        Else
                            ' In this first pass an invalid number only shows a message, appends
                            ' nothing and lets the loop go on. The second pass inside the
                            ' transaction repeats the check and stops the posting at that point.
                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr.Item("descr"), "'", ""), "Invalid entry")
                        End If

                    Case "V"
                        Dim cboEdit As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr.Item("aliasID")), DropDownList)
                        If IsNumeric(cboEdit.SelectedValue) Then
                            If Trim(sUDFValue) = "" Then
                                ' These entries end in a comma and a space. SQL reads that the
                                ' same as a bare comma, so the list stays valid.
                                sUDFValue = "'" & CDbl(cboEdit.SelectedValue) & "', "
                            Else
                                sUDFValue &= "'" & CDbl(cboEdit.SelectedValue) & "', "
                            End If
                        Else
                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr.Item("descr"), "'", ""), "Invalid entry")
                        End If
                End Select
            End If
            '/ END OF CUSTOM FIELDS VALUE POPULATION
        Next
        ' gen serves both the duplicate-number check and the connection for the transaction.
        Dim gen As New BasePage
        Dim sqlStmt As String = ""
        Dim dt As New DataTable
        Dim newTrans As Boolean = True

        ' A draft being posted always gets a fresh number. A direct post keeps the number passed
        ' in. Because transNo is ByRef, the caller sees whichever number is finally used.
        If Session("stat") = "Draft" Then transNo = GenerateNewTransNo()

' Target of the retry jump below. The jump repeats the lookup until a number is found that no
' header uses.
GenerateNewTransNo:

        ' Asks greceipth whether the candidate number already exists. While it does, a new number
        ' is generated and checked again, so the code past this point only runs with a number
        ' absent from the header table.
        sqlStmt = "Select * From greceipth where transNo = '" & Trim(transNo) & "'"
        dt = gen.GetSQLQuery(sqlStmt, Session("dbName"))
        If dt.Rows.Count > 0 Then
            newTrans = True
            transNo = GenerateNewTransNo()
            GoTo GenerateNewTransNo
        Else
            newTrans = False


            ' One connection, one command and one ReadCommitted transaction carry every statement
            ' below. Header, lines, serial links, stock and movement rows are therefore committed
            ' together or rolled back together.
            Dim cn As New MySqlConnection
            Dim cm As New MySqlCommand
            Dim da As New MySqlDataAdapter
            Dim ds1 As New DataSet
            cn = gen.GetConnection(Session("dbName"))
            cn.Open()
            Dim tr As MySqlTransaction = cn.BeginTransaction(IsolationLevel.ReadCommitted)
            With cm
                .Connection = cn
                .Transaction = tr
            End With
            Try

                '/ BUILDS UPDATE/S FIELDS
                Dim updtUdf As String = ""
                ' Rebuilds the custom fields as a SET clause for the draft update. Text fields
                ' reuse the @U_ parameters already held in udfValues, while dates and numbers are
                ' written as literals. For example, color (text) and weight 2.5 (numeric) give
                ' "U_color = @U_color,U_weight = '2.5',".
                ds = CustomFields(g_TableName)
                For Each dr In ds.Rows
                    '/ GET VALUE
                    If dr.Item("dataType") = "A" OrElse dr.Item("dataType") = "T" Then
                        Select Case dr.Item("validationType")
                            ' Text fields only add "U_alias = @U_alias,". Their values come from
                            ' udfValues when the command is run.
                            Case "N"
                                Dim txtEdit As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr.Item("aliasID")), TextBox)
                                If Trim(updtUdf) = "" Then
                                    updtUdf = "U_" & dr.Item("aliasID") & " = @U_" & dr.Item("aliasID") & ","
                                Else
                                    updtUdf &= "U_" & dr.Item("aliasID") & " = @U_" & dr.Item("aliasID") & ","
                                End If
                            Case "V"
                                Dim cboEdit As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr.Item("aliasID")), DropDownList)
                                If Trim(updtUdf) = "" Then
                                    updtUdf = "U_" & dr.Item("aliasID") & " = @U_" & dr.Item("aliasID") & ","
                                Else
                                    updtUdf &= "U_" & dr.Item("aliasID") & " = @U_" & dr.Item("aliasID") & ","
                                End If
                        End Select
                    ElseIf dr.Item("dataType") = "D" Then
                        Dim txtDate As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr.Item("aliasID")), TextBox)
                        ' A blank date gives "U_alias = NULL,". Otherwise it gives a quoted
                        ' yyyy-MM-dd HH:mm:ss literal, as in the first pass.
                        updtUdf &= "U_" & dr.Item("aliasID") & " = " & If(Trim(txtDate.Text) = "", "NULL,", "'" & Format(CDate(txtDate.Text), "yyyy-MM-dd HH:mm:ss") & "',")
                    ElseIf dr.Item("dataType") = "N" Then
                        Select Case dr.Item("validationType")
                            Case "N"
                                Dim txtEdit As TextBox = TryCast(pnlUDF.FindControl("txtU_" & dr.Item("aliasID")), TextBox)
                                ' An invalid number here ends the posting. The statements that
                                ' write data all run after this loop, so nothing has been written
                                ' yet when the rollback happens.
                                If IsNumeric(txtEdit.Text) Then
                                    If Trim(updtUdf) = "" Then
                                        updtUdf = "U_" & dr.Item("aliasID") & " = '" & CDbl(txtEdit.Text) & "',"
                                    Else
                                        updtUdf &= "U_" & dr.Item("aliasID") & " = '" & CDbl(txtEdit.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr.Item("descr"), "'", ""), "Invalid entry")
                                    ' Rollback, release and close happen before Exit Sub, so the
                                    ' transaction and the connection are not left open.
                                    tr.Rollback()
                                    da.Dispose()
                                    cm.Dispose()
                                    cn.Close()
                                    Exit Sub
                                End If
                            Case "V"
                                Dim cboEdit As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & dr.Item("aliasID")), DropDownList)
                                If IsNumeric(cboEdit.SelectedValue) Then
                                    If Trim(updtUdf) = "" Then
                                        updtUdf = "U_" & dr.Item("aliasID") & " = '" & CDbl(cboEdit.SelectedValue) & "', "
                                    Else
                                        updtUdf &= "U_" & dr.Item("aliasID") & " = '" & CDbl(cboEdit.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr.Item("descr"), "'", ""), "Invalid entry")
                                    ' Same stop as for a typed number, applied to a numeric value
                                    ' picked from a list.
                                    tr.Rollback()
                                    da.Dispose()
                                    cm.Dispose()
                                    cn.Close()
                                    Exit Sub
                                End If
                        End Select
                    End If
                Next


                ' A draft is posted only when the session status is Draft and a draft number is
                ' stored in Session transNo. Every other case inserts a new header. Both paths
                ' then give the lines and the serial rows the new number.
                If Session("stat") = "Draft" And Session("transNo") <> "" Then

                    ' updtUdf sits before addedByuser, so its trailing comma is always followed by
                    ' a column. Both dates pass through CDate and are stored as yyyy-MM-dd, which
                    ' drops any time part. CDbl needs lblTotalQty to hold a number, and the row to
                    ' update is found by draftNo.
                    sqlStmt = "Update greceipth set " & _
                        "   transno = '" & Trim(transNo) & "', " & _
                        "   status = 'Posted', " & _
                        "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                        "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                        "   toWarehouse = @toWarehouse, " & _
                        "   issuetype = @issuetype, " & _
                        "   docReference = @docReference, " & _
                        "   remarks = @remarks, " & _
                        "   dtlastModified = now(), " & _
                        updtUdf & _
                        "   addedByuser = '" & Session("usercd") & "', " & _
                        "   ttlqty = '" & CDbl(lblTotalQty.Text) & "' " & _
                        "Where draftNo = '" & Session("transNo") & "' "
                    With cm
                        .CommandText = sqlStmt
                        .CommandType = CommandType.Text
                        ' The shared command is cleared first, so no binding from an earlier
                        ' statement remains. Then the four header values and every text custom
                        ' field are bound by name.
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@toWarehouse", cboToWarehouse.SelectedValue)
                        .Parameters.AddWithValue("@issuetype", cboType.SelectedValue)
                        .Parameters.AddWithValue("@docReference", Trim(txtDocReference.Text))
                        .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        For Each udf In udfValues
                            .Parameters.AddWithValue(udf.Key, udf.Value)
                        Next
                        .ExecuteNonQuery()
                        ' Cleared after the update, so the plain statements that follow run on cm
                        ' without leftover parameters.
                        .Parameters.Clear()
                    End With

                    ' Lines saved under the draft number are moved to the new number and marked
                    ' POSTED. The next statement moves serial rows from the draft number in the
                    ' same way.
                    sqlStmt = "Update greceiptl set " & _
                        "   transno='" & Trim(transNo) & "', " & _
                        "   lnstatus='POSTED' where transno='" & Session("transNo") & "' "
                    With cm
                        .CommandText = sqlStmt
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                    sqlStmt = "Update serialtrans set " & _
                        "   transno='" & Trim(transNo) & "' where transno='" & Session("transNo") & "' "
                    With cm
                        .CommandText = sqlStmt
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                Else
                    'direct posting

                    sqlStmt = "Insert Into greceipth ( " & _
                        "transno, " & _
                        " brcode, " & _
                        " status, " & _
                        " transDate, " & _
                        " documentDate, " & _
                        " toWarehouse, " & _
                        " issuetype, " & _
                        " docReference, " & _
                        " remarks, " & _
                        " dtadded, " & _
                        " addedByuser, " & _
                        sUDF1 & _
                        " ttlqty " & _
                        " ) Values ( " & _
                        " '" & Trim(transNo) & "', " & _
                        " '" & Session("brcode") & "', " & _
                        " 'Posted', " & _
                        " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                        " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                        " @toWarehouse, " & _
                        " @issuetype, " & _
                        " @docReference, " & _
                        " @remarks, " & _
                        " now(), " & _
                        " '" & Session("usercd") & "', " & _
                        sUDFValue & _
                        " '" & CDbl(lblTotalQty.Text) & "' " & _
                        " ) "
                    ' The insert places the sUDF1 columns and the sUDFValue values before ttlqty.
                    ' Both lists come from one pass over the same field rows, so their order and
                    ' length must stay matched.
                    With cm
                        .CommandText = sqlStmt
                        .CommandType = CommandType.Text
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@toWarehouse", cboToWarehouse.SelectedValue)
                        .Parameters.AddWithValue("@issuetype", cboType.SelectedValue)
                        .Parameters.AddWithValue("@docReference", Trim(txtDocReference.Text))
                        .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        For Each udf In udfValues
                            .Parameters.AddWithValue(udf.Key, udf.Value)
                        Next
                        .ExecuteNonQuery()
                        .Parameters.Clear()
                    End With

                    ' A direct post has no draft number. Its lines are the rows AddItem inserts
                    ' with an empty transno and lnstatus for this branch and user. Every such row
                    ' is given the new number and marked POSTED.
                    sqlStmt = "Update greceiptl set " & _
                        "   transno='" & Trim(transNo) & "', " & _
                        "   lnstatus='POSTED' where transno='' " & _
                        "       and lnstatus='' " & _
                        "       and brcode='" & Session("brcode") & "'" & _
                        "       and usercd='" & Session("usercd") & "'"
                    With cm
                        .CommandText = sqlStmt
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                    ' Serial rows are matched by empty transno, module GR, active flag and adding
                    ' user. There is no branch filter here, unlike the line update above.
                    sqlStmt = "Update serialtrans set " & _
                        "   transno='" & Trim(transNo) & "' where transno='' " & _
                        "       and fromModule = 'GR' " & _
                        "       and isActive = '1' " & _
                        "       and addedByUser='" & Session("usercd") & "'"
                    With cm
                        .CommandText = sqlStmt
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                End If

                'maintain inventory here
                cm.Parameters.Clear()
                ' Bound once here and left in place for the whole loop. Every itemBranch statement
                ' below relies on @toWarehouse, and the loop never clears the parameters.
                cm.Parameters.AddWithValue("@toWarehouse", cboToWarehouse.SelectedValue)
                Dim dtDetl As New DataTable
                Dim beginQty As Double = 0
                ' Reads the lines now carrying the new number. Because of the left joins, a line
                ' whose item has no stock row in the target warehouse gets onhand 0, and a line
                ' whose item is missing gets ManageItemBy NONE and an empty name.
                sqlStmt = " Select ifnull(o.stat,0) as stat, " & _
                        "        t.greceiptlID as troutln, " & _
                        "        ifnull(i.itmnme,'') as itemname, " & _
                        "        ifnull(i.ManageItemBy,'NONE') as ManageItemBy, " & _
                        "        ifnull(o.onhand,0) as onhand, " & _
                        "        t.qty, " & _
                        "        t.itemcd as itemcode " & _
                        " From greceiptl t " & _
                        " Left Join itembranch o on t.itemcd=o.itemcode and o.brcode='" & Session("brcode") & "'" & _
                        " and o.warehouse=@toWarehouse " & _
                        " Left outer Join Item i on t.itemcd=i.itmcode " & _
                        " where t.transno='" & Trim(transNo) & "' " & _
                        "       and t.brcode='" & Session("brcode") & "'"
                With cm
                    .CommandText = sqlStmt
                    .CommandTimeout = 360
                End With
                ' The adapter runs cm, so it reads inside the open transaction and sees the line
                ' updates made above before they are committed.
                da = New MySqlDataAdapter(cm)
                da.Fill(ds1)
                dtDetl = ds1.Tables(0)
                For Each dr In dtDetl.Rows
                    ' Starting value for the movement row. It is replaced by the fresh read below
                    ' whenever a stock row exists.
                    beginQty = CDbl(dr.Item("onhand"))

                    Dim dtOnHand As New DataTable
                    Dim dsOnHand As New DataSet
                    ' Stock is read again for each line. When the same item appears on two lines,
                    ' the second line sees what the first added. For example, onhand 10 with lines
                    ' of 3 and 4 records 10 to 13, then 13 to 17.
                    sqlStmt = " Select itemcode, " & _
                                "         ifnull(onhand,0) as onhand " & _
                                " From itembranch t " & _
                                " where itemcode='" & Replace(dr.Item("itemcode"), "'", "''") & "' " & _
                                "       and brcode='" & Replace(Session("brcode"), "'", "''") & "'" & _
                                "       and warehouse = @toWarehouse"
                    With cm
                        .CommandText = sqlStmt
                        .CommandTimeout = 360
                    End With
                    da = New MySqlDataAdapter(cm)
                    da.Fill(dsOnHand)
                    dtOnHand = dsOnHand.Tables(0)
                    ' When no stock row exists for this item, branch and warehouse, one is created
                    ' with onHand equal to the line quantity and stat 1. beginQty then stays at
                    ' the joined value of 0.
                    If dtOnHand.Rows.Count = 0 Then
                        sqlStmt = "Insert into itemBranch ( " &
                                "itemcode, " &
                                " brcode, " &
                                " warehouse, " &
                                " onHand, " &
                                " isComitted, " &
                                " onOrder, " &
                                " stat " &
                                " ) Values ( " &
                                " '" & Replace(Trim(dr.Item("itemcode")), "'", "''") & "', " &
                                " '" & Replace(Session("brcode"), "'", "''") & "', " &
                                " @toWarehouse, " &
                                " '" & CDbl(dr.Item("qty")) & "', " &
                                " '0', " &
                                " '0', " &
                                " '1' " & _
                                " ) "
                        With cm
                            .CommandText = sqlStmt
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With
                    Else
                        ' Item(1) is the onhand column of the fresh read. The update adds the line
                        ' quantity inside SQL, so the stored total grows from its current value.
                        beginQty = CDbl(dtOnHand.Rows(0).Item(1))
                        sqlStmt = "Update itemBranch Set " & _
                            "   onHand = (onhand + " & dr.Item("qty") & ") " & _
                            "where itemCode = '" & Replace(dr.Item("itemcode"), "'", "''") & "' " & _
                            "   and brcode = '" & Replace(Session("brcode"), "'", "''") & "'" & _
                            "   and warehouse = @toWarehouse"
                        With cm
                            .CommandText = sqlStmt
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With
                    End If

                    ' insert means in stock'
                    sqlStmt = "Insert Into InventoryMovement ( " & _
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
                       "   '" & Replace(Trim(dr.Item("itemcode")), "'", "''") & "', " & _
                       "   '" & Replace(Trim(dr.Item("itemname")), "'", "''") & "', " & _
                       "   'GR', " & _
                       "   '" & Replace(Trim(transNo), "'", "''") & "', " & _
                       "   '" & dr.Item("troutln") & "', " & _
                       "   '" & CDbl(dr.Item("qty")) & "', " & _
                       "   '0', " & _
                       "   '" & 0 & "', " & _
                       "   'PHP', " & _
                       "   '', " & _
                       "   '" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "', " & _
                       "   now(), " & _
                       "   '" & Session("usercd") & "', " & _
                       "   '" & beginQty & "', " & _
                       "   '" & beginQty + (CDbl(dr.Item("qty"))) & "' " & _
                       "  )     "
                    ' Writes one movement row for each line: InQty is the line quantity, OutQty
                    ' and unit price are 0, currency is PHP and the serial is empty. endQty is
                    ' beginQty plus qty.
                    With cm
                        .CommandText = sqlStmt
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With

                    ' Items whose ManageItemBy is anything but NONE (compared in upper case) also
                    ' update stock for each serial or batch.
                    If UCase(dr.Item("ManageItemBy")) <> "NONE" Then
                        Dim ds2 As New DataSet
                        Dim dt2 As New DataTable
                        ' The serial rows for this line are found by item, by LID equal to the
                        ' line's greceiptlID, and by the new number that the serial update above
                        ' gave them.
                        sqlStmt = "Select serialNo, " & _
                                    "         itemcode, " & _
                                    "       transID, " & _
                                    "       expirationDate, " & _
                                    "       qty, " & _
                                    "       ifnull((select wrhse from arcreditmemol where invlID=S.lid),'') as wrhse" & _
                                    " From SerialTrans S " & _
                                    " where itemcode='" & Replace(Trim(dr.Item("itemcode")), "'", "''") & "' " & _
                                    "       and LID = '" & dr.Item("troutln") & "' " & _
                                    "       and transNo ='" & Replace(Trim(transNo), "'", "''") & "'"
                        With cm
                            .CommandText = sqlStmt
                            .CommandTimeout = 360
                        End With
                        da = New MySqlDataAdapter(cm)
                        da.Fill(ds2)
                        dt2 = ds2.Tables(0)
                        For Each obj In dt2.Rows
                            Dim ds3 As New DataSet
                            Dim dt3 As New DataTable
                            Dim sysBeginQty As Double
                            sysBeginQty = 0

                            ' OSRI holds the remaining quantity per item, serial and warehouse.
                            sqlStmt = "Select serialNo, ifnull(remQty,0) as remQty " & _
                                " From OSRI  " & _
                                " where itemcode='" & Replace(Trim(dr.Item("itemcode")), "'", "''") & "'" & _
                                "    and serialNo='" & Replace(Trim(obj.Item("serialNo")), "'", "''") & "'" & _
                                "    and warehouseCode ='" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "' "
                            With cm
                                .CommandText = sqlStmt
                                .CommandTimeout = 360
                            End With
                            da = New MySqlDataAdapter(cm)
                            da.Fill(ds3)
                            dt3 = ds3.Tables(0)
                            ' For a new serial in this warehouse, a row is inserted with sysserial
                            ' set to the line id, status '0', and qty and remqty both set to the
                            ' serial's quantity. The expiration date is null when the stored value
                            ' is not a date.
                            If dt3.Rows.Count = 0 Then
                                Dim sysExpiration As Nullable(Of Date)
                                If IsDate(obj.Item("expirationDate")) Then
                                    sysExpiration = CDate(obj.Item("expirationDate"))
                                Else
                                    sysExpiration = Nothing
                                End If

                                sqlStmt = "Insert Into osri ( " & _
                               "   itemCode, " & _
                               "   sysserial, " & _
                               "   serialno, " & _
                               "   `status`, " & _
                               "   brcode, " & _
                               "   dtAdded, " & _
                               "   isLayAway, " & _
                               "   qty, " & _
                               "   remqty, " & _
                               "   warehousecode, " & _
                               "   expirationDate " & _
                               "   ) Values ( " & _
                               "       '" & Replace(Trim(dr.Item("itemcode")), "'", "''") & "', " & _
                               "       '" & Replace(Trim(dr.Item("troutln")), "'", "''") & "', " & _
                               "       '" & Replace(Trim(obj.Item("serialNo")), "'", "''") & "', " & _
                               "       '0', " & _
                               "       '" & Session("brcode") & "', " & _
                               "       now(), " & _
                               "       '0', " & _
                               "       '" & CDbl(obj.Item("qty")) & "', " & _
                               "       '" & CDbl(obj.Item("qty")) & "', " & _
                               "       '" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "', " & _
                               "      " & IIf(IsNothing(sysExpiration), "null", "'" & Format(sysExpiration, "yyyy-MM-dd") & "'") & " " & _
                               "  )     "
                                With cm
                                    .CommandText = sqlStmt
                                    .CommandType = CommandType.Text
                                    .ExecuteNonQuery()
                                End With
                            Else
                                sysBeginQty = CDbl(dt3.Rows(0).Item(1))
                                ' status is assigned before remQty. MySQL applies single-table
                                ' UPDATE assignments from left to right, so the case reads the old
                                ' remQty. For example, remQty -2 plus 2 gives 0 and status '1',
                                ' while 0 plus 5 gives 5 and status '0'.
                                sqlStmt = "Update OSRI set " &
                                    "   `status`= (case (`remQty` + " & CDbl(obj.Item("qty")) & ") when 0 then '1' else '0' " &
                                    " end), " &
                                    "   `remQty`= (`remQty` + " & CDbl(obj.Item("qty")) & ") " &
                                    " where itemcode='" & Replace(Trim(dr.Item("itemcode")), "'", "''") & "'" &
                                    "    and serialNo='" & Replace(Trim(obj.Item("serialNo")), "'", "''") & "'" &
                                    "    and warehouseCode ='" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "' "
                                With cm
                                    .CommandText = sqlStmt
                                    .CommandType = CommandType.Text
                                    .ExecuteNonQuery()
                                End With
                            End If

                            ' Writes one movement row per serial. It starts from sysBeginQty,
                            ' which is 0 for a newly inserted serial, and ends at that value plus
                            ' the serial's quantity.
                            sqlStmt = "Insert Into serialbatchinventorymovement ( " & _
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
                               "   '" & Replace(Trim(dr.Item("itemcode")), "'", "''") & "', " & _
                               "   '" & Replace(Trim(dr.Item("itemname")), "'", "''") & "', " & _
                               "   'GR', " & _
                               "   '" & Replace(Trim(transNo), "'", "''") & "', " & _
                               "   '" & dr.Item("troutln") & "', " & _
                               "   '" & CDbl(obj.Item("qty")) & "', " & _
                               "   '0', " & _
                               "   '" & 0 & "', " & _
                               "   'PHP', " & _
                               "   '" & Replace(Trim(obj.Item("serialNo")), "'", "''") & "', " & _
                               "   '" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "', " & _
                               "   now(), " & _
                               "   '" & Session("usercd") & "', " & _
                               "   '" & sysBeginQty & "', " & _
                               "   '" & sysBeginQty + (CDbl(obj.Item("qty"))) & "' " & _
                               "  )     "
                            With cm
                                .CommandText = sqlStmt
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With

                        Next
                    End If


                Next

                ' Reached only after every line and serial has been written. Any exception before
                ' this point jumps to the Catch, which rolls back the whole posting.
                tr.Commit()
                da.Dispose()
                cm.Dispose()
                cn.Close()

                ' GetPrintLayout builds its print links from Session transNo, so the session must
                ' hold the posted number before that call.
                Session("transNo") = transNo

                '/ TO INDICATE THAT NO CHANGES HAPPEN
                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False
                lblStatus.Text = "Posted"
                Session("stat") = "Posted"
                InitializeSession()
                ViewData()
                GetPrintLayout()

                btnPost.Visible = False
                btnCancel.Visible = False
                btnSaveAsDraft.Visible = False

                ' The print button stays enabled for the Draft, Closed, Open and Posted statuses
                ' and is disabled for any other status.
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If

                ' allow creation of new transaction'
                Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                ' ActionPanel may not contain btnAddNew, so the button is checked for Nothing
                ' before it is shown.
                If Not IsNothing(btnAddNew) Then btnAddNew.Visible = True

                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
                PopulateItems()
                ' Runs after PopulateItems so it locks the rebound rows. It also hides the delete
                ' column and disables the serial entry.
                EnableDisableGvList(False)
                Session("EditMode") = "False"
                ShowPopupMessage("Record Successfully Saved!", "Saved!")
            Catch ex As Exception
                ' The rollback undoes every statement since BeginTransaction. Single quotes are
                ' stripped from the error text, as with the other popup messages in this code.
                tr.Rollback()
                da.Dispose()
                cm.Dispose()
                cn.Close()
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If
    End Sub

End Class
