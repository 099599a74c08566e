Imports MySql.Data.MySqlClient
Imports System.Data
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports System.Web
Imports QCore.CoreUtil
Imports QCore.CoreConstants
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Posts the return inside one MySQL transaction. It settles the final number, converts a saved
    ''' draft header or inserts a new one, and re-keys the lines and serial rows to that number.
    ''' Then, for each line, it raises stock, logs movements, adds or tops up serial and batch
    ''' records, and unwinds the delivery or pick the line came from. Because transNo is ByRef, the
    ''' number chosen here is copied back to the argument the caller passed. After the commit the
    ''' page is reloaded in read-only Open state. Any exception inside the Try rolls back everything
    ''' not yet committed.
    ''' </summary>
    Sub PostDocument(ByRef transNo As String)
        ' ogen is used only to obtain the connection. Every statement below runs through cmd, so
        ' each one joins SQLtrans and is undone together with the rest on rollback.
        Dim ogen As New BasePage
        Dim strSQL As String = ""
        Dim dt As New DataTable
        ' Starts True so the numbering loop runs at least once. It turns False only when a number
        ' that is not yet in returnh is found, and that same pass does all of the writing.
        Dim isNewTrans As Boolean = True
        ' Set by any line based on a delivery. If it is still True after the last line, the return
        ' header is closed at the end. The ExchangeItem branch sets it back to False.
        Dim isDel As Boolean = False
        ' Tells the Catch whether the commit has already happened. A failure in the page refresh
        ' after the commit then neither attempts a rollback nor reports the record as unsaved.
        Dim isCommitted As Boolean = False
        Dim conn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim SQLtrans As MySqlTransaction
        Dim dta As New MySqlDataAdapter
        Dim ds As New DataSet
        ' Holds the highest numeric tail found for the branch. It is a Long so the unsigned value
        ' returned by the MAX query fits.
        Dim lastTrans As Long = 0
        ' The connection for the session's database comes from the page helper, so the New
        ' instance created above is simply replaced.
        conn = ogen.GetConnection(CType(Session("dbName"), String))
        conn.Open()
        ' Serializable isolation keeps the number lookup, the stock reads and all updates in one
        ' unit. In InnoDB, plain reads inside a serializable transaction take shared locks, so
        ' another transaction that wants to write the same rows has to wait.
        SQLtrans = conn.BeginTransaction(IsolationLevel.Serializable)

        ' Both the connection and the transaction are attached to the single command object, which
        ' is reused for every query and update below.
        With cmd
            .Connection = conn
            .Transaction = SQLtrans
        End With
        ' A draft never keeps its draft number as its posted number. The next number is always
        ' taken from the branch's highest numeric tail in returnh, whatever transNo held on entry.
        If Session("stat") = "Draft" Then

            Dim ds3 As New DataSet
            ' right(transNo,6) cast as unsigned reads the last six characters of each number as an
            ' integer. ifnull turns an empty branch into 0, so the first number issued ends in
            ' 000001.
            strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM returnh " &
                        "where brcode='" & Session("brcode") & "'"
            cmd.CommandText = strSQL
            cmd.CommandTimeout = 360
            dta = New MySqlDataAdapter(cmd)
            dta.Fill(ds3)
            dt = ds3.Tables(0)

            ' MAX returns exactly one row, so only the first row is read before leaving the loop.
            For Each dRow In dt.Rows
                lastTrans = dRow.Item("MaxTrans")
                Exit For
            Next
            ' Example: branch code B1 with highest tail 000041 gives lastTrans 41, and the
            ' candidate becomes RET-B1-000042. PadLeft keeps the sequence at six digits with
            ' leading zeros.
            transNo = "RET-" & Session("brcode") & "-" & (lastTrans + 1).ToString().PadLeft(6, "0"c)
        End If

        ' Each pass either finds the candidate already used in returnh and replaces it with max+1,
        ' or finds it free and runs the whole posting in the Else branch. After that branch runs,
        ' isNewTrans is False and the loop stops.
        While isNewTrans = True

            Dim ds1 As New DataSet
            ' For a new document the candidate is the number shown in txtTransNo. For a draft it
            ' is the number built above. Only an exact match after trimming counts as taken.
            strSQL = "Select * From returnh where transNo = '" & Trim(transNo) & "'"
            cmd.CommandText = strSQL
            cmd.CommandTimeout = 360
            dta = New MySqlDataAdapter(cmd)
            dta.Fill(ds1)
            dt = ds1.Tables(0)

            ' Example: txtTransNo holds RET-B1-000042, but another post has already used it. The
            ' branch max is now 42, so the candidate becomes RET-B1-000043, and the next pass
            ' checks that value in turn.
            If dt.Rows.Count > 0 Then
                isNewTrans = True

                Dim ds3 As New DataSet
                strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM returnh " &
                            "where brcode='" & Session("brcode") & "'"
                cmd.CommandText = strSQL
                cmd.CommandTimeout = 360
                dta = New MySqlDataAdapter(cmd)
                dta.Fill(ds3)
                dt = ds3.Tables(0)

                For Each dRow In dt.Rows
                    lastTrans = dRow.Item("MaxTrans")
                    Exit For
                Next
                ' The new candidate is not assumed free. Control returns to the top of the loop,
                ' which queries returnh for it again.
                transNo = "RET-" & Session("brcode") & "-" & (lastTrans + 1).ToString().PadLeft(6, "0"c)
            Else
                ' Cleared before any writing. An Exit Sub or an exception in this branch therefore
                ' ends the post instead of retrying with another number.
                isNewTrans = False

                ' Everything from here to the commit is undone by the Catch on any exception.
                ' Examples are a CDbl on non-numeric totals, a custom field control that cannot be
                ' found, or a statement the server rejects.
                Try

                    ' CDbl runs on this text in both the update and the insert. A blank or
                    ' non-numeric rate is therefore replaced by 1 rather than making CDbl throw.
                    If Not IsNumeric(txtExchangeRate.Text) Then
                        txtExchangeRate.Text = "1"
                    End If

                    ' Only a saved draft, one that has a session number, is converted in place by
                    ' updating its header row through draftNo. A Draft status with an empty
                    ' session number falls through to the insert path and is posted as a new
                    ' document.
                    If Session("stat") = "Draft" And Session("transNo") <> "" Then

                        ' Collects "U_alias = 'value'," assignments for the user-defined columns.
                        ' The text is spliced into the SET list just before totalPaymentDue, so
                        ' its trailing comma is always followed by another assignment.
                        Dim strCustomFields As String = ""
                        Dim dtUF As New DataTable
                        ' Each row describes one user field. dataType A values are written as
                        ' quoted, escaped text, while dataType N values must pass IsNumeric and go
                        ' through CDbl. validationType N reads a text box named txtU_ plus the
                        ' alias, and V reads a drop-down named cboU_ plus the alias. Rows with any
                        ' other code add nothing.
                        dtUF = CustomFields(g_TableName)
                        For Each r In dtUF.Rows
                            If r.Item("dataType") = "A" Then
                                Select Case r.Item("validationType")
                                    Case "N"
                                        ' TryCast gives Nothing when the panel has no control of
                                        ' that name and type. The read of .Text that follows then
                                        ' throws, and the Catch rolls back.
                                        Dim txtU_Field As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r.Item("aliasID")), TextBox)
                                        If Trim(strCustomFields) = "" Then
                                            ' Text box values are escaped with
                                            ' MySqlHelper.EscapeString and trimmed before being
                                            ' quoted into the assignment.
                                            strCustomFields = "U_" & r.Item("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(txtU_Field.Text)) & "',"
                                        Else
                                            strCustomFields = strCustomFields & "U_" & r.Item("aliasID") & " = '" & Trim(MySqlHelper.EscapeString(txtU_Field.Text)) & "',"
                                        End If
                                    Case "V"
                                        ' Drop-down values are quoted after single quotes are
                                        ' doubled, rather than through EscapeString.
                                        Dim txtU_Field As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r.Item("aliasID")), DropDownList)
                                        If Trim(strCustomFields) = "" Then
                                            strCustomFields = "U_" & r.Item("aliasID") & " = '" & Trim(Replace(txtU_Field.SelectedValue, "'", "''")) & "',"
                                        Else
                                            strCustomFields = strCustomFields & "U_" & r.Item("aliasID") & " = '" & Trim(Replace(txtU_Field.SelectedValue, "'", "''")) & "',"
                                        End If
                                End Select
                            ElseIf r.Item("dataType") = "N" Then

                                Select Case r.Item("validationType")
                                    Case "N"
                                        ' Numeric text goes through CDbl and is then written
                                        ' inside quotes, so MySQL converts the quoted number to
                                        ' the column's type on update.
                                        Dim txtU_Field As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r.Item("aliasID")), TextBox)
                                        If IsNumeric(txtU_Field.Text) Then
                                            If Trim(strCustomFields) = "" Then
                                                strCustomFields = "U_" & r.Item("aliasID") & " = '" & CDbl(txtU_Field.Text) & "',"
                                            Else
                                                strCustomFields = strCustomFields & "U_" & r.Item("aliasID") & " = '" & CDbl(txtU_Field.Text) & "',"
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(r.Item("descr"), "'", ""), "Invalid entry")
                                        End If

                                    Case "V"
                                        Dim txtU_Field As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r.Item("aliasID")), DropDownList)
                                        If IsNumeric(txtU_Field.SelectedValue) Then
                                            If Trim(strCustomFields) = "" Then
                                                strCustomFields = "U_" & r.Item("aliasID") & " = '" & CDbl(txtU_Field.SelectedValue) & "', "
                                            Else
                                                strCustomFields = strCustomFields & "U_" & r.Item("aliasID") & " = '" & CDbl(txtU_Field.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(r.Item("descr"), "'", ""), "Invalid entry")
                                        End If
                                End Select
                            End If
                        Next

                        ' The header becomes Open and takes the final number in transNo. Customer,
                        ' terms, currency, document type, reference, remarks, sales person and
                        ' return type are sent as parameters. Dates, amounts and the custom-field
                        ' text are written into the statement itself. Dates are reformatted to
                        ' yyyy-MM-dd, so MySQL reads them the same way whatever culture CDate
                        ' parsed them with.
                        strSQL = "Update returnh " +
                            "Set    transNo = '" & transNo & "', " +
                            "   brcode = '" & Session("brcode") & "', " +
                            "   status = 'Open', " +
                            "   transDate = '" & Format(CDate(Me.txtTransDate.Text), "yyyy-MM-dd") & "', " +
                            "   deliveryDate = '" & Format(CDate(Me.txtDeliveryDate.Text), "yyyy-MM-dd") & "', " +
                            "   documentDate = '" & Format(CDate(Me.txtDocumentDate.Text), "yyyy-MM-dd") & "', " +
                            "   customercode = @customerCode, " +
                            "   paymentTerms = @paymentTerms, " +
                            "   currencyCode = @currencyCode, " +
                            "   exchangerate = '" & CDbl(Me.txtExchangeRate.Text) & "', " +
                            "   doctype = @docType, " +
                            "   customerRefNo = @customerRefNo, " +
                            "   remarks = @remarks, " +
                            "   totalBeforeDiscount = '" & CDbl(Me.txtTotalBeforeDiscount.Text) & "', " +
                            "   discount = '" & CDbl(Me.txtDiscount.Text) & "', " +
                            "   freight = '" & CDbl(Me.txtFreight.Text) & "', " +
                            "   tax = '" & CDbl(Me.txtTax.Text) & "', " & strCustomFields +
                            "   totalPaymentDue = '" & CDbl(Me.txtTotalPaymentDue.Text) & "', " +
                            "   salesPerson = @salesPerson, " +
                            "   dtLastModified  = now(), " +
                            "   lastModifiedByUser = '" & Session("usercd") & "', " +
                            "   returnType = @returnType " +
                            " where draftNo = '" & Trim(CStr(Session("transNo"))) & "' "

                        ' cmd is reused for every statement, so leftover parameters are cleared
                        ' before the named ones for this update are attached.
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@customerCode", Trim(Me.txtCustomerCode.Text))
                        cmd.Parameters.AddWithValue("@paymentTerms", Me.cboPaymentTerms.SelectedValue)
                        cmd.Parameters.AddWithValue("@currencyCode", Me.cboCurrency.SelectedValue)
                        cmd.Parameters.AddWithValue("@customerRefNo", Trim(Me.txtCustomerRefNo.Text))
                        cmd.Parameters.AddWithValue("@remarks", Trim(Me.txtRemarks.Text))
                        cmd.Parameters.AddWithValue("@docType", Me.cboDocType.SelectedValue)
                        cmd.Parameters.AddWithValue("@salesPerson", Me.cbosalesPerson.SelectedValue)
                        cmd.Parameters.AddWithValue("@returnType", cboReturnType.SelectedValue)
                        ' Affects the header row whose draftNo equals the session number. That
                        ' row's transNo is overwritten with the final number.
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Draft lines are still keyed by the draft number. Moving them to the
                        ' final number is what lets the line query further down find them. openqty
                        ' starts equal to qty, and each line is marked POSTED.
                        strSQL = "Update returnl set    transNo = '" & transNo & "',    openqty=qty,    lnstatus='POSTED' where transno='" & Trim(Session("transNo")) & "' "

                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        '--change transNo  of serials
                        strSQL = "Update serialtrans set    transno='" & Trim(transNo) & "' where transno='" & Trim(Session("transNo")) & "' "

                        ' Serial and batch rows are re-keyed the same way. This has to happen
                        ' before the per-line serial lookup below, which searches by the final
                        ' number.
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                    Else
                        'new document
                        Dim strCustomFields As String = ""
                        ' strCustomFields holds the values and strCustomValues holds the matching
                        ' U_ column names. Both end in a comma, so they slot into the column list
                        ' and the value list just before totalPaymentDue.
                        Dim strCustomValues As String = ""
                        Dim dtUF As New DataTable
                        dtUF = CustomFields(g_TableName)
                        For Each r In dtUF.Rows
                            ' A snapshot taken before each field row is handled. It is compared
                            ' after the Select Case to tell whether this row appended a value.
                            Dim prevCustomFields As String = strCustomFields

                            If r.Item("dataType") = "A" Then
                                Select Case r.Item("validationType")
                                    Case "N"
                                        Dim txtU_Field As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r.Item("aliasID")), TextBox)
                                        If Trim(strCustomFields) = "" Then
                                            strCustomFields = "'" & Trim(MySqlHelper.EscapeString(txtU_Field.Text)) & "',"
                                        Else
                                            strCustomFields = strCustomFields & "'" & Trim(MySqlHelper.EscapeString(txtU_Field.Text)) & "',"
                                        End If
                                    Case "V"
                                        Dim txtU_Field As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r.Item("aliasID")), DropDownList)
                                        If Trim(strCustomFields) = "" Then
                                            strCustomFields = "'" & Trim(Replace(txtU_Field.SelectedValue, "'", "''")) & "',"
                                        Else
                                            strCustomFields = strCustomFields & "'" & Trim(Replace(txtU_Field.SelectedValue, "'", "''")) & "',"
                                        End If
                                End Select
                            ElseIf r.Item("dataType") = "N" Then

                                Select Case r.Item("validationType")
                                    Case "N"
                                        Dim txtU_Field As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r.Item("aliasID")), TextBox)
                                        If IsNumeric(txtU_Field.Text) Then
                                            If Trim(strCustomFields) = "" Then
                                                strCustomFields = "'" & CDbl(txtU_Field.Text) & "',"
                                            Else
                                                strCustomFields = strCustomFields & "'" & CDbl(txtU_Field.Text) & "',"
                                            End If
                                        Else
                                            ' On this path a non-numeric entry stops the post. The
                                            ' transaction is rolled back, the connection is closed
                                            ' and the Sub is left. Only SELECTs have run in the
                                            ' transaction so far, and isNewTrans is already False,
                                            ' so the loop does not retry.
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(r.Item("descr"), "'", ""), "Invalid entry")
                                            SQLtrans.Rollback()
                                            dta.Dispose()
                                            cmd.Dispose()
                                            conn.Close()
                                            Exit Sub
                                        End If

                                    Case "V"
                                        Dim txtU_Field As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r.Item("aliasID")), DropDownList)
                                        If IsNumeric(txtU_Field.SelectedValue) Then
                                            If Trim(strCustomFields) = "" Then
                                                strCustomFields = "'" & CDbl(txtU_Field.SelectedValue) & "', "
                                            Else
                                                strCustomFields = strCustomFields & "'" & CDbl(txtU_Field.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(r.Item("descr"), "'", ""), "Invalid entry")
                                            SQLtrans.Rollback()
                                            dta.Dispose()
                                            cmd.Dispose()
                                            conn.Close()
                                            Exit Sub
                                        End If
                                End Select
                            End If
                            ' A column name is added only when a value was appended, which keeps
                            ' names and values in the same order. Appending always adds at least a
                            ' quote and a comma, so a changed string reliably means a value was
                            ' added. Example: text field alias 5 holding abc gives values 'abc',
                            ' and columns U_5, while a row with an unknown dataType adds to
                            ' neither list.
                            If strCustomFields <> prevCustomFields Then
                                strCustomValues = strCustomValues & "U_" & r.Item("aliasID") & ","
                            End If
                        Next

                        ' Inserts the header directly as Open under the final number. It uses the
                        ' same split between parameters and literal values as the draft update,
                        ' and fills dtAdded and addedByuser instead of the last-modified fields.
                        strSQL = "Insert Into returnh " +
                                   "( " +
                                   " transno, " +
                                   " brcode, " +
                                   " status, " +
                                   " transDate, " +
                                   " deliveryDate, " +
                                   " documentDate, " +
                                   " customercode, " +
                                   " paymentTerms, " +
                                   " currencyCode, " +
                                    " exchangerate, " +
                                   " docType, " +
                                   " customerRefNo, " +
                                   " remarks, " +
                                   " totalBeforeDiscount, " +
                                   " discount, " +
                                   " freight, " +
                                   " tax, " + strCustomValues +
                                   " totalPaymentDue, " +
                                   " salesPerson, " +
                                   " dtAdded, " +
                                   " addedByuser, " +
                                   " returnType " +
                                   " ) " +
                                   " Values " +
                                   " ( " +
                                   " '" & Trim(transNo) & "', " +
                                   " '" & Session("brcode") & "', " +
                                   " 'Open', " +
                                   " '" & Format(CDate(Me.txtTransDate.Text), "yyyy-MM-dd") & "', " +
                                   " '" & Format(CDate(Me.txtDeliveryDate.Text), "yyyy-MM-dd") & "', " +
                                   " '" & Format(CDate(Me.txtDocumentDate.Text), "yyyy-MM-dd") & "', " +
                                   " @customerCode, " +
                                   " @paymentTerms, " +
                                    " @currencyCode, " +
                                   " '" & CDbl(Me.txtExchangeRate.Text) & "', " +
                                   " @docType, " +
                                   " @customerRefNo, " +
                                   " @remarks, " +
                                   " '" & CDbl(Me.txtTotalBeforeDiscount.Text) & "', " +
                                   " '" & CDbl(Me.txtDiscount.Text) & "', " +
                                   " '" & CDbl(Me.txtFreight.Text) & "', " +
                                   " '" & CDbl(Me.txtTax.Text) & "', " + strCustomFields +
                                   " '" & CDbl(Me.txtTotalPaymentDue.Text) & "', " +
                                   " @salesPerson, " +
                                   " now(), " +
                                   " '" & Session("usercd") & "', " +
                                   " @returnType " +
                                   " ) "
                        ' Parameters are bound by name, so the order in which they are added need
                        ' not follow the column order.
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@customerCode", Trim(Me.txtCustomerCode.Text))
                        cmd.Parameters.AddWithValue("@currencyCode", Me.cboCurrency.SelectedValue)
                        cmd.Parameters.AddWithValue("@customerRefNo", Trim(Me.txtCustomerRefNo.Text))
                        cmd.Parameters.AddWithValue("@remarks", Trim(Me.txtRemarks.Text))
                        cmd.Parameters.AddWithValue("@paymentTerms", Me.cboPaymentTerms.SelectedValue)
                        cmd.Parameters.AddWithValue("@docType", Me.cboDocType.SelectedValue)
                        cmd.Parameters.AddWithValue("@salesPerson", Me.cbosalesPerson.SelectedValue)
                        cmd.Parameters.AddWithValue("@returnType", cboReturnType.SelectedValue)
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        '--change the transNo  of detail lines
                        strSQL = "Update returnl set    transno='" & Trim(transNo) & "',    openQty=qty,    lnstatus='POSTED' where transno=''        and lnstatus='' " +
                                        "       and brcode='" & Session("brcode") & "'" +
                                        "       and usercd='" & Session("usercd") & "'"


                        ' New lines have no number yet. They are found as this user's rows in this
                        ' branch whose transno and lnstatus are both empty, and they are given the
                        ' final number, an openQty equal to qty and the status POSTED.
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        '--change transNo  of serials
                        strSQL = "Update serialtrans set    transno='" & Trim(transNo) & "' where transno=''        and fromModule = 'RETURN'        and isActive = '1'        and addedByUser='" & Session("usercd") & "'"
                        ' Unsaved serial rows are matched by user, by module RETURN and by the
                        ' active flag, not by branch. They are given the final number so the
                        ' per-line serial query below can find them.
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()
                    End If

                    ' Both paths meet here. The lines are read back by the final number, and lines
                    ' with a qty of zero or less are left out, so they never move stock.
                    Dim dtL As New DataTable, dtIB As New DataTable
                    ' The ifnull defaults let the loop treat basedFrom, basedLineID, basedTransNo,
                    ' warehouse and price as plain values without DBNull checks. Items that have
                    ' no Item record get NONE and skip the serial and batch handling.
                    strSQL = " Select t.qty, t.dellid, " +
                             "        t.serNo, " +
                             "        ifnull(t.basedFrom,'') as basedFrom, " +
                             "        ifnull(t.basedLineID,'0') as basedLineID, " +
                             "        ifnull(t.basedTransNo,'') as basedTransNo, " +
                             "        ifnull(t.wrhse,'') as wrhse, " +
                             "        ifnull(i.ManageItemBy,'NONE') as ManageItemBy, " +
                             "        ifnull(i.itmnme,'') as itemname, " +
                             "        ifnull(t.unitPrice,'0') as unitPrice, " +
                             "        ifnull(t.itemsperunit,'1') as itemsperunit, " +
                             "        t.itemcd, " +
                             "        t.UoMCode " +
                             " From returnl t " +
                             " Left outer Join Item i on t.itemcd=i.itmcode " +
                             " where transno='" & Trim(transNo) & "'    and qty > 0 "
                    cmd.CommandText = strSQL
                    cmd.CommandTimeout = 360
                    dta = New MySqlDataAdapter(cmd)
                    dta.Fill(ds)
                    dtL = ds.Tables(0)
                    ' The body of this loop runs once per posted line. Each statement in it stays
                    ' inside the same transaction, so a failure on a later line also undoes the
                    ' stock already added for earlier lines.
                    For Each r In dtL.Rows
                        Dim itemsperunit As Double = 0, currentOnHand As Double = 0
                        Dim warehouseCode As String = ""

                        ' itemsperunit stays 0 for a Service document. Every stock quantity below
                        ' is computed as qty times itemsperunit, so onHand does not change and the
                        ' movement row records 0 in. Otherwise, qty 3 with 12 items per unit adds
                        ' 36. Serial and batch quantities are not scaled by this factor.
                        If cboDocType.SelectedValue <> "Service" Then
                            itemsperunit = CDbl(r.Item("itemsperunit"))
                        End If

                        Dim ds2 As New DataSet
                        ' Stock is kept per item, branch and warehouse. The onhand value read here
                        ' becomes the opening balance of this line's movement row.
                        strSQL = " Select itemcode, " +
                                 "         ifnull(onhand,0) as onhand " +
                                 " From itemBranch  " +
                                 " where itemcode='" & Replace(Trim(r.Item("itemcd")), "'", "''") & "'    and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'    and warehouse ='" & Replace(Trim(r.Item("wrhse")), "'", "''") & "' "
                        cmd.CommandText = strSQL
                        cmd.CommandTimeout = 360
                        dta = New MySqlDataAdapter(cmd)
                        dta.Fill(ds2)
                        dtIB = ds2.Tables(0)
                        ' The first stock of an item in a warehouse creates the row, with onHand
                        ' equal to the returned amount and the other counters at 0. currentOnHand
                        ' stays 0, so the movement runs from 0 to that amount.
                        If dtIB.Rows.Count = 0 Then

                            strSQL = "Insert into itemBranch (" +
                                       " itemcode, " +
                                       " brcode, " +
                                       " warehouse, " +
                                       " onHand, " +
                                       " isComitted, " +
                                       " onOrder, " +
                                       " stat " +
                                       " ) " +
                                       " Values " +
                                       " ( " +
                                       " '" & Replace(Trim(r.Item("itemcd")), "'", "''") & "', " +
                                       " '" & Session("brcode") & "', " +
                                       " '" & r.Item("wrhse") & "', " +
                                       " '" & CDbl(r.Item("qty")) * itemsperunit & "', " +
                                       " '0', " +
                                       " '0', " +
                                       " '1' " +
                                       " ) "
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()
                        Else
                            ' Column 1 is onhand in the select above. It is read before the
                            ' update, so it is the balance before this return.
                            currentOnHand = CDbl(dtIB.Rows(0).Item(1))
                            ' The increase is applied as onHand plus the amount inside SQL, so it
                            ' adds to whatever the row holds at update time rather than writing
                            ' back the value read earlier.
                            strSQL = "Update itemBranch set  " +
                                        "onHand = onHand + " & "(" & CDbl(r.Item("qty")) * itemsperunit & ") " +
                                        "where itemcode='" & Replace(Trim(r.Item("itemcd")), "'", "''") & "'    " +
                                        "and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'    and warehouse ='" & Replace(Trim(r.Item("wrhse")), "'", "''") & "' "
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()
                        End If
                        ' The item master total rises by the same amount regardless of warehouse,
                        ' so it moves in step with the branch rows.
                        strSQL = "Update item set  onHand = onHand + " & "(" & CDbl(r.Item("qty")) * itemsperunit & ") where itmcode='" & Replace(Trim(r.Item("itemcd")), "'", "''") & "' "
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()
                        'add to inventory movement
                        strSQL = "Insert Into InventoryMovement ( " &
                                "    itemcode, " &
                                "    itemname, " &
                                "    fromModule, " &
                                "    transno, " &
                                "    lineID, " &
                                "    InQty, " &
                                "    OutQty, " &
                                "    unitPrice, " &
                                "    CurrencyCode, " &
                                "    serialNo, " &
                                "    warehouseCode, " &
                                "    dtAdded, " &
                                "    addedByUser, " &
                                "    beginQty, " &
                                "    endQty " &
                                "    ) Values ( " &
                                "    '" & Replace(Trim(r.Item("itemcd")), "'", "''") & "', " &
                                "    '" & Replace(Trim(r.Item("itemname")), "'", "''") & "', " &
                                "    'RETURNS', " &
                                "    '" & Replace(Trim(CStr(Trim(transNo))), "'", "''") & "', " &
                                "    '" & r.Item("dellID") & "', " &
                                "   '" & CDbl(r.Item("qty")) * itemsperunit & "', " &
                                "   '0', " &
                                "   '" & CDbl(r.Item("unitprice")) & "', " &
                                "   '" & Replace(Trim(CStr(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue))), "'", "''") & "', " &
                                "   '', " &
                                "   '" & Replace(Trim(r.Item("wrhse")), "'", "''") & "', " &
                                "   now(), " &
                                "   '" & Session("usercd") & "', " &
                                "   '" & currentOnHand & "', " &
                                "   '" & currentOnHand + CDbl(r.Item("qty")) * itemsperunit & "' " &
                                "  )     "
                        ' Example: onhand 10 and a line of 3 at 12 per unit logs InQty 36,
                        ' beginQty 10 and endQty 46. The module is written here as RETURNS, while
                        ' the serial movement rows below use RETURN. An empty currency selection
                        ' is logged as PHP.
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Every line whose item is managed by serial or batch is handled here,
                        ' whatever its BOM class, because this test looks only at ManageItemBy.
                        If UCase(r.Item("ManageItemBy")) <> "NONE" Then

                            Dim ds5 As New DataSet, dtt As New DataTable
                            ' Must run after the re-keying above. It finds the line's serial or
                            ' batch rows by item, by line ID and by the final number.
                            strSQL = "Select serialNo,          itemcode,        transID,        expirationDate,        qty From SerialTrans S " +
                                            " where itemcode='" & Replace(Trim(r.Item("itemcd")), "'", "''") & "'        and LID = '" & r.Item("dellID") & "' " +
                                            "       and transNo ='" & Replace(Trim(CStr(Trim(transNo))), "'", "''") & "'"
                            cmd.CommandText = strSQL
                            cmd.CommandTimeout = 360
                            dta = New MySqlDataAdapter(cmd)
                            dta.Fill(ds5)
                            dtt = ds5.Tables(0)
                            For Each rs In dtt.Rows
                                Dim ds6 As New DataSet, dtIC As New DataTable
                                Dim currentOnHand1 As Double = 0
                                ' Looks for an existing record of this serial or batch for the
                                ' item in the line's warehouse. The same number held in another
                                ' warehouse is not matched here, so it gets its own new record.
                                strSQL = "Select serialNo, ifnull(remQty,0) as remQty " +
                                        " From OSRI  " +
                                        " where itemcode='" & Replace(Trim(r.Item("itemcd")), "'", "''") & "'    and serialNo='" & Replace(Trim(rs.Item("serialNo")), "'", "''") & "'    and warehouseCode ='" & Replace(Trim(r.Item("wrhse")), "'", "''") & "' "
                                cmd.CommandText = strSQL
                                cmd.CommandTimeout = 360
                                dta = New MySqlDataAdapter(cmd)
                                dta.Fill(ds6)
                                dtIC = ds6.Tables(0)
                                If dtIC.Rows.Count = 0 Then
                                    ' Nullable, so a missing or unparseable expiry date is written
                                    ' as SQL null rather than as a default date.
                                    Dim expiryDt As Date?
                                    If IsDate(rs.Item("expirationDate")) Then
                                        expiryDt = CDate(rs.Item("expirationDate"))
                                    Else
                                        expiryDt = Nothing
                                    End If
                                    ' A new record starts with qty and remqty both equal to the
                                    ' returned quantity, status '0' and not on layaway, and it
                                    ' takes the serialtrans transID as sysserial. currentOnHand1
                                    ' stays 0, so its movement runs from 0.
                                    strSQL = "Insert Into osri ( " +
                                    "    itemCode, " +
                                    "    sysserial, " +
                                    "    serialno, " +
                                    "    `status`, " +
                                    "    brcode, " +
                                    "    dtAdded, " +
                                    "    isLayAway, " +
                                    "    qty, " +
                                    "    remqty, " +
                                    "    warehousecode, " +
                                    "    expirationDate " +
                                    "    ) Values ( " +
                                    "        '" & Replace(Trim(rs.Item("itemcode")), "'", "''") & "', " +
                                    "        '" & Replace(Trim(rs.Item("transID")), "'", "''") & "', " +
                                    "        '" & Replace(Trim(rs.Item("serialNo")), "'", "''") & "', " +
                                    "        '0', " +
                                    "        '" & Session("brcode") & "', " +
                                    "       now(), " +
                                    "       '0', " +
                                    "       '" & CDbl(rs.Item("qty")) & "', " +
                                    "       '" & CDbl(rs.Item("qty")) & "', " +
                                    "       '" & Replace(Trim(r.Item("wrhse")), "'", "''") & "', " +
                                    "      " & IIf(IsNothing(expiryDt), "null", "'" & Format(expiryDt, "yyyy-MM-dd") & "'") & " " +
                                    "  )     "
                                    cmd.CommandText = strSQL
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()
                                Else
                                    ' Column 1 is remQty. It is read before the update and becomes
                                    ' the opening balance of the serial movement.
                                    currentOnHand1 = CDbl(dtIC.Rows(0).Item(1))
                                    ' remQty grows by the returned quantity, and status is
                                    ' recomputed from the new total: '1' only when that total is
                                    ' 0, otherwise '0'. Example: remQty 0 plus a returned batch
                                    ' quantity of 4 gives 4 and status '0'.
                                    strSQL = "Update OSRI set " +
                                        "   `status`= (case (`remQty` + " & CDbl(rs.Item("qty")) & ") when 0 then '1' else '0' " +
                                        " end), " +
                                        "   `remQty`= " +
                                        "(`remQty` + " & CDbl(rs.Item("qty")) & ")  " +
                                        "where itemcode='" & Replace(Trim(rs.Item("itemcode")), "'", "''") & "'    and serialNo='" & Replace(Trim(rs.Item("serialNo")), "'", "''") & "'    and warehouseCode ='" & Replace(Trim(r.Item("wrhse")), "'", "''") & "' "
                                    cmd.CommandText = strSQL
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()
                                End If

                                'add to serial/batch inventory movement
                                strSQL = "Insert Into serialbatchinventorymovement ( " &
                                        "    itemcode, " &
                                        "    itemname, " &
                                        "    fromModule, " &
                                        "    transno, " &
                                        "    lineID, " &
                                        "    InQty, " &
                                        "    OutQty, " &
                                        "    unitPrice, " &
                                        "    CurrencyCode, " &
                                        "    serialNo, " &
                                        "    warehouseCode, " &
                                        "    dtAdded, " &
                                        "    addedByUser, " &
                                        "    beginQty, " &
                                        "    endQty " &
                                        "    ) Values ( " &
                                        "    '" & Replace(Trim(r.Item("itemcd")), "'", "''") & "', " &
                                        "    '" & Replace(Trim(r.Item("itemname")), "'", "''") & "', " &
                                        "    'RETURN', " &
                                        "    '" & Replace(Trim(CStr(Trim(transNo))), "'", "''") & "', " &
                                        "    '" & r.Item("dellID") & "', " &
                                        "   '" & CDbl(rs.Item("qty")) & "', " &
                                        "   '0', " &
                                        "   '" & CDbl(r.Item("unitprice")) & "', " &
                                        "   '" & Replace(Trim(CStr(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue))), "'", "''") & "', " &
                                        "   '" & Replace(Trim(rs.Item("serialNo")), "'", "''") & "', " &
                                        "   '" & Replace(Trim(r.Item("wrhse")), "'", "''") & "', " &
                                        "   now(), " &
                                        "   '" & Session("usercd") & "', " &
                                        "   '" & currentOnHand1 & "', " &
                                        "   '" & currentOnHand1 + CDbl(rs.Item("qty")) & "' " &
                                        "  )     "
                                ' Example: remQty 2 and a returned quantity of 4 logs InQty 4,
                                ' beginQty 2 and endQty 6, priced at the line's unit price.
                                cmd.CommandText = strSQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()
                            Next

                        End If

                        '--UPDATE BASE IF DELIVERY
                        Dim int As Double = 0
                        ' Only delivery-based lines unwind their source. Quantities in this part
                        ' are in the line's own unit and are not multiplied by itemsperunit.
                        If r.Item("basedFrom") = "DEL" Then
                            isDel = True
                            ' Matches by item and delivery number, so every line of that item in
                            ' the delivery is reduced by the full returned qty. Example: openQty 5
                            ' and a return of 3 leaves 2.
                            strSQL = "Update deliveryl set    openQty = (openQty - " + CStr(CDbl(r.Item("qty"))) + ")  where itemcd='" & Replace(Trim(r.Item("itemcd")), "'", "''") & "'    and transNo ='" & Replace(Trim(r.Item("basedTransNo")), "'", "''") & "'"
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            'Set the negative qty to 0 because their total should not exceed the base Qty
                            strSQL = "Update deliveryl set    openQty = 0  where itemcd='" & Replace(Trim(r.Item("itemcd")), "'", "''") & "'    and transNo ='" & Replace(Trim(r.Item("basedTransNo")), "'", "''") & "'   and openQty < 0 "
                            ' Reducing openQty 5 by a return of 7 would leave -2. This statement
                            ' clamps any negative result to 0.
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            ' The delivery closes when the open quantity, summed over its lines
                            ' with a qty of zero or more, is 0, and otherwise stays Open. A
                            ' missing sum counts as 0. A delivery that is already Closed is left
                            ' untouched, and dtClosed and closedByuser are written whichever
                            ' status results.
                            strSQL = "Update deliveryh set    `status` = " +
                                        "(Case ifnull((Select sum(openQty) " +
                                        "                           From deliveryl " +
                                        "                            Where qty >= 0 and TransNo = '" & Replace(Trim(CStr(r.Item("basedTransNo"))), "'", "''") + "'),0) " +
                                        "                    When 0 then 'Closed' " +
                                        "                   Else 'Open' " +
                                        "              End), " &
                                        "   dtClosed = now(), " +
                                        "   closedByuser = '" & Session("usercd") & "', " +
                                        "   closedFromModule = 'RETURN' " +
                                        " where transNo ='" & Replace(Trim(CStr(r.Item("basedTransNo"))), "'", "''") & "' " +
                                        "   and `status` <> 'Closed' "
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text

                            cmd.ExecuteNonQuery()

                            ' Rescheduling unwinds the pick behind the delivery. Picked quantities
                            ' come off forPick and the source order lines, the source header is
                            ' reopened, and equipment cards for the delivered serials are removed.
                            If cboReturnType.SelectedValue = "ReschedDel" Then
                                ' LIMIT 1 takes a single delivery line. Its basedFrom,
                                ' basedTransNo and dellID stand for the whole delivery, and the
                                ' joined header supplies pickID and transNo.
                                strSQL = "SELECT A.basedFrom, 
                                                    A.basedTransNo,
                                                    B.pickID,
                                                    A.dellID,
                                                    B.transNo
                                             FROM deliveryl A
                                             LEFT JOIN deliveryh B ON A.transNo = B.transNo
                                             WHERE A.transNo = '" & r("basedTransNo") & "' 
                                             LIMIT 1"
                                Dim dtbasedPickID As New DataTable, ds3 As New DataSet
                                cmd.CommandText = strSQL
                                cmd.CommandTimeout = 360
                                dta = New MySqlDataAdapter(cmd)
                                dta.Fill(ds3)
                                dtbasedPickID = ds3.Tables(0)
                                If dtbasedPickID.Rows.Count > 0 Then
                                    If dtbasedPickID.Rows(0).Item("pickID") <> "" Then
                                        ' For a pick made from a sales order, the picked lines of
                                        ' that pick list for that order are read together with
                                        ' their sales order line data.
                                        If dtbasedPickID.Rows(0).Item("basedFrom") = "SO" Then
                                            strSQL = "Select p.solid as basedlineID, 
                                                    p.serNo,
                                                    p.itemcd,
                                                    p.itemnm,
                                                    p.openqty,
                                                    p.uomCode,
                                                    p.unitprice,
                                                    p.currencyCode,
                                                    p.exchangeRate,
                                                    p.qty,
                                                    p.lnstatus,
                                                    p.wrhse,
                                                    p.UoMCode,
                                                    p.discount,
                                                    p.discountamount,
                                                    p.vatinc,
                                                    p.WarrntTmpl,
                                                    p.inventoryUOM,
                                                    l.ItemsPerUnit,
                                                    p.taxCode,
                                                    p.taxAmount,
                                                    p.lineTotalLocal,
                                                    p.lineCurrency,
                                                    p.lineTotalForeign,
                                                    ifnull(i.isSalesBom,0) as isSalesBom,
                                                    ifnull(p.bomID,0) as bomID,
                                                    ifnull(p.bomClass,'') as bomClass,
                                                    l.pickedQty,
                                                    l.lid,
                                                    l.transType,
                                                    ifnull(p.ocrCode,'') as ocrCode,
                                                    ifnull(p.ocrCode2,'') as ocrCode2,
                                                    ifnull(p.ocrCode3,'') as ocrCode3,
                                                    ifnull(p.ocrCode4,'') as ocrCode4,
                                                    ifnull(p.ocrCode5,'') as ocrCode5,
                                                    p.transNo,
                                                    l.parentID from picklistl l Left Join SalesOrderl p on p.transNo=l.transNo And p.solID=l.lineID Left Join Item i on i.itmcode = l.itemcode Where l.pickedqty > 0
                                                    AND l.parentID = '" & dtbasedPickID.Rows(0).Item("pickID") & "' " +
                                                    "   And l.transNo = '" & dtbasedPickID.Rows(0).Item("basedTransNo") & "' "
                                            Dim dtSO As New DataTable, dsSO As New DataSet
                                            cmd.CommandText = strSQL
                                            cmd.CommandTimeout = 360
                                            dta = New MySqlDataAdapter(cmd)
                                            dta.Fill(dsSO)
                                            dtSO = dsSO.Tables(0)

                                            ' Example: pickedQty 2 with 6 items per unit takes 12
                                            ' off forPick in both itemBranch and item. The sales
                                            ' order line's pickedQty falls by 2 but not below 0.
                                            ' Its openQty is set to the return line's qty, not
                                            ' increased by it.
                                            For Each drSO In dtSO.Rows
                                                strSQL = "Update itemBranch set    forPick = (forPick - " & CDbl(drSO.Item("pickedQty")) * CDbl(drSO.Item("ItemsPerUnit")) & ")  where itemcode='" & Replace(Trim(CStr(drSO.Item("itemcd"))), "'", "''") & "'    and brcode ='" & Replace(Trim(CStr(Session("brcode"))), "'", "''") & "'    and warehouse ='" & Replace(Trim(CStr(drSO.Item("wrhse"))), "'", "''") & "' "
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()

                                                strSQL = "Update item set    forPick = (forPick - " & CDbl(drSO.Item("pickedQty")) * CDbl(drSO.Item("ItemsPerUnit")) & ")  where itmcode='" & Replace(Trim(CStr(drSO.Item("itemcd"))), "'", "''") & "' "
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()

                                                strSQL = "Update salesorderl set    pickedQty = (case when (pickedQty - " & CDbl(drSO.Item("pickedqty")) & ") < 0 then 0 else (pickedQty - " & CDbl(drSO.Item("pickedqty")) & ") end) ,  "
                                                strSQL = strSQL + "openQty = " & r.Item("qty") & " "
                                                strSQL = strSQL & " where itemcd='" & Replace(Trim(CStr(drSO.Item("itemcd"))), "'", "''") & "' "
                                                strSQL = strSQL + "   and transNo ='" & Replace(Trim(CStr(drSO.Item("transNo"))), "'", "''") & "'"
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()

                                                ' The sales order header is set back to Open on each
                                                ' picked line. Repeating this changes nothing
                                                ' further.
                                                strSQL = "Update salesorderh set    `status` = 'Open'     WHERE transNo ='" & Replace(Trim(CStr(drSO.Item("transNo"))), "'", "''") & "'"
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()

                                                'Delete Equipment Card Items
                                                strSQL = "DELETE A 
                                                             FROM equipmentcard A 
                                                             LEFT JOIN serialTrans B ON A.internalSN = B.serialNo
                                                             WHERE B.LID = '" & dtbasedPickID.Rows(0).Item("dellID") & "'
                                                             AND B.transNo = '" & dtbasedPickID.Rows(0).Item("transNo") & "'
                                                             AND A.customerCode = '" & Replace(Trim(Me.txtCustomerCode.Text), "'", "''") & "'
                                                             AND A.itemcode = '" & Trim(CStr(drSO.Item("itemcd"))) & "' "
                                                ' Removes this customer's equipment cards for the
                                                ' item whose internal serial appears in the
                                                ' serialTrans rows of the delivery line. The
                                                ' conditions on B in the WHERE clause mean only
                                                ' cards that have such serial rows are deleted.
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()
                                            Next

                                        ElseIf dtbasedPickID.Rows(0).Item("basedFrom") = "A/R Reserve" Then
                                            ' For a pick made from an A/R reserve, the same
                                            ' unwinding runs against invoice lines and the invoice
                                            ' header. Unlike the sales order path, the invoice
                                            ' line's openQty is not changed.
                                            strSQL = "Select p.invlID as basedlineID, 
                                                    p.serNo,
                                                    p.itemcd,
                                                    p.itemnm,
                                                    p.openqty,
                                                    p.uomCode,
                                                    p.unitprice,
                                                    p.currencyCode,
                                                    p.exchangeRate,
                                                    p.qty,
                                                    p.lnstatus,
                                                    p.wrhse,
                                                    p.UoMCode,
                                                    p.discount,
                                                    p.discountamount,
                                                    p.vatinc,
                                                    p.WarrntTmpl,
                                                    p.inventoryUOM,
                                                    l.ItemsPerUnit,
                                                    p.taxCode,
                                                    p.taxAmount,
                                                    p.lineTotalLocal,
                                                    p.lineCurrency,
                                                    p.lineTotalForeign,
                                                    ifnull(i.isSalesBom,0) as isSalesBom,
                                                    ifnull(p.bomID,0) as bomID,
                                                    ifnull(p.bomClass,'') as bomClass,
                                                    l.pickedQty,
                                                    l.lid,
                                                    l.transType,
                                                    ifnull(p.ocrCode,'') as ocrCode,
                                                    ifnull(p.ocrCode2,'') as ocrCode2,
                                                    ifnull(p.ocrCode3,'') as ocrCode3,
                                                    ifnull(p.ocrCode4,'') as ocrCode4,
                                                    ifnull(p.ocrCode5,'') as ocrCode5,
                                                    p.transNo from picklistl l Left Join invoicel p on p.transNo=l.transNo And p.invlID=l.lineID Left Join Item i on i.itmcode = l.itemcode Where l.pickedqty > 0
                                                    AND l.parentID = '" & dtbasedPickID.Rows(0).Item("pickID") & "' " +
                                                    "   And l.transNo = '" & dtbasedPickID.Rows(0).Item("basedTransNo") & "' "
                                            Dim dtInvoice As New DataTable, dsInvoice As New DataSet
                                            cmd.CommandText = strSQL
                                            cmd.CommandTimeout = 360
                                            dta = New MySqlDataAdapter(cmd)
                                            dta.Fill(dsInvoice)
                                            dtInvoice = dsInvoice.Tables(0)

                                            For Each drInvoice In dtInvoice.Rows
                                                ' Example: pickedQty 3 with 4 items per unit lowers
                                                ' forPick by 12 in itemBranch and by the same 12 in
                                                ' item.
                                                strSQL = "Update itemBranch set    forPick = (forPick - " & CDbl(drInvoice.Item("pickedQty")) * CDbl(drInvoice.Item("ItemsPerUnit")) & ")  where itemcode='" & Replace(Trim(CStr(drInvoice.Item("itemcd"))), "'", "''") & "'    and brcode ='" & Replace(Trim(CStr(Session("brcode"))), "'", "''") & "'    and warehouse ='" & Replace(Trim(CStr(drInvoice.Item("wrhse"))), "'", "''") & "' "
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()

                                                strSQL = "Update item set    forPick = (forPick - " & CDbl(drInvoice.Item("pickedQty")) * CDbl(drInvoice.Item("ItemsPerUnit")) & ")  where itmcode='" & Replace(Trim(CStr(drInvoice.Item("itemcd"))), "'", "''") & "' "
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()

                                                ' pickedQty is lowered by the picked amount but
                                                ' floored at 0. Matching is by item and invoice
                                                ' number, so every line of that item on the invoice
                                                ' is lowered.
                                                strSQL = "Update invoicel set    pickedQty = (case when (pickedQty - " & CDbl(drInvoice.Item("pickedqty")) & ") < 0 then 0 else (pickedQty - " & CDbl(drInvoice.Item("pickedqty")) & ") end)  " +
                                                    " where itemcd='" & Replace(Trim(CStr(drInvoice.Item("itemcd"))), "'", "''") & "'    and transNo ='" & Replace(Trim(CStr(drInvoice.Item("transNo"))), "'", "''") & "'"
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()

                                                strSQL = "Update invoiceh set    status = 'Open'     WHERE transNo ='" & Replace(Trim(CStr(drInvoice.Item("transNo"))), "'", "''") & "'"
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()

                                                'Delete Equipment Card Items
                                                strSQL = "DELETE A 
                                                             FROM equipmentcard A 
                                                             LEFT JOIN serialTrans B ON A.internalSN = B.serialNo
                                                             WHERE B.LID = '" & dtbasedPickID.Rows(0).Item("dellID") & "'
                                                             AND B.transNo = '" & dtbasedPickID.Rows(0).Item("transNo") & "'
                                                             AND A.customerCode = '" & Replace(Trim(Me.txtCustomerCode.Text), "'", "''") & "'
                                                             AND A.itemcode = '" & Trim(CStr(drInvoice.Item("itemcd"))) & "' "
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()
                                            Next
                                        End If
                                    End If
                                Else
                                    ' When the delivery has no line rows there is no pick to
                                    ' unwind. Only equipment cards tied to the return line's own
                                    ' base line and delivery number are removed.
                                    strSQL = "DELETE A 
                                                             FROM equipmentcard A 
                                                             LEFT JOIN serialTrans B ON A.internalSN = B.serialNo
                                                             WHERE B.LID = '" & r.Item("basedLineID") & "'
                                                             AND B.transNo = '" & r.Item("basedTransNo") & "'
                                                             AND A.customerCode = '" & Replace(Trim(Me.txtCustomerCode.Text), "'", "''") & "'
                                                             AND A.itemcode = '" & Trim(CStr(r.Item("itemcd"))) & "' "
                                    cmd.CommandText = strSQL
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()
                                End If

                            ElseIf cboReturnType.SelectedValue = "ExchangeItem" Then
                                ' Exchanging leaves the return open. The return type is the same
                                ' for every line, so each delivery-based line sets isDel to True
                                ' and then back to False, and the header is not closed at the end.
                                ' Picks and order quantities are not touched on this path, and
                                ' only equipment cards are removed.
                                isDel = False
                                strSQL = "SELECT A.basedFrom, 
                                                    A.basedTransNo,
                                                    B.pickID,
                                                    A.dellID,
                                                    B.transNo
                                             FROM deliveryl A
                                             LEFT JOIN deliveryh B ON A.transNo = B.transNo
                                             WHERE A.transNo = '" & r("basedTransNo") & "' 
                                             LIMIT 1"
                                Dim dtbasedPickID As New DataTable, ds3 As New DataSet
                                cmd.CommandText = strSQL
                                cmd.CommandTimeout = 360
                                dta = New MySqlDataAdapter(cmd)
                                dta.Fill(ds3)
                                dtbasedPickID = ds3.Tables(0)
                                If dtbasedPickID.Rows.Count > 0 Then
                                    If dtbasedPickID.Rows(0).Item("pickID") <> "" Then
                                        ' Same lookup of the picked lines as in the reschedule
                                        ' path, used here only to know which items' equipment
                                        ' cards to remove.
                                        If dtbasedPickID.Rows(0).Item("basedFrom") = "SO" Then
                                            strSQL = "Select p.solid as basedlineID, 
                                                    p.serNo,
                                                    p.itemcd,
                                                    p.itemnm,
                                                    p.openqty,
                                                    p.uomCode,
                                                    p.unitprice,
                                                    p.currencyCode,
                                                    p.exchangeRate,
                                                    p.qty,
                                                    p.lnstatus,
                                                    p.wrhse,
                                                    p.UoMCode,
                                                    p.discount,
                                                    p.discountamount,
                                                    p.vatinc,
                                                    p.WarrntTmpl,
                                                    p.inventoryUOM,
                                                    l.ItemsPerUnit,
                                                    p.taxCode,
                                                    p.taxAmount,
                                                    p.lineTotalLocal,
                                                    p.lineCurrency,
                                                    p.lineTotalForeign,
                                                    ifnull(i.isSalesBom,0) as isSalesBom,
                                                    ifnull(p.bomID,0) as bomID,
                                                    ifnull(p.bomClass,'') as bomClass,
                                                    l.pickedQty,
                                                    l.lid,
                                                    l.transType,
                                                    ifnull(p.ocrCode,'') as ocrCode,
                                                    ifnull(p.ocrCode2,'') as ocrCode2,
                                                    ifnull(p.ocrCode3,'') as ocrCode3,
                                                    ifnull(p.ocrCode4,'') as ocrCode4,
                                                    ifnull(p.ocrCode5,'') as ocrCode5,
                                                    p.transNo,
                                                    l.parentID from picklistl l Left Join SalesOrderl p on p.transNo=l.transNo And p.solID=l.lineID Left Join Item i on i.itmcode = l.itemcode Where l.pickedqty > 0
                                                    AND l.parentID = '" & dtbasedPickID.Rows(0).Item("pickID") & "' " +
                                                    "   And l.transNo = '" & dtbasedPickID.Rows(0).Item("basedTransNo") & "' "
                                            Dim dtSO As New DataTable, dsSO As New DataSet
                                            cmd.CommandText = strSQL
                                            cmd.CommandTimeout = 360
                                            dta = New MySqlDataAdapter(cmd)
                                            dta.Fill(dsSO)
                                            dtSO = dsSO.Tables(0)

                                            ' Removes equipment cards once per picked line, for
                                            ' the delivered serials of that item and this
                                            ' customer.
                                            For Each drSO In dtSO.Rows
                                                strSQL = "DELETE A 
                                                             FROM equipmentcard A 
                                                             LEFT JOIN serialTrans B ON A.internalSN = B.serialNo
                                                             WHERE B.LID = '" & dtbasedPickID.Rows(0).Item("dellID") & "'
                                                             AND B.transNo = '" & dtbasedPickID.Rows(0).Item("transNo") & "'
                                                             AND A.customerCode = '" & Replace(Trim(Me.txtCustomerCode.Text), "'", "''") & "'
                                                             AND A.itemcode = '" & Trim(CStr(drSO.Item("itemcd"))) & "' "
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()
                                            Next

                                        ElseIf dtbasedPickID.Rows(0).Item("basedFrom") = "A/R Reserve" Then
                                            strSQL = "Select p.invlID as basedlineID, 
                                                    p.serNo,
                                                    p.itemcd,
                                                    p.itemnm,
                                                    p.openqty,
                                                    p.uomCode,
                                                    p.unitprice,
                                                    p.currencyCode,
                                                    p.exchangeRate,
                                                    p.qty,
                                                    p.lnstatus,
                                                    p.wrhse,
                                                    p.UoMCode,
                                                    p.discount,
                                                    p.discountamount,
                                                    p.vatinc,
                                                    p.WarrntTmpl,
                                                    p.inventoryUOM,
                                                    l.ItemsPerUnit,
                                                    p.taxCode,
                                                    p.taxAmount,
                                                    p.lineTotalLocal,
                                                    p.lineCurrency,
                                                    p.lineTotalForeign,
                                                    ifnull(i.isSalesBom,0) as isSalesBom,
                                                    ifnull(p.bomID,0) as bomID,
                                                    ifnull(p.bomClass,'') as bomClass,
                                                    l.pickedQty,
                                                    l.lid,
                                                    l.transType,
                                                    ifnull(p.ocrCode,'') as ocrCode,
                                                    ifnull(p.ocrCode2,'') as ocrCode2,
                                                    ifnull(p.ocrCode3,'') as ocrCode3,
                                                    ifnull(p.ocrCode4,'') as ocrCode4,
                                                    ifnull(p.ocrCode5,'') as ocrCode5,
                                                    p.transNo from picklistl l Left Join invoicel p on p.transNo=l.transNo And p.invlID=l.lineID Left Join Item i on i.itmcode = l.itemcode Where l.pickedqty > 0
                                                    AND l.parentID = '" & dtbasedPickID.Rows(0).Item("pickID") & "' " +
                                                    "   And l.transNo = '" & dtbasedPickID.Rows(0).Item("basedTransNo") & "' "
                                            Dim dtInvoice As New DataTable, dsInvoice As New DataSet
                                            cmd.CommandText = strSQL
                                            cmd.CommandTimeout = 360
                                            dta = New MySqlDataAdapter(cmd)
                                            dta.Fill(dsInvoice)
                                            dtInvoice = dsInvoice.Tables(0)

                                            For Each drInvoice In dtInvoice.Rows
                                                strSQL = "DELETE A 
                                                             FROM equipmentcard A 
                                                             LEFT JOIN serialTrans B ON A.internalSN = B.serialNo
                                                             WHERE B.LID = '" & dtbasedPickID.Rows(0).Item("dellID") & "'
                                                             AND B.transNo = '" & dtbasedPickID.Rows(0).Item("transNo") & "'
                                                             AND A.customerCode = '" & Replace(Trim(Me.txtCustomerCode.Text), "'", "''") & "'
                                                             AND A.itemcode = '" & Trim(CStr(drInvoice.Item("itemcd"))) & "' "
                                                cmd.CommandText = strSQL
                                                cmd.CommandType = CommandType.Text
                                                cmd.ExecuteNonQuery()
                                            Next

                                        End If
                                    End If
                                Else
                                    strSQL = "DELETE A 
                                                             FROM equipmentcard A 
                                                             LEFT JOIN serialTrans B ON A.internalSN = B.serialNo
                                                             WHERE B.LID = '" & r.Item("basedLineID") & "'
                                                             AND B.transNo = '" & r.Item("basedTransNo") & "'
                                                             AND A.customerCode = '" & Replace(Trim(Me.txtCustomerCode.Text), "'", "''") & "'
                                                             AND A.itemcode = '" & Trim(CStr(r.Item("itemcd"))) & "' "
                                    cmd.CommandText = strSQL
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()
                                End If

                                cmd.CommandText = strSQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()
                            End If
                        End If
                        ' Runs for every posted line, based or not. Cards whose serials are
                        ' recorded on this return line under the final number are deleted for this
                        ' customer and item.
                        strSQL = "DELETE A 
                                                             FROM equipmentcard A 
                                                             LEFT JOIN serialTrans B ON A.internalSN = B.serialNo
                                                             WHERE B.LID = '" & r.Item("dellID") & "'
                                                             AND B.transNo = '" & Replace(Trim(transNo), "'", "''") & "'
                                                             AND A.customerCode = '" & Replace(Trim(Me.txtCustomerCode.Text), "'", "''") & "'
                                                             AND A.itemcode = '" & Trim(CStr(r.Item("itemcd"))) & "' "
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()
                    Next
                    ' The return is closed as soon as it is posted only when a delivery-based line
                    ' was seen and the type was not ExchangeItem. The status guard leaves an
                    ' already closed header unchanged.
                    If isDel = True Then
                        strSQL = "Update returnh set    `status` = 'Closed',    dtClosed = now(),    closedByuser = '" & Session("usercd") & "', " + "   closedFromModule = 'Return' " +
                            " where transNo ='" & Trim(transNo) & "' " + "   and `status` <> 'Closed' "

                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()
                    End If
                    ' From this point the stock and document changes are saved. isCommitted is set
                    ' straight away, so later errors are reported as saved.
                    SQLtrans.Commit()
                    isCommitted = True
                    dta.Dispose()
                    cmd.Dispose()
                    conn.Close()

                    ' The session now holds the posted number and status Open. InitializeSession
                    ' and ViewData then reload the saved document from those values.
                    Session("transNo") = transNo
                    ' The header fields and the number and date boxes are locked, because the
                    ' posted document is viewed from here on rather than edited.
                    EnableFields(False)
                    Me.txtTransNo.Enabled = False

                    Me.txtTransDate.Enabled = False
                    lblStatus.Text = "Open"
                    Session("stat") = "Open"
                    InitializeSession()
                    ViewData()

                    'Set new print layout
                    GetPrintLayout()

                    ' Post, cancel, edit and save-as-draft are hidden after posting, and Close is
                    ' offered instead.
                    Me.btnPost.Visible = False
                    Me.btnCancel.Visible = False
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If
                    btnClose.Visible = True
                    Me.btnEdit.Visible = False
                    Me.btnSaveAsDraft.Visible = False

                    '--enable the Add button
                    Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                    If Not IsNothing(btn) Then
                        btn.Visible = True
                    End If

                    ' The customer search link is hidden, and Apply Changes and Edit List are
                    ' disabled, so the posted list cannot be reopened from this page.
                    Me.lnkSearchCustomer.Style("display") = "none"
                    Me.btnApplyChanges.Enabled = False
                    Me.btnEditList.Enabled = False

                    ' The item grid is reloaded from the posted lines before it is disabled.
                    PopulateItems()

                    '-- disable grid
                    EnableDisableGvList(False)

                    Session("EditMode") = "False"
                    ShowPopupMessage("Record Successfully Saved!", "Saved!")

                Catch ex As Exception
                    ' A rollback is attempted only before the commit. After the commit the data is
                    ' saved, so the error popup is titled Saved! even though a message is shown.
                    ' Single quotes are stripped from the error text before it is displayed.
                    If Not isCommitted Then
                        SQLtrans.Rollback()
                    End If
                    dta.Dispose()
                    cmd.Dispose()
                    conn.Close()
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), If(isCommitted, "Saved!", "Not Saved!"))
                End Try
            End If
        End While

    End Sub

End Class
