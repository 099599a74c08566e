Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Services
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Imports MySql.Data.MySqlClient

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Posts the delivery inside one MySQL transaction. It picks an unused DEL number, writes the
    ''' header, moves the lines and serial rows onto that number, creates equipment cards for serial
    ''' items, and deducts stock. It then releases committed quantities on the source documents,
    ''' commits, and switches the page to the posted view. transNo is ByRef and ends up holding the
    ''' number actually used. Every early exit either rolls back and closes the connection itself or
    ''' leaves that to the outer Finally.
    ''' </summary>
    Public Sub PostDocument(ByRef transNo As String)


        Dim clsBase As New BasePage
        ' Set by any line based on an A/R Reserve invoice. After the line loop, it causes the
        ' delivery header to be closed.
        Dim isAR As Boolean = False
        Dim mySQL As String = ""
        Dim dtHelper As New DataTable
        ' Drives the numbering loop. It stays True while the candidate number is taken and turns
        ' False once a free number is found.
        Dim isNewRecord As Boolean = True

        'Create the connection and fill the dataset
        Dim objConnection As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim MyTrans As MySqlTransaction
        Dim MyCmd As New MySqlDataAdapter
        Dim ds As New DataSet
        ' Holds the highest numeric suffix found for the branch; the next number is this value
        ' plus one.
        Dim lngMaxLngID As Long = 0

        ' GetConnection comes from BasePage and receives the session's database name. The
        ' connection is opened before the Try, so only failures after the Open reach the Finally.
        objConnection = clsBase.GetConnection(Session("dbName"))

        objConnection.Open()

        Try
        ' Every statement below runs in this transaction, so a rollback undoes every header, line,
        ' stock and source-document change made in this call. MyTrans stays Nothing if
        ' BeginTransaction throws, and the Finally checks for that.
        MyTrans = objConnection.BeginTransaction(IsolationLevel.Serializable)

        ' All queries and updates reuse this one command, and each data adapter is built from it.
        ' Reads later in the method therefore see the uncommitted writes already made in this
        ' call.
        With cmd
            .Connection = objConnection
            .Transaction = MyTrans

        End With

        Dim dsMaxID As DataSet
        ' Holds the equipment card insert, which is kept apart from mySQL.
        Dim forServicev As String
        ' A draft is stored under its draftNo, so posting one always takes a fresh number from the
        ' branch maximum. Any other document first tries the number passed in.
        If Session("stat") = "Draft" Then


            dsMaxID = New DataSet

            ' Uses the same numbering as GenerateNewTransNo, but the read runs inside the
            ' transaction. The last six characters of each branch transNo are cast to a number and
            ' the highest is taken, or 0 when the branch has none.
            mySQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
                    "FROM deliveryh where brcode='" & Session("brcode") & "'"

            cmd.CommandText = mySQL
            ' CommandTimeout is in seconds, so each read may run up to six minutes before failing
            ' into the Catch or Finally.
            cmd.CommandTimeout = 360
            myCmd = New MySqlDataAdapter(cmd)
            myCmd.Fill(dsMaxID)
            dtHelper = dsMaxID.Tables(0)

            ' The aggregate returns a single row, so only the first row is read.
            For Each dRow In dtHelper.Rows
                lngMaxLngID = dRow("MaxTrans")
                Exit For
            Next

            ' For example, a highest suffix of 41 gives DEL-<branch>-000042.
            transNo = "DEL-" & Session("brcode") & "-" & (lngMaxLngID + 1).ToString.PadLeft(6, "0")


        End If

        ' Loops until it finds a number that no header uses. A taken number is replaced by the
        ' branch maximum plus one and checked again. The free case runs the whole posting and
        ' clears the flag, so the loop ends after that pass unless an Exit Sub ends it sooner.
        While isNewRecord = True

            Dim dsCustomers As DataSet = New DataSet
            ' Looks for any header already using the candidate number; only the number is matched,
            ' whatever the branch or status.
            mySQL = "Select * From deliveryh " & _
                    "where transNo = '" & Trim(transNo) & "'"
            cmd.CommandText = mySQL
            cmd.CommandTimeout = 360
            myCmd = New MySqlDataAdapter(cmd)
            myCmd.Fill(dsCustomers)
            dtHelper = dsCustomers.Tables(0)

            ' Suppose the passed number DEL-<branch>-000010 already exists and the branch maximum
            ' is 41; the next pass then checks DEL-<branch>-000042.
            If dtHelper.Rows.Count > 0 Then

                'generate a new transno

                '--------------------------------------
                isNewRecord = True

                dsMaxID = New DataSet

                mySQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
                        "FROM deliveryh where brcode='" & Session("brcode") & "'"

                cmd.CommandText = mySQL
                cmd.CommandTimeout = 360
                myCmd = New MySqlDataAdapter(cmd)
                myCmd.Fill(dsMaxID)
                dtHelper = dsMaxID.Tables(0)

                For Each dRow In dtHelper.Rows
                    lngMaxLngID = dRow("MaxTrans")
                    Exit For
                Next

                transNo = "DEL-" & Session("brcode") & "-" & (lngMaxLngID + 1).ToString.PadLeft(6, "0")
                '--------------------------------------
            Else
                'can save
                isNewRecord = False

                ' PHP is stored with an exchange rate of 1, whatever the box held.
                If Me.cboCurrency.SelectedValue = "PHP" Then
                    Me.txtExchangeRate.Text = "1"
                End If

                ' The Catch of this inner Try rolls back and reports any failure while writing.
                ' The Exit Sub calls inside it bypass that Catch and rely on the outer Finally
                ' instead.
                Try
                    ' A blank or non-numeric rate becomes 1, so the CDbl conversions of the rate
                    ' in the header statements do not throw.
                    If Not IsNumeric(txtExchangeRate.Text) Then
                        txtExchangeRate.Text = 1
                    End If

                    ' An unselected currency is replaced by PHP before the header is written, so
                    ' the header stores PHP instead of an empty code.
                    If Me.cboCurrency.SelectedValue = "" Then
                        Me.cboCurrency.SelectedValue = "PHP"
                    End If

                    ' A saved draft is converted in place: its header, lines and serial rows,
                    ' found by the draft number in Session("transNo"), are renumbered. Otherwise a
                    ' new header is inserted, and the user's unassigned lines and serial rows are
                    ' claimed for it.
                    If Session("stat") = "Draft" And Session("transNo") <> "" Then
                        Dim customValues As String = ""
                        '-----------GET THE UDF COLUMNS AND VALUES-------
                        Dim dtcoltocheck2 As DataTable = New DataTable

                        ' Each row from CustomFields describes one custom field by aliasID,
                        ' dataType and validationType. validationType "N" reads a text box named
                        ' txtU_ plus aliasID, and "V" reads a drop-down named cboU_ plus aliasID,
                        ' both inside pnlUDF.
                        dtcoltocheck2 = CustomFields(g_TableName)

                        For Each drow In dtcoltocheck2.Rows
                            ' Text fields (dataType "A") are trimmed and have their single quotes
                            ' doubled. For example, aliasID Color with the text Red's adds U_Color
                            ' = 'Red''s', to the SET list. In this branch only "A" and "N" fields
                            ' are rewritten, so custom fields of other types keep the values
                            ' already on the draft row.
                            If drow("dataType") = "A" Then
                                Select Case drow("validationType")
                                    Case "N"
                                        Dim txtSearch As TextBox
                                        txtSearch = pnlUDF.FindControl("txtU_" & drow("aliasID"))
                                        ' The first piece and every later one have the same form.
                                        ' Each ends in a comma so the list can sit in the middle
                                        ' of the SET clause, before customerRefNo.
                                        If Trim(customValues) = "" Then
                                            customValues = "U_" & drow("aliasID") & " = '" & Trim(Replace(txtSearch.Text, "'", "''")) & "',"
                                        Else
                                            customValues = customValues & "U_" & drow("aliasID") & " = '" & Trim(Replace(txtSearch.Text, "'", "''")) & "',"
                                        End If
                                    Case "V"
                                        Dim cboSearch As DropDownList
                                        cboSearch = pnlUDF.FindControl("cboU_" & drow("aliasID"))
                                        If Trim(customValues) = "" Then
                                            customValues = "U_" & drow("aliasID") & " = '" & Trim(Replace(cboSearch.SelectedValue, "'", "''")) & "',"
                                        Else
                                            customValues = customValues & "U_" & drow("aliasID") & " = '" & Trim(Replace(cboSearch.SelectedValue, "'", "''")) & "',"
                                        End If
                                End Select

                            ElseIf drow("dataType") = "N" Then
                                ' Numeric fields must parse. The value goes through CDbl and is
                                ' written as a quoted literal.
                                Select Case drow("validationType")
                                    Case "N"
                                        Dim txtSearch As TextBox
                                        txtSearch = pnlUDF.FindControl("txtU_" & drow("aliasID"))
                                        If IsNumeric(txtSearch.Text) Then
                                            If Trim(customValues) = "" Then
                                                customValues = "U_" & drow("aliasID") & " = '" & CDbl(txtSearch.Text) & "',"
                                            Else
                                                customValues = customValues & "U_" & drow("aliasID") & " = '" & CDbl(txtSearch.Text) & "',"
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(drow("descr"), "'", ""), "Invalid entry")
                                            ' This Exit Sub skips the inner Catch. The outer
                                            ' Finally finds the connection still open, rolls back
                                            ' and closes it, so nothing written so far is kept.
                                            Exit Sub
                                        End If

                                    Case "V"
                                        Dim cboSearch As DropDownList
                                        cboSearch = pnlUDF.FindControl("cboU_" & drow("aliasID"))
                                        If IsNumeric(cboSearch.SelectedValue) Then
                                            If Trim(customValues) = "" Then
                                                customValues = "U_" & drow("aliasID") & " = '" & CDbl(cboSearch.SelectedValue) & "', "
                                            Else
                                                customValues = customValues & "U_" & drow("aliasID") & " = '" & CDbl(cboSearch.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(drow("descr"), "'", ""), "Invalid entry")
                                            Exit Sub
                                        End If
                                End Select
                            End If
                        Next

                        ' Turns the draft header, matched by draftNo, into an Open delivery under
                        ' the new number. Text inputs get backslashes doubled and then single
                        ' quotes doubled, so MySQL reads them literally inside the quoted values.
                        ' Dates are written as yyyy-MM-dd and amounts through CDbl, so a
                        ' non-numeric total throws into the Catch and everything is rolled back.
                        mySQL = "Update deliveryh set " &
                                "   transNo = '" & transNo & "', " &
                                "   brcode = '" & Session("brcode") & "', " &
                                "   `status` = 'Open', " &
                                "   drNo = '" & Trim(Replace(Replace(txtDRNo.Text, "\", "\\"), "'", "''")) & "', " &
                                "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                                "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                                "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " &
                                "   customercode = '" & Replace(Replace(Trim(txtCustomerCode.Text), "\", "\\"), "'", "''") & "', " &
                                "   doctype = '" & Replace(cboDocType.SelectedValue, "'", "''") & "', " &
                                "   paymentTerms = '" & Replace(cboPaymentTerms.SelectedValue, "'", "''") & "', " &
                                "   currencyCode = '" & Replace(cboCurrency.SelectedValue, "'", "''") & "', " &
                                "   exchangerate = '" & CDbl(txtExchangeRate.Text) & "', " &
                                customValues &
                                "   customerRefNo = '" & Replace(Replace(Trim(txtCustomerRefNo.Text), "\", "\\"), "'", "''") & "', " &
                                "   remarks = '" & Replace(Replace(Trim(txtRemarks.Text), "\", "\\"), "'", "''") & "', " &
                                "   totalBeforeDiscount = '" & CDbl(txtTotalBeforeDiscount.Text) & "', " &
                                "   discount = '" & CDbl(txtDiscount.Text) & "', " &
                                "   freight = '" & CDbl(txtFreight.Text) & "', " &
                                "   tax = '" & CDbl(txtTax.Text) & "', " &
                                "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                                "   salesPerson = '" & Replace(Me.cbosalesPerson.SelectedValue, "'", "''") & "', " &
                                "   dtLastModified  = now(), " &
                                "   lastModifiedByUser = '" & Session("usercd") & "', " &
                                "   shipToAddress = '" & Replace(cboShipTo.SelectedValue, "'", "''") & "', " &
                                "   billToAddress = '" & Replace(cboBillTo.SelectedValue, "'", "''") & "' " &
                             " where draftNo = '" & Trim(Session("transNo")) & "' "

                        cmd.CommandText = mySQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Draft lines carry the draft number in transno. This moves them to the
                        ' posted number, marks them POSTED and sets openqty to the full quantity
                        ' for later documents.
                        mySQL = "Update deliveryl set " &
                                "   transNo = '" & transNo & "', " &
                                "   openqty=qty, " &
                                "   lnstatus='POSTED' " &
                                "where transno='" & Trim(Session("transNo")) & "' "

                        cmd.CommandText = mySQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        ' Serial rows follow their lines to the new number. This must run before
                        ' the equipment card insert and the stock loop, because both find serial
                        ' rows by the posted number.
                        mySQL = "Update serialtrans set   " &
                                " transno='" & Trim(transNo) & "' " &
                                "where transno='" & Trim(Session("transNo")) & "' "

                        cmd.CommandText = mySQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        '----------------------------QR code sales equipment card------------------------------------
                        forServicev = "INSERT INTO equipmentcard (customercode, 
                                                                                             custmrName,
                                                                                             contactCod,
                                                                                             internalSN,
                                                                                             warranty,
                                                                                             itemCode,
                                                                                             itemName,
                                                                                             itemGroup,
                                                                                             territory,
                                                                                             isActive,
                                                                                             dtAdded,
                                                                                             addedByUser,
                                                                                             status,
                                                                                             technician,
                                                                                             cntctPhone,
                                                                                             street,
                                                                                             Building,
                                                                                             zip,
                                                                                             block,
                                                                                             city,
                                                                                             state,
                                                                                             country,
                                                                                             instLction,
                                                                                             warrantyTemplate) (SELECT DISTINCT c.`code`,
                                                                                                                 c.customername,0,        
                                                                                                                 s.serialNo,
                                                                                                                 'N',     
                                                                                                                 dl.itemcd,
                                                                                                                 dl.itemnm,
                                                                                                                 '0', 
                                                                                                                 '',
                                                                                                                 '1',
                                                                                                                 now(),
                                                                                                                 '" & Session("usercd") & "',
                                                                                                                 'A',
                                                                                                                 '',
                                                                                                                 c.mobileNo,
                                                                                                                 '',
                                                                                                                 '',
                                                                                                                 '',
                                                                                                                 '',
                                                                                                                 '',
                                                                                                                 '',
                                                                                                                 '',
                                                                                                                 '" & Replace(cboShipTo.SelectedValue, "'", "''") & "',
                                                                                                                 dl.WarrntTmpl 
                                                                                                          FROM deliveryh dh 
                                                                                                          INNER JOIN customer c ON dh.customercode  = c.`code` 
                                                                                                          INNER JOIN deliveryl dl ON dl.transno = dh.transno 
                                                                                                          INNER JOIN item i ON dl.itemcd = i.itmcode  
                                                                                                          INNER JOIN serialtrans s ON s.transNo = dl.transno 
                                                                                                                AND s.itemCode = dl.itemcd  
                                                                                                          WHERE i.manageItemBy = 'Serial' 
                                                                                                          AND dh.transno ='" & Trim(transNo) & "') "

                        ' Creates an equipment card for each serial of each serial-managed item on
                        ' this delivery, with the ship-to value as the location and warranty 'N'.
                        ' Serial rows are joined by item code, not line id, so an item on two
                        ' lines pairs each serial with both lines. DISTINCT merges those rows when
                        ' the selected line columns are equal. The insert relies on the header,
                        ' line and serial updates above having set the new number.
                        cmd.CommandText = forServicev
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()


                    Else

                        ' The new header's custom fields are appended as extra columns. headFields
                        ' and headValues are spliced into the insert at matching positions, so
                        ' each column added to headFields needs exactly one value in headValues,
                        ' in the same order.
                        Dim headFields As String = ""
                        Dim headValues As String = ""

                        Dim dtcoltocheck3 As DataTable = New DataTable

                        dtcoltocheck3 = CustomFields(g_TableName)
                        For Each drow In dtcoltocheck3.Rows
                            ' A column is added for every custom field row, before its data type
                            ' is examined.
                            If Trim(headFields) = "" Then
                                headFields = "U_" & drow("aliasID") & ","
                            Else
                                headFields = headFields & "U_" & drow("aliasID") & ","
                            End If


                            ' Here dataType "T" is written the same way as "A", as a trimmed
                            ' quoted string with its quotes doubled.
                            If drow("dataType") = "A" OrElse drow("dataType") = "T" Then
                                Select Case drow("validationType")
                                    Case "N"
                                        Dim txtSearch As TextBox
                                        txtSearch = pnlUDF.FindControl("txtU_" & drow("aliasID"))
                                        If Trim(headValues) = "" Then
                                            headValues = "'" & Trim(Replace(txtSearch.Text, "'", "''")) & "',"
                                        Else
                                            headValues = headValues & "'" & Trim(Replace(txtSearch.Text, "'", "''")) & "',"
                                        End If
                                    Case "V"
                                        Dim cboSearch As DropDownList
                                        cboSearch = pnlUDF.FindControl("cboU_" & drow("aliasID"))
                                        If Trim(headValues) = "" Then
                                            headValues = "'" & Trim(Replace(cboSearch.SelectedValue, "'", "''")) & "',"
                                        Else
                                            headValues = headValues & "'" & Trim(Replace(cboSearch.SelectedValue, "'", "''")) & "',"
                                        End If
                                End Select
                            ElseIf drow("dataType") = "N" Then
                                ' Numeric values go through CDbl and are quoted. A value that does
                                ' not parse shows a message and exits, which leaves the rollback
                                ' to the outer Finally.
                                Select Case drow("validationType")
                                    Case "N"
                                        Dim txtSearch As TextBox
                                        txtSearch = pnlUDF.FindControl("txtU_" & drow("aliasID"))
                                        If IsNumeric(txtSearch.Text) Then
                                            If Trim(headValues) = "" Then
                                                headValues = "'" & CDbl(txtSearch.Text) & "',"
                                            Else
                                                headValues = headValues & "'" & CDbl(txtSearch.Text) & "',"
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(drow("descr"), "'", ""), "Invalid entry")
                                            Exit Sub
                                        End If

                                    Case "V"
                                        Dim cboSearch As DropDownList
                                        cboSearch = pnlUDF.FindControl("cboU_" & drow("aliasID"))
                                        If IsNumeric(cboSearch.SelectedValue) Then
                                            If Trim(headValues) = "" Then
                                                headValues = "'" & CDbl(cboSearch.SelectedValue) & "', "
                                            Else
                                                headValues = headValues & "'" & CDbl(cboSearch.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(drow("descr"), "'", ""), "Invalid entry")
                                            Exit Sub
                                        End If
                                End Select
                            ElseIf drow("dataType") = "D" Then
                                Select Case drow("validationType")
                                    Case "N"
                                        Dim txtDate As TextBox
                                        txtDate = pnlUDF.FindControl("txtU_" & drow("aliasID"))
                                        ' A blank date is written as an unquoted NULL. Any other
                                        ' text is parsed with CDate and written as yyyy-MM-dd
                                        ' HH:mm:ss, and text CDate cannot parse throws into the
                                        ' Catch.
                                        headValues = headValues & If(Trim(txtDate.Text) = "", "NULL,", "'" & Format(CDate(txtDate.Text), "yyyy-MM-dd HH:mm:ss") & "',")
                                End Select
                            End If
                        Next

                        ' Inserts the header as Open, using the same text escaping, date formats
                        ' and CDbl conversions as the draft branch. It also adds childBP from
                        ' cboChildBP, which the draft update does not set.
                        mySQL = "Insert Into deliveryh ( " & _
                                " transno, " & _
                                " brcode, " & _
                                " status, " & _
                                " drNo, " & _
                                " transDate, " & _
                                " deliveryDate, " & _
                                " documentDate, " & _
                                " customercode, " & _
                                " paymentTerms, " & _
                                " currencyCode, " & _
                                " exchangerate, " & _
                                " docType, " & _
                                " customerRefNo, " & _
                                " remarks, " & _
                                " totalBeforeDiscount, " & _
                                " discount, " & _
                                " freight, " & _
                                " tax, " & _
                                headFields & _
                                " totalPaymentDue, " & _
                                " salesPerson, " & _
                                " dtAdded, " & _
                                " addedByuser, " & _
                                " shipToAddress, " & _
                                " billToAddress, " & _
                                " childBP " & _
                                " ) " & _
                                " Values ( " & _
                                " '" & Trim(transNo) & "', " & _
                                " '" & Session("brcode") & "', " & _
                                " 'Open', " & _
                                " '" & Replace(Replace(Trim(txtDRNo.Text), "\", "\\"), "'", "''") & "', " & _
                                " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                " '" & Replace(Replace(Trim(txtCustomerCode.Text), "\", "\\"), "'", "''") & "', " & _
                                " '" & Replace(Me.cboPaymentTerms.SelectedValue, "'", "''") & "', " & _
                                " '" & Replace(Me.cboCurrency.SelectedValue, "'", "''") & "', " & _
                                " '" & CDbl(txtExchangeRate.Text) & "', " & _
                                " '" & Replace(cboDocType.SelectedValue, "'", "''") & "', " & _
                                " '" & Replace(Replace(Trim(txtCustomerRefNo.Text), "\", "\\"), "'", "''") & "', " & _
                                " '" & Replace(Replace(Trim(txtRemarks.Text), "\", "\\"), "'", "''") & "', " & _
                                " '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                " '" & CDbl(Me.txtDiscount.Text) & "', " & _
                                " '" & CDbl(Me.txtFreight.Text) & "', " & _
                                " '" & CDbl(Me.txtTax.Text) & "', " & _
                                headValues & _
                                " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                " '" & Replace(Me.cbosalesPerson.SelectedValue, "'", "''") & "', " & _
                                " now(), " & _
                                " '" & Session("usercd") & "', " & _
                                " '" & Replace(cboShipTo.SelectedValue, "'", "''") & "', " & _
                                " '" & Replace(cboBillTo.SelectedValue, "'", "''") & "', " & _
                                " '" & Replace(cboChildBP.SelectedValue, "'", "''") & "' " & _
                                " ) "

                        cmd.CommandText = mySQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()


                        ' Claims every line this user entered in this branch that has no number
                        ' and no status yet, marks it POSTED and opens its full quantity. These
                        ' are the same unassigned rows that ValidateFields checked.
                        mySQL = "Update deliveryl set   " & _
                                " transno='" & Trim(transNo) & "', " & _
                                "   openQty=qty, " & _
                                "   lnstatus='POSTED' " & _
                                "where transno=''        and lnstatus='' " & _
                                "       and brcode='" & Session("brcode") & "'" & _
                                "       and usercd='" & Session("usercd") & "'"

                        cmd.CommandText = mySQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()


                        ' Claims the user's active DEL serial rows that have no number yet. Unlike
                        ' the line update, this one is not limited by branch.
                        mySQL = "Update serialtrans set   " & _
                                " transno='" & Trim(transNo) & "' " & _
                                "where transno=''        and fromModule = 'DEL' " & _
                                "       and isActive = '1'        and addedByUser='" & Session("usercd") & "'"

                        cmd.CommandText = mySQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        '----------------------------QR code sales equipment card------------------------------------
                        forServicev = "INSERT INTO equipmentcard (customercode,
                                                                                             custmrName,
                                                                                             contactCod,
                                                                                             internalSN,
                                                                                             warranty,
                                                                                             itemCode,
                                                                                             itemName,
                                                                                             itemGroup,
                                                                                             territory,
                                                                                             isActive,
                                                                                             dtAdded,
                                                                                             addedByUser,
                                                                                             status,
                                                                                             technician,
                                                                                             cntctPhone,
                                                                                             street,
                                                                                             Building,
                                                                                             zip,
                                                                                             block,
                                                                                             city,
                                                                                             state,
                                                                                             country,
                                                                                             instLction,
                                                                                             warrantyTemplate) (SELECT DISTINCT c.`code`, 
                                                                                                                 c.customername,
                                                                                                                 0,        
                                                                                                                 s.serialNo,
                                                                                                                 'N',     
                                                                                                                 dl.itemcd,
                                                                                                                 dl.itemnm,
                                                                                                                 '0', 
                                                                                                                 '',
                                                                                                                 '1',
                                                                                                                 now(),
                                                                                                                 '" & Session("usercd") & "',
                                                                                                                 'A',
                                                                                                                 '',
                                                                                                                 c.mobileNo,
                                                                                                                 '',
                                                                                                                 '',
                                                                                                                 '',
                                                                                                                 '',
                                                                                                                 '',
                                                                                                                 '',
                                                                                                                 '',
                                                                                                                 '" & Replace(cboShipTo.SelectedValue, "'", "''") & "',
                                                                                                                 dl.WarrntTmpl
                                                                                                          FROM deliveryh dh 
                                                                                                          INNER JOIN customer c ON dh.customercode  = c.`code` 
                                                                                                          INNER JOIN deliveryl dl ON dl.transno = dh.transno 
                                                                                                          INNER JOIN item i ON dl.itemcd = i.itmcode  
                                                                                                          INNER JOIN serialtrans s ON s.transNo = dl.transno 
                                                                                                                AND s.itemCode = dl.itemcd  
                                                                                                          WHERE i.manageItemBy = 'Serial' 
                                                                                                          AND dh.transno = '" & Trim(transNo) & "') "

                        ' Runs the same equipment card insert as the draft branch, after the line
                        ' and serial rows carry the new number, so the joins can find them.
                        cmd.CommandText = forServicev
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                    End If

                    ' From here on the screen shows the posted number.
                    txtTransNo.Text = transNo

                    ' Service documents skip the whole stock and source-document section and go
                    ' straight to the commit.
                    If Me.cboDocType.SelectedValue = "Service" Then

                    Else
                        Dim dtinvcode As DataTable = New DataTable
                        Dim dtwrhse As DataTable = New DataTable

                        ' Reads this delivery's lines with positive quantity; lines with zero or
                        ' negative quantity get no stock movement. Missing values default through
                        ' ifnull, for example itemsperunit 1 and ManageItemBy NONE.
                        mySQL = " Select t.qty, t.dellid, " & _
                                "        t.serNo, " & _
                                "        ifnull(t.basedFrom,'') as basedFrom, " & _
                                "        ifnull(t.basedLineID,'0') as basedLineID, " & _
                                "        ifnull(t.basedTransNo,'') as basedTransNo, " & _
                                "        ifnull(t.wrhse,'') as wrhse, " & _
                                "        ifnull(i.ManageItemBy,'NONE') as ManageItemBy, " & _
                                "        ifnull(i.itmnme,'') as itemname, " & _
                                "        ifnull(t.unitPrice,'0') as unitPrice, " & _
                                "        ifnull(t.itemsperunit,'1') as itemsperunit, " & _
                                "        ifnull(i.invntItem,'0') as invntItem, " & _
                                "        t.itemcd " & _
                                " From deliveryl t " & _
                                " Left outer Join Item i on t.itemcd=i.itmcode " & _
                                " where transno='" & Trim(transNo) & "'" & _
                                "    and qty > 0 "

                        cmd.CommandText = mySQL
                        cmd.CommandTimeout = 360
                        myCmd = New MySqlDataAdapter(cmd)
                        ' ds is filled only here, so Tables(0) is this line list.
                        myCmd.Fill(ds)
                        dtinvcode = ds.Tables(0)

                        Dim servQty As Double
                        Dim dScurrQty As Double

                        For Each dsrow In dtinvcode.Rows
                            'Update the item 

                            servQty = 0
                            ' Both per-line values are reset for each row, so nothing carries over
                            ' from the previous line.
                            dScurrQty = 0


                            ' Inside this branch the document type is never Service, so servQty
                            ' always becomes itemsperunit, the factor from line units to base
                            ' units. Qty 4 at 6 per unit moves 24.
                            If Me.cboDocType.SelectedValue <> "Service" Then
                                servQty = dsrow("itemsperunit")
                            End If


                            'check if there is enough qty on warehouse
                            Dim dsHandQty As DataSet = New DataSet
                            Dim dtHandQty As DataTable = New DataTable

                            ' Reads on-hand for the line's warehouse in the session branch through
                            ' the transaction. If an earlier line in this loop had the same item
                            ' and warehouse, this value is already lowered by that line.
                            mySQL = " Select itemcode, " & _
                                    "         ifnull(onhand,0) as onhand " & _
                                    " From itemBranch  " & _
                                    " where itemcode='" & Replace(Trim(dsrow("itemcd")), "'", "''") & "'" & _
                                    "    and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" & _
                                    "    and warehouse ='" & Replace(Trim(dsrow("wrhse")), "'", "''") & "' "

                            cmd.CommandText = mySQL
                            cmd.CommandTimeout = 360
                            myCmd = New MySqlDataAdapter(cmd)
                            myCmd.Fill(dsHandQty)
                            dtHandQty = dsHandQty.Tables(0)

                            ' Posting stops when the warehouse has no itemBranch row for the item,
                            ' whatever its type. It also stops when an inventory item (invntItem
                            ' 1) has less on hand than the base-unit quantity: 20 on hand against
                            ' 4 × 6 = 24 stops it. The rollback here undoes all earlier lines and
                            ' header work, and closing the connection leaves the Finally nothing
                            ' to do.
                            If dtHandQty.Rows.Count = 0 OrElse (CDbl(dsrow("invntItem")) = 1 AndAlso CDbl(dtHandQty.Rows(0)(1)) < CDbl(dsrow("qty")) * servQty) Then
                                ShowPopupMessage("Posting will create a negative quantity for item " & Replace(dsrow("itemname"), "'", "") & " on warehouse.", "Posting not valid.")
                                MyTrans.Rollback()
                                MyCmd.Dispose()
                                cmd.Dispose()
                                objConnection.Close()
                                Exit Sub
                            Else
                                ' The on-hand before this line's deduction becomes beginQty in the
                                ' movement row. Rows(0)(1) is the onhand column, read by position.
                                dScurrQty = dtHandQty.Rows(0)(1)

                            End If

                            ' Deducts the base-unit quantity from the warehouse row for every line
                            ' that passed the check, inventory item or not.
                            mySQL = "Update itemBranch set   " & _
                                    " onHand = (onHand - " & CDbl(dsrow("qty")) * servQty & ") " & _
                                    " where itemcode='" & Replace(Trim(dsrow("itemcd")), "'", "''") & "'" & _
                                    "    and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" & _
                                    "    and warehouse ='" & Replace(Trim(dsrow("wrhse")), "'", "''") & "' "

                            cmd.CommandText = mySQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            ' The item's overall onHand drops by the same amount as the warehouse
                            ' row.
                            mySQL = "Update item set   " & _
                                    " onHand = (onHand - " & CDbl(dsrow("qty")) * servQty & ") " & _
                                    " where itmcode='" & Replace(Trim(dsrow("itemcd")), "'", "''") & "' "

                            cmd.CommandText = mySQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            ' Logs the deduction as an out movement: InQty is 0, OutQty is the
                            ' base-unit quantity, and endQty is begin minus out, so begin 30 with
                            ' out 24 gives end 6. A blank currency is logged as PHP, and serialNo
                            ' stays blank because serials get their own log below.
                            mySQL = "Insert Into InventoryMovement (" & _
                                    "    itemcode," & _
                                    "    itemname," & _
                                    "    fromModule," & _
                                    "    transno," & _
                                    "    lineID," & _
                                    "    InQty," & _
                                    "    OutQty," & _
                                    "    unitPrice," & _
                                    "    CurrencyCode," & _
                                    "    serialNo," & _
                                    "    warehouseCode," & _
                                    "    dtAdded," & _
                                    "    addedByUser," & _
                                    "    beginQty," & _
                                    "    endQty" & _
                                    "    ) Values ( " & _
                                    "   '" & Replace(Trim(dsrow("itemcd")), "'", "''") & "', " & _
                                    "   '" & Replace(Trim(dsrow("itemname")), "'", "''") & "', " & _
                                    "   'DELIVERY', " & _
                                    "   '" & Replace(Trim(transNo), "'", "''") & "', " & _
                                    "   '" & dsrow("dellID") & "', " & _
                                    "   '0', " & _
                                    "   '" & CDbl(dsrow("qty")) * servQty & "', " & _
                                    "   '" & CDbl(dsrow("unitprice")) & "', " & _
                                    "   '" & Replace(Trim(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue)), "'", "''") & "', " & _
                                    "   '', " & _
                                    "   '" & Replace(Trim(dsrow("wrhse")), "'", "''") & "', " & _
                                    "   now(), " & _
                                    "   '" & Session("usercd") & "', " & _
                                    "   '" & dScurrQty & "', " & _
                                    "   '" & dScurrQty - (CDbl(dsrow("qty")) * servQty) & "' " & _
                                    "  )     "

                            cmd.CommandText = mySQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()

                            'serial/batch number
                            If UCase(dsrow("ManageItemBy")) <> "NONE" Then

                                Dim dsSerial As DataSet = New DataSet
                                Dim dtSerial As DataTable = New DataTable

                                ' Picks the serial rows saved for this line id and item under the
                                ' posted number. The serial renumbering above has to run first, or
                                ' no rows are found.
                                mySQL = "Select serialNo, " & _
                                        "         itemcode, " & _
                                        "       transID, " & _
                                        "       expirationDate, " & _
                                        "       qty From SerialTrans S " & _
                                        " where itemcode='" & Replace(Trim(dsrow("itemcd")), "'", "''") & "' " & _
                                        "       and LID = '" & dsrow("dellID") & "' " & _
                                        "       and transNo ='" & Replace(Trim(transNo), "'", "''") & "'"

                                cmd.CommandText = mySQL
                                cmd.CommandTimeout = 360
                                myCmd = New MySqlDataAdapter(cmd)
                                myCmd.Fill(dsSerial)
                                dtSerial = dsSerial.Tables(0)

                                ' Each serial row is checked and deducted on its own, and a
                                ' missing one rolls back everything done so far.
                                For Each drowSerial In dtSerial.Rows

                                    Dim dsHandSerialQty As DataSet = New DataSet
                                    Dim dtHandSerialQty As DataTable = New DataTable


                                    Dim serialSCurrQty As Double = 0

                                    'get the current quantity of serial bach
                                    mySQL = "Select serialNo, ifnull(remQty,0) as remQty " & _
                                            " From OSRI  " & _
                                            " where itemcode='" & Replace(Trim(dsrow("itemcd")), "'", "''") & "'" & _
                                            "    and serialNo='" & Replace(Trim(drowSerial("serialNo")), "'", "''") & "'" & _
                                            "    and warehouseCode ='" & Replace(Trim(dsrow("wrhse")), "'", "''") & "' "

                                    cmd.CommandText = mySQL
                                    cmd.CommandTimeout = 360
                                    myCmd = New MySqlDataAdapter(cmd)
                                    myCmd.Fill(dsHandSerialQty)
                                    dtHandSerialQty = dsHandSerialQty.Tables(0)

                                    ' A serial that OSRI does not hold for this item in the line's
                                    ' warehouse rolls back the whole posting. ValidateFields only
                                    ' checked that the serial exists for the item in any
                                    ' warehouse.
                                    If dtHandSerialQty.Rows.Count = 0 Then
                                        ShowPopupMessage("Serial/Batch No " & Replace(drowSerial("serialNo"), "'", "") & " does not exists.", "Invalid serial/batch no")
                                        MyTrans.Rollback()
                                        MyCmd.Dispose()
                                        cmd.Dispose()
                                        objConnection.Close()
                                        Exit Sub
                                    Else
                                        ' Holds remQty before the deduction; it is logged as
                                        ' beginQty.
                                        serialSCurrQty = dtHandSerialQty.Rows(0)(1)

                                    End If

                                    ' MySQL applies single-table UPDATE assignments left to right,
                                    ' so status is computed from the old remQty. That is why the
                                    ' CASE subtracts the quantity itself. Status becomes '1' when
                                    ' the result is exactly 0 and '0' otherwise: remQty 5 minus 5
                                    ' gives '1', while minus 3 leaves 2 and gives '0'.
                                    mySQL = "Update OSRI set " & _
                                            "   `status`= (case (`remQty` - " & CDbl(drowSerial("qty")) & ") when 0 then '1' else '0' " & _
                                            " end), " & _
                                            "   `remQty`= (`remQty` - " & CDbl(drowSerial("qty")) & ") " & _
                                            " where itemcode='" & Replace(Trim(drowSerial("itemcode")), "'", "''") & "'" & _
                                            "    and serialNo='" & Replace(Trim(drowSerial("serialNo")), "'", "''") & "'" & _
                                            "    and warehouseCode ='" & Replace(Trim(dsrow("wrhse")), "'", "''") & "' "

                                    cmd.CommandText = mySQL
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()

                                    ' Logs the serial's own out movement with the same begin and
                                    ' end arithmetic as the item log, using the serial row
                                    ' quantity rather than the line quantity.
                                    mySQL = "Insert Into serialbatchinventorymovement (" & _
                                            "    itemcode," & _
                                            "    itemname," & _
                                            "    fromModule," & _
                                            "    transno," & _
                                            "    lineID," & _
                                            "    InQty," & _
                                            "    OutQty," & _
                                            "    unitPrice," & _
                                            "    CurrencyCode," & _
                                            "    serialNo," & _
                                            "    warehouseCode," & _
                                            "    dtAdded," & _
                                            "    addedByUser," & _
                                            "    beginQty," & _
                                            "    endQty" & _
                                            "    ) Values ( " & _
                                            "   '" & Replace(Trim(dsrow("itemcd")), "'", "''") & "', " & _
                                            "   '" & Replace(Trim(dsrow("itemname")), "'", "''") & "', " & _
                                            "   'DELIVERY', " & _
                                            "   '" & Replace(Trim(transNo), "'", "''") & "', " & _
                                            "   '" & dsrow("dellID") & "', " & _
                                            "   '0', " & _
                                            "   '" & CDbl(drowSerial("qty")) & "', " & _
                                            "   '" & CDbl(dsrow("unitprice")) & "', " & _
                                            "   '" & Replace(Trim(IIf(Trim(cboCurrency.SelectedValue) = "", "PHP", cboCurrency.SelectedValue)), "'", "''") & "', " & _
                                            "   '" & Replace(Trim(drowSerial("serialNo")), "'", "''") & "', " & _
                                            "   '" & Replace(Trim(dsrow("wrhse")), "'", "''") & "', " & _
                                            "   now(), " & _
                                            "   '" & Session("usercd") & "', " & _
                                            "   '" & serialSCurrQty & "', " & _
                                            "   '" & serialSCurrQty - (CDbl(drowSerial("qty"))) & "' " & _
                                            "  )     "

                                    cmd.CommandText = mySQL
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()

                                Next

                            End If

                            ' The quantity released from the source document. It stays 0 when the
                            ' source line is missing or lacks an item or warehouse, and the
                            ' openQty updates below then subtract nothing.
                            Dim dScomQty As Double = 0

                            ' Lines copied from a sales order release that order's committed stock
                            ' and open quantity.
                            If dsrow("basedFrom") = "SO" Then
                                ' This test is always true here, because Service documents never
                                ' reach the loop.
                                If Me.cboDocType.SelectedValue <> "Service" Then
                                    Dim dsUpdate As DataSet = New DataSet
                                    Dim dtUpdate As DataTable
                                    dtUpdate = New DataTable
                                    ' Finds the source line by its solID and sales order number.
                                    mySQL = " Select ifnull(itemcd,'') as itemcd, " & _
                                            "        ifnull(wrhse,'') as wrhse, " & _
                                            "        ifnull(openqty,'0') as openqty " & _
                                            " From salesorderl  " & _
                                            " where solID='" & Replace(Trim(dsrow("basedLineID")), "'", "''") & "'" & _
                                            "    and transNo ='" & Replace(Trim(dsrow("basedTransNo")), "'", "''") & "'"
                                    cmd.CommandText = mySQL
                                    cmd.CommandTimeout = 360
                                    myCmd = New MySqlDataAdapter(cmd)
                                    myCmd.Fill(dsUpdate)
                                    dtUpdate = dsUpdate.Tables(0)

                                    ' The body runs at most once, because of the Exit For at its
                                    ' end.
                                    For Each dsrowexsits In dtUpdate.Rows

                                        ' Committed stock is released only when the source line
                                        ' names both an item and a warehouse, and it is taken from
                                        ' the source line's warehouse, not the delivery's.
                                        If Trim(dsrowexsits("itemcd")) <> "" And Trim(dsrowexsits("wrhse")) <> "" Then


                                            ' Never releases more than is still open: open 5 with
                                            ' 8 delivered releases 5, and open 10 with 8 delivered
                                            ' releases 8. The result is in line units and is
                                            ' scaled by servQty for stock.
                                            If CDbl(dsrowexsits("openqty")) < CDbl(dsrow("qty")) Then
                                                dScomQty = dsrowexsits("openqty")
                                            Else
                                                dScomQty = dsrow("qty")
                                            End If


                                            ' Lowers committed stock in base units; for example, 5
                                            ' released at 6 per unit takes 30 off isComitted.
                                            mySQL = "Update Itembranch set   " & _
                                                    " isComitted = (isComitted - " & (dScomQty * servQty) & ") " & _
                                                    " where itemcode = '" & Replace(Trim(dsrowexsits("itemcd")), "'", "''") & "'" & _
                                                    "    and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" & _
                                                    "    and warehouse ='" & Replace(Trim(dsrowexsits("wrhse")), "'", "''") & "' "

                                            cmd.CommandText = mySQL
                                            cmd.CommandType = CommandType.Text
                                            cmd.ExecuteNonQuery()

                                            '--------------added 20161118 remove negative---------------
                                            mySQL = "Update Itembranch set   " & _
                                                    " isComitted = 0 " & _
                                                    " where itemcode = '" & Replace(Trim(dsrowexsits("itemcd")), "'", "''") & "'" & _
                                                    "    and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" & _
                                                    "    and warehouse ='" & Replace(Trim(dsrowexsits("wrhse")), "'", "''") & "' " & _
                                                    "   and isComitted < 0 "

                                            ' Clamps the warehouse commitment at zero after the
                                            ' subtraction.
                                            cmd.CommandText = mySQL
                                            cmd.CommandType = CommandType.Text
                                            cmd.ExecuteNonQuery()

                                            mySQL = "Update Item set   " & _
                                                    " isComitted = (isComitted - " & (dScomQty * servQty) & ") " & _
                                                    " where itmcode = '" & Replace(Trim(dsrowexsits("itemcd")), "'", "''") & "' "

                                            ' The item-wide commitment drops by the same base-unit
                                            ' amount.
                                            cmd.CommandText = mySQL
                                            cmd.CommandType = CommandType.Text
                                            cmd.ExecuteNonQuery()

                                            '--------------added 20161118 remove negative---------------
                                            mySQL = "Update Item set   " & _
                                                    " isComitted = 0 " & _
                                                    " where itmcode = '" & Replace(Trim(dsrowexsits("itemcd")), "'", "''") & "' " & _
                                                    "   and isComitted < 0 "

                                            ' Clamps the item-wide commitment at zero as well.
                                            cmd.CommandText = mySQL
                                            cmd.CommandType = CommandType.Text
                                            cmd.ExecuteNonQuery()

                                        End If

                                        Exit For

                                    Next

                                End If


                                'Update base transaction
                                mySQL = "Update salesorderl set   " & _
                                        " openQty = (openQty - " & dScomQty & ") " & _
                                        " where solID='" & Replace(Trim(dsrow("basedLineID")), "'", "''") & "'" & _
                                        "    and transNo ='" & Replace(Trim(dsrow("basedTransNo")), "'", "''") & "'"

                                ' Lowers the sales order line's open quantity by the released
                                ' amount, in line units.
                                cmd.CommandText = mySQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()

                                '---------------------------------20160926-----------------------------------
                                mySQL = "Update salesOrderl set   " & _
                                        " openQty = 0 " & _
                                        " where solID='" & Replace(Trim(dsrow("basedLineID")), "'", "''") & "'" & _
                                        "    and transNo ='" & Replace(Trim(dsrow("basedTransNo")), "'", "''") & "'" & _
                                        "   and openQty < 0 "

                                ' Resets to 0 any open quantity that the subtraction pushed below
                                ' zero.
                                cmd.CommandText = mySQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()


                                ' Recomputes the order status from the sum of open quantities over
                                ' lines with positive quantity: a sum of 0 gives Closed, anything
                                ' else Open. Orders already Closed are skipped. For the rest,
                                ' dtClosed, closedByuser and closedFromModule are written whether
                                ' or not the status changes. Open quantities 0 and 3 sum to 3, so
                                ' that order stays Open.
                                mySQL = "Update salesOrderh set   " & _
                                        " `status` = (Case ifnull((Select sum(openQty)" & _
                                        "                            From salesOrderl " & _
                                        "                            Where  qty >= 0 and TransNo = '" & Replace(Trim(dsrow("basedTransNo")), "'", "''") & "' and qty>0),0) " & _
                                        "                    When 0 then 'Closed' " & _
                                        "                    Else 'Open'" & _
                                        "               End), " & _
                                        "   dtClosed = now(), " & _
                                        "   closedByuser = '" & Session("usercd") & "', " & _
                                        "   closedFromModule = 'Delivery' " & _
                                        " where transNo ='" & Replace(Trim(dsrow("basedTransNo")), "'", "''") & "' " & _
                                        "   and `status` <> 'Closed' "

                                cmd.CommandText = mySQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()

                            ElseIf dsrow("basedFrom") = "A/R Reserve" Then

                                ' Any A/R Reserve line marks the whole delivery for closing after
                                ' the loop.
                                isAR = True

                                ' Applies the same release logic as the sales order case to the
                                ' invoice line found by invlID and invoice number.
                                If Me.cboDocType.SelectedValue <> "Service" Then
                                    Dim dsUpdate As DataSet = New DataSet
                                    Dim dtUpdate As DataTable
                                    dtUpdate = New DataTable
                                    mySQL = " Select ifnull(itemcd,'') as itemcd, " & _
                                            "        ifnull(wrhse,'') as wrhse, " & _
                                            "        ifnull(openqty,'0') as openqty " & _
                                            " From invoicel  " & _
                                            " where invlID='" & Replace(Trim(dsrow("basedLineID")), "'", "''") & "'" & _
                                            "    and transNo ='" & Replace(Trim(dsrow("basedTransNo")), "'", "''") & "'"
                                    cmd.CommandText = mySQL
                                    cmd.CommandTimeout = 360
                                    myCmd = New MySqlDataAdapter(cmd)
                                    myCmd.Fill(dsUpdate)
                                    dtUpdate = dsUpdate.Tables(0)

                                    For Each dsrowexsits In dtUpdate.Rows

                                        If Trim(dsrowexsits("itemcd")) <> "" And Trim(dsrowexsits("wrhse")) <> "" Then


                                            ' Uses the same cap as for sales orders: the smaller
                                            ' of the invoice line's open quantity and the
                                            ' delivered quantity.
                                            If CDbl(dsrowexsits("openqty")) < CDbl(dsrow("qty")) Then
                                                dScomQty = dsrowexsits("openqty")
                                            Else
                                                dScomQty = dsrow("qty")
                                            End If


                                            ' Committed stock in the invoice line's warehouse
                                            ' drops by the released base units.
                                            mySQL = "Update Itembranch set   " & _
                                                    " isComitted = (isComitted - " & (dScomQty * servQty) & ") " & _
                                                    " where itemcode = '" & Replace(Trim(dsrowexsits("itemcd")), "'", "''") & "'" & _
                                                    "    and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" & _
                                                    "    and warehouse ='" & Replace(Trim(dsrowexsits("wrhse")), "'", "''") & "' "

                                            cmd.CommandText = mySQL
                                            cmd.CommandType = CommandType.Text
                                            cmd.ExecuteNonQuery()

                                            '--------------added 20161118 remove negative---------------
                                            mySQL = "Update Itembranch set   " & _
                                                    " isComitted = 0 " & _
                                                    " where itemcode = '" & Replace(Trim(dsrowexsits("itemcd")), "'", "''") & "'" & _
                                                    "    and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" & _
                                                    "    and warehouse ='" & Replace(Trim(dsrowexsits("wrhse")), "'", "''") & "' " & _
                                                    "   and isComitted < 0 "

                                            ' Clamps the warehouse commitment at zero.
                                            cmd.CommandText = mySQL
                                            cmd.CommandType = CommandType.Text
                                            cmd.ExecuteNonQuery()

                                            mySQL = "Update Item set   " & _
                                                    " isComitted = (isComitted - " & (dScomQty * servQty) & ") " & _
                                                    " where itmcode = '" & Replace(Trim(dsrowexsits("itemcd")), "'", "''") & "' "

                                            ' The item-wide commitment drops by the same amount.
                                            cmd.CommandText = mySQL
                                            cmd.CommandType = CommandType.Text
                                            cmd.ExecuteNonQuery()

                                            '--------------added 20161118 remove negative---------------
                                            mySQL = "Update Item set   " & _
                                                    " isComitted = 0 " & _
                                                    " where itmcode = '" & Replace(Trim(dsrowexsits("itemcd")), "'", "''") & "' " & _
                                                    "   and isComitted < 0 "

                                            ' Clamps the item-wide commitment at zero.
                                            cmd.CommandText = mySQL
                                            cmd.CommandType = CommandType.Text
                                            cmd.ExecuteNonQuery()

                                        End If

                                        ' Only the first returned invoice line is used.
                                        Exit For

                                    Next

                                End If


                                'Update base transaction
                                mySQL = "Update invoicel set   " & _
                                        " openQty = (openQty - " & dScomQty & ") " & _
                                        " where invlID='" & Replace(Trim(dsrow("basedLineID")), "'", "''") & "'" & _
                                        "    and transNo ='" & Replace(Trim(dsrow("basedTransNo")), "'", "''") & "'"

                                ' The invoice line's open quantity drops by the released amount,
                                ' in line units.
                                cmd.CommandText = mySQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()

                                '--------------20160926-------------
                                mySQL = "Update invoicel set   " & _
                                        " openQty = 0 " & _
                                        " where invlID='" & Replace(Trim(dsrow("basedLineID")), "'", "''") & "'" & _
                                        "    and transNo ='" & Replace(Trim(dsrow("basedTransNo")), "'", "''") & "'" & _
                                        "   and openQty < 0 "

                                ' Resets to 0 any open quantity pushed below zero.
                                cmd.CommandText = mySQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()


                                ' Open quantities summing to 0 over lines with non-negative
                                ' quantity give Closed, and anything else gives Paid; invoices
                                ' already Closed are skipped. Unlike the sales order case, lines
                                ' with zero quantity are included in the sum.
                                mySQL = "Update invoiceh set   " & _
                                        " `status` = (Case ifnull((Select sum(openQty)" & _
                                        "                            From invoicel " & _
                                        "                            Where  qty >= 0 and TransNo = '" & Replace(Trim(dsrow("basedTransNo")), "'", "''") & "'),0) " & _
                                        "                    When 0 then 'Closed' " & _
                                        "                    ELSE 'Paid'" & _
                                        "               End), " & _
                                        "   dtClosed = now(), " & _
                                        "   closedByuser = '" & Session("usercd") & "', " & _
                                        "   closedFromModule = 'Delivery' " & _
                                        " where transNo ='" & Replace(Trim(dsrow("basedTransNo")), "'", "''") & "' " & _
                                        "   and `status` <> 'Closed' "

                                cmd.CommandText = mySQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()

                            End If

                        Next

                        ' A delivery drawn from an A/R Reserve invoice is closed as soon as it is
                        ' posted.
                        If isAR = True Then
                            mySQL = "Update Deliveryh set   " & _
                                    " `status` = 'Closed', " & _
                                    "   dtClosed = now(), " & _
                                    "   closedByuser = '" & Session("usercd") & "', " & _
                                    "   closedFromModule = 'Delivery' " & _
                                    " where transNo ='" & Replace(Trim(transNo), "'", "''") & "' " & _
                                    "   and `status` <> 'Closed' "

                            cmd.CommandText = mySQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()
                        End If

                    End If

                    ' Only this commit makes the changes lasting. The connection is closed right
                    ' after it, so the Finally does nothing on success.
                    MyTrans.Commit()
                    MyCmd.Dispose()
                    cmd.Dispose()
                    objConnection.Close()
                    ' Session("transNo") now holds the posted number rather than the draft number,
                    ' ready for the reload below.
                    Session("transNo") = transNo

                    'disabled the fields
                    EnableFields(False)
                    ' The form switches to read-only Open mode: fields are locked, and both the
                    ' status label and Session("stat") are set to Open.
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False
                    lblStatus.Text = "Open"
                    Session("stat") = "Open"

                    InitializeSession()

                    ' Reloads the document from the database and then the print layout, after the
                    ' session values above are set.
                    ViewData()
                    GetPrintLayout()

                    btnPost.Visible = False
                    btnCancel.Visible = False

                    ' Follows the same status rule as DisableButtons: Draft, Closed or Open
                    ' enables printing.
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If

                    ' A posted delivery can still be closed, but it can no longer be saved as a
                    ' draft or edited.
                    btnClose.Visible = True
                    btnSaveAsDraft.Visible = False
                    btnEdit.Visible = False

                    Dim btnSearch2 As Button
                    ' The Add New button is looked up by ID inside ActionPanel and shown only if
                    ' it exists.
                    btnSearch2 = ActionPanel.FindControl("btnAddNew")
                    If Not IsNothing(btnSearch2) Then btnSearch2.Visible = True


                    ' Customer search and list editing are turned off, matching the view-only
                    ' setup in DisableButtons.
                    lnkSearchCustomer.Style.Item("display") = "none"
                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False

                    'refresh items
                    PopulateItems()

                    'to make all listings in disabled mode
                    EnableDisableGvList(False)

                    ' EditMode is stored as the string "False".
                    Session("EditMode") = "False"

                    ' This message is shown only after the commit and the reload succeed.
                    ShowPopupMessage("Record Successfully Saved!", "Saved!")

                Catch ex As Exception
                    ' Any exception inside the inner Try, such as a failed CDbl conversion, a
                    ' failing statement or a missing control, rolls back if the connection is
                    ' still open. The message is then shown with its single quotes removed.
                    If objConnection.State = ConnectionState.Open Then MyTrans.Rollback()
                    MyCmd.Dispose()
                    cmd.Dispose()
                    objConnection.Close()
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    Exit Sub
                End Try

            End If

        End While

        Finally
            ' Covers exits that leave the transaction open, such as Exit Sub after a custom field
            ' error. It also covers exceptions outside the inner Try, such as a failing numbering
            ' query; those exceptions still propagate after this rollback.
            If objConnection.State = ConnectionState.Open Then
                ' MyTrans is Nothing only when BeginTransaction itself failed, and then there is
                ' nothing to roll back.
                If MyTrans IsNot Nothing Then MyTrans.Rollback()
                objConnection.Close()
            End If
        End Try

    End Sub

End Class
