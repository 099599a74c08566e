Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class JournalEntryForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Posts the journal entry inside one MySQL transaction: it picks an entry number that does not
    ''' exist in JEH, then writes the header and one JEL row per grid line, commits, and redirects
    ''' back to the same page. Because transNo is ByRef, the caller sees the number actually used.
    ''' That number can differ from the one passed in, whenever the entry is a Draft or the passed
    ''' number is already taken.
    ''' </summary>
    Public Sub PostDocument(ByRef transNo As String)


        Dim appSet As New BasePage

        Dim sQuery As String = ""

        Dim dt As New DataTable
        ' isTransDone keeps the While loop going while the candidate transNo exists in JEH. It
        ' turns False as soon as a free number is found, so the save block runs at most once.
        Dim isTransDone As Boolean = True
        Dim sqlConn As New MySqlConnection
        Dim sqlComm As New MySqlCommand
        Dim dataAdapter As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim sqlTrans As MySqlTransaction
        ' Holds the highest six-digit sequence found for the branch. The next number is lastNo +
        ' 1.
        Dim lastNo As Long = 0

        sqlConn = appSet.GetConnection(Session("dbName"))
        sqlConn.Open()
        ' Every read and write below shares this serializable transaction, so the MAX lookup, the
        ' existence check and the inserts are committed or rolled back together.
        sqlTrans = sqlConn.BeginTransaction(IsolationLevel.Serializable) 'Start transaction
        With sqlComm
            .Connection = sqlConn
            .Transaction = sqlTrans
        End With

        ' A Draft never keeps its draft number when posted. It always gets the next branch
        ' sequence number here, before the uniqueness loop runs.
        If Trim(lblStatus.Text) = "Draft" Then

            Dim dsLast As New DataSet

            ' Takes the last six characters of each branch transNo as an unsigned number and keeps
            ' the largest. With no JEH rows for the branch, ifnull gives 0, so the first number
            ' ends in 000001.
            sQuery = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM JEH where brcode='" & Session("brcode") & "'"
            With sqlComm
                .CommandText = sQuery
                .CommandTimeout = 360
            End With
            dataAdapter = New MySqlDataAdapter(sqlComm)
            dataAdapter.Fill(dsLast)
            dt = dsLast.Tables(0)
            ' Only the first row is read. The MAX query returns exactly one row.
            For Each row As Object In dt.Rows
                lastNo = row("MaxTrans")
                Exit For
            Next

            ' Builds "JE-" + branch code + "-" + the sequence padded to six digits. For example,
            ' with branch code MNL and a MaxTrans of 41, the result is "JE-MNL-000042".
            transNo = "JE-" & Session("brcode") & "-" & (lastNo + 1).ToString.PadLeft(6, "0")
        End If

        ' Each pass checks the candidate number. If it is taken, a new one is derived and the loop
        ' checks again. Once it is free, the save runs and the loop ends.
        While isTransDone

            Dim dss As New DataSet

            sQuery = "Select * From JEH where transno = '" & Trim(transNo) & "'"
            With sqlComm
                .CommandText = sQuery
                .CommandTimeout = 360
            End With
            dataAdapter = New MySqlDataAdapter(sqlComm)
            dataAdapter.Fill(dss)
            dt = dss.Tables(0)

            ' The candidate already exists, so the loop stays on and a fresh number is computed
            ' from the current branch maximum.
            If dt.Rows.Count > 0 Then
                isTransDone = True

                Dim dsLast As New DataSet

                sQuery = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM JEH where brcode='" & Session("brcode") & "'"
                With sqlComm
                    .CommandText = sQuery
                    .CommandTimeout = 360
                End With
                dataAdapter = New MySqlDataAdapter(sqlComm)
                dataAdapter.Fill(dsLast)
                dt = dsLast.Tables(0)
                For Each row As Object In dt.Rows
                    lastNo = row("MaxTrans")
                    Exit For
                Next
                ' The same format as the Draft case. The next pass of the loop checks this new
                ' value again.
                transNo = "JE-" & Session("brcode") & "-" & (lastNo + 1).ToString.PadLeft(6, "0")
            Else
                ' The loop is cleared before the Try, so the loop also ends when the Try exits
                ' early or throws.
                isTransDone = False
                Try
                    ' A blank or non-numeric exchange rate is replaced with 1 before it is
                    ' written, so CDbl below does not fail on it.
                    If Not IsNumeric(txtExchangeRate.Text) Then
                        txtExchangeRate.Text = "1"
                    End If

                    Dim strFields As String = ""
                    Dim strValues As String = ""

                    ' A Draft with a transaction number in the text box updates its existing
                    ' header row, matched by draftNo. Any other case inserts a new header with its
                    ' header UDF values.
                    If lblStatus.Text = "Draft" And txtTransNo.Text <> "" Then
                        ' Switches the draft header to the new transNo and to status Open, and
                        ' rewrites its dates and text fields. CDate throws on an unparseable date,
                        ' which sends control to the Catch and rolls everything back. Header UDF
                        ' columns are not touched on this path.
                        sQuery = "Update JEH Set " & _
                                 "    transNo = '" & transNo & "', " & _
                                 "    status = 'Open', " & _
                                 "    postingDate = '" & Format(CDate(txtPostingDate.Text), "yyyy-MM-dd") & "', " & _
                                 "    dueDate = '" & Format(CDate(txtDueDate.Text), "yyyy-MM-dd") & "', " & _
                                 "    docDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                 "    Origin = '" & Replace(Trim(txtOrigin.Text), "'", "''") & "', " & _
                                 "    baseRef = '" & Replace(Trim(txtOriginNo.Text), "'", "''") & "', " & _
                                 "    TemplateType = '" & Replace(Trim(cboTemplateType.SelectedValue), "'", "''") & "', " & _
                                 "    currencyCode = '" & Replace(Trim(cboCurrency.SelectedValue), "'", "''") & "', " & _
                                 "    exchangeRate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                 "    remarks = '" & Replace(Trim(txtRemarks.Text), "'", "''") & "', " & _
                                 "    ref1 = '" & Replace(Trim(txtRef1.Text), "'", "''") & "', " & _
                                 "    ref2 = '" & Replace(Trim(txtRef2.Text), "'", "''") & "', " & _
                                 "    ref3 = '" & Replace(Trim(txtRef3.Text), "'", "''") & "', " & _
                                 "    dtLastModified  = now(), " & _
                                 "    lastModifiedByUser = '" & Session("usercd") & "' " & _
                                 " where draftNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "

                        With sqlComm
                            .CommandText = sQuery
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With

                        'Update Details entry
                        sQuery = "Delete from JEL where transID = (select transID from JEH where draftNo = @draftNo) "
                        With sqlComm
                            ' The draft's existing JEL lines are deleted so that the grid lines
                            ' inserted below replace them completely. The parameter stays attached
                            ' to the command for the statements that follow, none of which use
                            ' @draftNo.
                            .Parameters.AddWithValue("@draftNo", Trim(txtTransNo.Text))
                            .CommandText = sQuery
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With
                    Else


                        Dim dsUDF As New DataSet
                        Dim dtUDF As New DataTable

                        ' Reads the active header UDF definitions for the table ID held in
                        ' g_TableName. Each one adds a U_ column and a value to the insert below.
                        sQuery = "Select tableID, " & _
                                 "       fieldID, " & _
                                 "       aliasID, " & _
                                 "       descr, " & _
                                 "       datatype, " & _
                                 "       structureType, " & _
                                 "       typeSize, " & _
                                 "       validationType, " & _
                                 "       isActive, " & _
                                 "       notNull from OUDF Where isActive = 1 " & _
                                 "   and tableID = '" & g_TableName & "' "

                        With sqlComm
                            .CommandText = sQuery
                            .CommandTimeout = 360
                        End With
                        dataAdapter = New MySqlDataAdapter(sqlComm)
                        dataAdapter.Fill(dsUDF)
                        dtUDF = dsUDF.Tables(0)
                        ' strFields and strValues are built in step, one column and one value per
                        ' UDF, each ending in a comma so they slot in just before dtAdded. For
                        ' example, aliasIDs Proj and Dept give "U_Proj,U_Dept," and "'A1','5',".
                        For Each row As Object In dtUDF.Rows

                            If Trim(strFields) = "" Then
                                strFields = "U_" & row("aliasID") & ","
                            Else
                                strFields = strFields & "U_" & row("aliasID") & ","
                            End If

                            ' Data type "A" is written as trimmed text with its single quotes
                            ' doubled. Data type "N" must pass IsNumeric and is written as a
                            ' Double. Rows with any other data type still add a column name but no
                            ' value.
                            If row("dataType") = "A" Then
                                Select Case row("validationType")
                                    Case "N"
                                        ' Header UDF text boxes are found by the ID "txtU_" +
                                        ' aliasID inside pnlUDF. Header drop-downs are found by
                                        ' "cboU_" + aliasID.
                                        Dim txtField As TextBox = Me.pnlUDF.FindControl("txtU_" & row("aliasID"))
                                        If Trim(strValues) = "" Then
                                            strValues = "'" & Trim(Replace(txtField.Text, "'", "''")) & "',"
                                        Else
                                            strValues = strValues & "'" & Trim(Replace(txtField.Text, "'", "''")) & "',"
                                        End If

                                    Case "V"
                                        Dim cboField As DropDownList = Me.pnlUDF.FindControl("cboU_" & row("aliasID"))
                                        If Trim(strValues) = "" Then
                                            strValues = "'" & Trim(Replace(cboField.SelectedValue, "'", "''")) & "',"
                                        Else
                                            strValues = strValues & "'" & Trim(Replace(cboField.SelectedValue, "'", "''")) & "',"
                                        End If
                                End Select
                            ElseIf row("dataType") = "N" Then
                                Select Case row("validationType")
                                    Case "N"
                                        Dim txtField As TextBox = Me.pnlUDF.FindControl("txtU_" & row("aliasID"))
                                        ' A non-numeric entry in a numeric UDF cancels the whole
                                        ' post. The transaction is rolled back, the connection is
                                        ' closed and a message names the field.
                                        If IsNumeric(txtField.Text) Then
                                            If Trim(strValues) = "" Then
                                                strValues = "'" & CDbl(txtField.Text) & "',"
                                            Else
                                                strValues = strValues & "'" & CDbl(txtField.Text) & "',"
                                            End If
                                        Else
                                            sqlTrans.Rollback()
                                            dataAdapter.Dispose()
                                            sqlComm.Dispose()
                                            sqlConn.Close()

                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                            ' Exit Try leaves the save. isTransDone is already
                                            ' False, so the While ends and the page still
                                            ' redirects at the end of the method.
                                            Exit Try
                                        End If

                                    Case "V"
                                        Dim cboField As DropDownList = Me.pnlUDF.FindControl("cboU_" & row("aliasID"))
                                        If IsNumeric(cboField.SelectedValue) Then
                                            If Trim(strValues) = "" Then
                                                strValues = "'" & CDbl(cboField.SelectedValue) & "', "
                                            Else
                                                strValues = strValues & "'" & CDbl(cboField.SelectedValue) & "', "
                                            End If
                                        Else
                                            sqlTrans.Rollback()
                                            dataAdapter.Dispose()
                                            sqlComm.Dispose()
                                            sqlConn.Close()

                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                            Exit Try
                                        End If
                                End Select
                            End If

                        Next


                        ' The new header gets an empty draftNo and status Open. strFields and
                        ' strValues sit between ref3 and dtAdded, so the number of UDF columns
                        ' must match the number of values.
                        sQuery = "Insert Into JEH (" & _
                               " transno, " & _
                               " draftNo, " & _
                               " brcode, " & _
                               " status, " & _
                               " postingDate, " & _
                               " dueDate, " & _
                               " docDate, " & _
                               " origin, " & _
                               " baseRef, " & _
                               " TemplateType, " & _
                               " currencyCode, " & _
                               " exchangeRate, " & _
                               " remarks, " & _
                               " ref1, " & _
                               " ref2, " & _
                               " ref3, " & _
                                strFields & _
                               " dtAdded, " & _
                               " addedByuser " & _
                               " ) Values ( " & _
                               " '" & transNo & "', " & _
                               " '" & "" & "', " & _
                               " '" & Session("brcode") & "', " & _
                               " 'Open', " & _
                               " '" & Format(CDate(txtPostingDate.Text), "yyyy-MM-dd") & "', " & _
                               " '" & Format(CDate(txtDueDate.Text), "yyyy-MM-dd") & "', " & _
                               " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                               " '" & MySqlHelper.EscapeString(txtOrigin.Text) & "', " & _
                               " '" & MySqlHelper.EscapeString(txtOriginNo.Text) & "', " & _
                               " '" & MySqlHelper.EscapeString(cboTemplateType.SelectedValue) & "', " & _
                               " '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " & _
                               " '" & CDbl(txtExchangeRate.Text) & "', " & _
                               " '" & Replace(Trim(txtRemarks.Text), "'", "''") & "', " & _
                               " '" & Replace(Trim(txtRef1.Text), "'", "''") & "', " & _
                               " '" & Replace(Trim(txtRef2.Text), "'", "''") & "', " & _
                               " '" & Replace(Trim(txtRef3.Text), "'", "''") & "', " & _
                               strValues & _
                               " now(), " & _
                               " '" & Replace(Session("usercd"), "'", "''") & "' " & _
                               " ) "
                        With sqlComm
                            .CommandText = sQuery
                            .CommandType = CommandType.Text
                            .ExecuteNonQuery()
                        End With
                    End If

                        Dim ds1 As New DataSet
                        Dim dt1 As New DataTable
                        Dim transID As String = ""
                        ' The header's transID is read back by transNo. This works on both paths,
                        ' because the draft update has already set transNo. If no row is found,
                        ' transID stays "".
                        sQuery = "SELECT  transID " & _
                                 "FROM JEH where transno ='" & transNo & "' "
                        With sqlComm
                            .CommandText = sQuery
                            .CommandTimeout = 360
                        End With
                        dataAdapter = New MySqlDataAdapter(sqlComm)
                        dataAdapter.Fill(ds1)
                        dt1 = ds1.Tables(0)
                        For Each row As Object In dt1.Rows
                            transID = row("transID")
                            Exit For
                        Next

                        'Insert Details entry
                        Dim ds2 As New DataSet
                        Dim dt2 As New DataTable
                        ' Numbers the lines in grid order starting at 0, so the first grid row
                        ' gets LineID 0.
                        Dim iLineCtr As Integer = 0

                        ' Active line UDF definitions for the table ID in g_TableNameLine. They
                        ' are read once and applied to every grid row.
                        sQuery = "Select tableID, " & _
                                 "       fieldID, " & _
                                 "       aliasID, " & _
                                 "       descr, " & _
                                 "       datatype, " & _
                                 "       structureType, " & _
                                 "       typeSize, " & _
                                 "       validationType, " & _
                                 "       isActive, " & _
                                 "       notNull from OUDF Where isActive = 1 " & _
                                 "   and tableID = '" & g_TableNameLine & "' "

                        With sqlComm
                            .CommandText = sQuery
                            .CommandTimeout = 360
                        End With
                        dataAdapter = New MySqlDataAdapter(sqlComm)
                        dataAdapter.Fill(ds2)
                        dt2 = ds2.Tables(0)

                        ' Every grid row becomes one JEL row. The values are read from the posted
                        ' controls in each row, not from the ViewState table.
                        For Each row As GridViewRow In gvList.Rows
                            Dim lType As Label = CType(row.FindControl("lblType"), Label)
                            Dim txtAccntCode As TextBox = CType(row.FindControl("txtControlAcct"), TextBox)
                            Dim txtDebFC As TextBox = CType(row.FindControl("txtDebitFC"), TextBox)
                            Dim txtCreFC As TextBox = CType(row.FindControl("txtCreditFC"), TextBox)
                            Dim txtDebit As TextBox = CType(row.FindControl("txtDebit"), TextBox)
                            Dim txtCredit As TextBox = CType(row.FindControl("txtCredit"), TextBox)
                            Dim txtDebSC As TextBox = CType(row.FindControl("txtDebitSC"), TextBox)
                            Dim txtCreSC As TextBox = CType(row.FindControl("txtCreditSC"), TextBox)
                            Dim txtRemarks As TextBox = CType(row.FindControl("txtRemarks"), TextBox)
                            Dim txtRef1 As TextBox = CType(row.FindControl("txtRef1"), TextBox)
                            Dim txtRef2 As TextBox = CType(row.FindControl("txtRef2"), TextBox)
                            Dim txtRef3 As TextBox = CType(row.FindControl("txtRef3"), TextBox)
                            Dim txtVatAmnt As TextBox = CType(row.FindControl("txtTaxAmount"), TextBox)
                            Dim txtBaseAmount As TextBox = CType(row.FindControl("txtBaseAmount"), TextBox)
                            Dim txtOcrCode As TextBox = CType(row.FindControl("txtOcrCode"), TextBox)
                            Dim txtOcrCode2 As TextBox = CType(row.FindControl("txtOcrCode2"), TextBox)
                            Dim txtOcrCode3 As TextBox = CType(row.FindControl("txtOcrCode3"), TextBox)
                            Dim txtOcrCode4 As TextBox = CType(row.FindControl("txtOcrCode4"), TextBox)
                            Dim txtOcrCode5 As TextBox = CType(row.FindControl("txtOcrCode5"), TextBox)
                            Dim cboVatCode As DropDownList = CType(row.FindControl("cboGvTaxCode"), DropDownList)


                            ' Both lists are reset for each grid row, so each line gets its own
                            ' UDF values.
                            strFields = ""
                            strValues = ""
                            'get user defined fields addtl fields
                            For Each rowTrans As Object In dt2.Rows

                                If Trim(strFields) = "" Then
                                    strFields = "U_" & rowTrans("aliasID") & ","
                                Else
                                    strFields = strFields & "U_" & rowTrans("aliasID") & ","
                                End If

                                If rowTrans("dataType") = "A" Then
                                    Select Case rowTrans("validationType")
                                        Case "N"
                                            ' Line UDF text boxes are found by "txt" + aliasID,
                                            ' without the U_ prefix. Drop-downs are found by
                                            ' "cboU_" + aliasID.
                                            Dim txtField As TextBox = row.FindControl("txt" & rowTrans("aliasID"))
                                            If Trim(strValues) = "" Then
                                                strValues = "'" & Trim(Replace(txtField.Text, "'", "''")) & "',"
                                            Else
                                                strValues = strValues & "'" & Trim(Replace(txtField.Text, "'", "''")) & "',"
                                            End If

                                        Case "V"
                                            Dim cboField As DropDownList = row.FindControl("cboU_" & rowTrans("aliasID"))
                                            If Trim(strValues) = "" Then
                                                strValues = "'" & Trim(Replace(cboField.SelectedValue, "'", "''")) & "',"
                                            Else
                                                strValues = strValues & "'" & Trim(Replace(cboField.SelectedValue, "'", "''")) & "',"
                                            End If
                                    End Select
                                ElseIf rowTrans("dataType") = "N" Then
                                    Select Case rowTrans("validationType")
                                        Case "N"
                                            Dim txtField As TextBox = row.FindControl("txt" & rowTrans("aliasID"))
                                            If IsNumeric(txtField.Text) Then
                                                If Trim(strValues) = "" Then
                                                    strValues = "'" & CDbl(txtField.Text) & "',"
                                                Else
                                                    strValues = strValues & "'" & CDbl(txtField.Text) & "',"
                                                End If
                                            Else
                                                ' A non-numeric line UDF value rolls back the header
                                                ' and all lines written so far.
                                                sqlTrans.Rollback()
                                                dataAdapter.Dispose()
                                                sqlComm.Dispose()
                                                sqlConn.Close()

                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(rowTrans("descr"), "'", ""), "Invalid entry")
                                                ' Unlike the header case, this leaves the method at
                                                ' once, so the redirect at the end does not run and
                                                ' the page is returned with the message.
                                                Exit Sub
                                            End If

                                        Case "V"
                                            Dim cboField As DropDownList = row.FindControl("cboU_" & rowTrans("aliasID"))
                                            If IsNumeric(cboField.SelectedValue) Then
                                                If Trim(strValues) = "" Then
                                                    strValues = "'" & CDbl(cboField.SelectedValue) & "', "
                                                Else
                                                    strValues = strValues & "'" & CDbl(cboField.SelectedValue) & "', "
                                                End If
                                            Else
                                                sqlTrans.Rollback()
                                                dataAdapter.Dispose()
                                                sqlComm.Dispose()
                                                sqlConn.Close()

                                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(rowTrans("descr"), "'", ""), "Invalid entry")
                                                Exit Sub
                                            End If
                                    End Select
                                End If
                            Next

                            ' The line type text is matched without regard to case: Customer gives
                            ' 2, Supplier gives 3, and anything else, including blank, gives 1.
                            Dim acctType As String = "1"
                            Select Case UCase(lType.Text)
                                Case "CUSTOMER"
                                    acctType = "2"
                                Case "SUPPLIER"
                                    acctType = "3"
                                Case Else
                                    acctType = "1"
                            End Select

                            ' SYSCred and SYSDeb take the SC credit and SC debit boxes. FCCurrency
                            ' is PHP when the header currency is PHP or empty, otherwise it is the
                            ' selected code. Each line's DueDate comes from the header due date.
                            sQuery = "Insert Into JEL (" & _
                                     " transID, " & _
                                     " LineID, " & _
                                     " lType, " & _
                                     " Account, " & _
                                     " Debit, " & _
                                     " Credit, " & _
                                     " SYSCred, " & _
                                     " SYSDeb, " & _
                                     " FCDebit, " & _
                                     " FCCredit, " & _
                                     " FCCurrency, " & _
                                     " DueDate, " & _
                                     " Ref1, " & _
                                     " Ref2, " & _
                                     " Ref3, " & _
                                     " vatAmount, " & _
                                     " vatCode, " & _
                                     " basetAmount, " & _
                                     " ocrcode, " & _
                                     " ocrcode2, " & _
                                     " ocrcode3, " & _
                                     " ocrcode4, " & _
                                     " ocrcode5, " & _
                                     " isActive, " & strFields & _
                                     " dtAdded, " & _
                                     " remarks, " & _
                                     " addedByuser " & _
                                     " ) Values ( " & _
                                     " '" & transID & "', " & _
                                     " '" & iLineCtr & "', " & _
                                     " '" & acctType & "', " & _
                                     " '" & MySqlHelper.EscapeString(Trim(txtAccntCode.Text)) & "', " & _
                                     " '" & CheckIfNumber(txtDebit.Text) & "', " & _
                                     " '" & CheckIfNumber(txtCredit.Text) & "', " & _
                                     " '" & CheckIfNumber(txtCreSC.Text) & "', " & _
                                     " '" & CheckIfNumber(txtDebSC.Text) & "', " & _
                                     " '" & CheckIfNumber(txtDebFC.Text) & "', " & _
                                     " '" & CheckIfNumber(txtCreFC.Text) & "', " & _
                                     " '" & IIf(cboCurrency.SelectedValue = "PHP" Or cboCurrency.SelectedValue = "", "PHP", MySqlHelper.EscapeString(cboCurrency.SelectedValue)) & "', " & _
                                     " '" & Format(CDate(txtDueDate.Text), "yyyy-MM-dd") & "', " & _
                                     " '" & Replace(txtRef1.Text, "'", "''") & "', " & _
                                     " '" & Replace(txtRef2.Text, "'", "''") & "', " & _
                                     " '" & Replace(txtRef3.Text, "'", "''") & "', " & _
                                     " '" & CheckIfNumber(txtVatAmnt.Text) & "', " & _
                                     " '" & MySqlHelper.EscapeString(cboVatCode.SelectedValue) & "', " & _
                                     " '" & CheckIfNumber(txtBaseAmount.Text) & "', " & _
                                     " '" & Replace(txtOcrCode.Text, "'", "''") & "', " & _
                                     " '" & Replace(txtOcrCode2.Text, "'", "''") & "', " & _
                                     " '" & Replace(txtOcrCode3.Text, "'", "''") & "', " & _
                                     " '" & Replace(txtOcrCode4.Text, "'", "''") & "', " & _
                                     " '" & Replace(txtOcrCode5.Text, "'", "''") & "', " & _
                                     " '1', " & strValues & _
                                     " now(), " & _
                                     " '" & Replace(txtRemarks.Text, "'", "''") & "', " & _
                                     " '" & Replace(Session("usercd"), "'", "''") & "' " & _
                                     " ) "
                            With sqlComm
                                .CommandText = sQuery
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With

                            ' Advanced only after a successful insert, so LineIDs stay contiguous.
                            iLineCtr = iLineCtr + 1
                        Next

                    ' The page shows the final number, which may differ from the draft or
                    ' requested number.
                    txtTransNo.Text = transNo
                    ' Nothing in JEH or JEL is visible to others until this commit. Any exception
                    ' before it goes to the Catch and rolls back everything.
                    sqlTrans.Commit()
                    dataAdapter.Dispose()
                    sqlComm.Dispose()
                    sqlConn.Close()
                    ' Storing the posted number in session makes the reload after the redirect
                    ' open this entry read-only through LoadData's existing-entry branch.
                    Session("transNo") = transNo

                    ' The page is switched to the posted state: fields are locked, status is Open,
                    ' Print is enabled, and Post and Cancel are hidden.
                    EnableFields(False)

                    txtTransNo.Enabled = False
                    txtPostingDate.Enabled = False
                    lblStatus.Text = "Open"
                    Session("stat") = "Open"
                    btnPrints.Disabled = False
                    ViewData()
                    GetPrintLayout()
                    btnPost.Visible = False
                    btnCancel.Visible = False
                    btnPrints.Disabled = False

                    ' Add New is created in code during Init, so it is looked up by ID. It is
                    ' shown only if it exists.
                    Dim btnAdd As Button = Me.ActionPanel.FindControl("btnAddNew")
                    If Not IsNothing(btnAdd) Then
                        btnAdd.Visible = True
                    End If

                    ' The line grid is rebuilt and disabled, the same way LoadData ends for a
                    ' stored entry.
                    PopulateItems(Nothing)
                    EnableDisableGvList(False)


                    ShowPopupMessage("Record Successfully Saved!", "Saved!")

                Catch ex As Exception
                    ' Any failure, such as a bad date, a missing control or a database error,
                    ' undoes all statements in the transaction and closes the connection.
                    sqlTrans.Rollback()
                    dataAdapter.Dispose()
                    sqlComm.Dispose()
                    sqlConn.Close()

                    ' Single quotes are removed from the error text before it is passed to the
                    ' popup.
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")

                End Try
            End If

        End While

        ' Reloads the current URL and ends the response. This runs after a successful post, a
        ' header UDF validation stop and a caught exception, but not after a line UDF validation
        ' stop.
        Response.Redirect(Web.HttpContext.Current.Request.Url.ToString, True)

    End Sub

End Class
