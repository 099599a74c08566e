' Saves a delivery document as a draft, inserting a new deliveryh header or updating an existing
' one. The choice between the two depends on whether Session("transNo") already holds a draft
' number. In both branches the header and the related detail or serial rows are written inside one
' ReadCommitted MySQL transaction. The user-defined fields from CustomFields are added to the
' header statement as columns and values. After a commit the form is locked into view mode through
' EnableFields, InitializeSession, ViewData, GetPrintLayout and PopulateItems; on any error inside
' the Try the transaction is rolled back and a popup is shown.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Entry point for the Save as Draft action. An empty Session("transNo") means the draft has
    ''' never been saved, so a new draft is inserted. Otherwise the stored draft number is the key
    ''' for an update. Connection and transaction setup sit outside the Try blocks, so a failure in
    ''' GetConnection or Open reaches the caller without any popup.
    ''' </summary>
    Public Sub SaveDraftDocument()
        Dim ibsBasePage As New BasePage
        Dim lvSQL As String = ""
        Dim ldt As New DataTable
        Dim lnvalid As Boolean = True
        Dim dbSQLServerConnection As MySqlConnection
        Dim dbSQLServerCommand As MySqlCommand
        Dim dbSQLServerTrans As MySqlTransaction
        Dim lda As MySqlDataAdapter
        Dim ds As DataSet
        Dim lvTableFields As String
        Dim lvTableFieldData As String
        Dim dt As DataTable
        Dim btnAddNew As Button

        ' An empty session draft number selects the insert branch. After a successful insert this
        ' value is set, so the next call on the same session takes the update branch.
        If Session("transNo") = "" Then 'new record
            Dim lvDocNo As String = GenerateNewDraftNo()
            txtTransNo.Text = lvDocNo
            ' Tries generated draft numbers until one is not yet in deliveryh, and then saves
            ' within the same pass. lnvalid is set to False before the save, so the loop ends
            ' after one save attempt whether the save commits or rolls back. A failed save is
            ' never retried with a new number.
            Do While lnvalid = True
                lvSQL = "Select * From deliveryh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                ldt = ibsBasePage.GetSQLQuery(lvSQL, Session("dbName"))
                ' The generated number already exists on a header, so a new number is generated
                ' and written back to the textbox, and the loop checks it again.
                If ldt.Rows.Count > 0 Then
                    lnvalid = True
                    lvDocNo = GenerateNewDraftNo()
                    txtTransNo.Text = lvDocNo
                Else
                    lnvalid = False
                    dbSQLServerConnection = New MySqlConnection
                    dbSQLServerCommand = New MySqlCommand
                    lda = New MySqlDataAdapter
                    ds = New DataSet

                    ' The connection from GetConnection replaces the one created just above. Only
                    ' the returned connection is opened and bound to the command and transaction.
                    dbSQLServerConnection = ibsBasePage.GetConnection(Session("dbName"))
                    dbSQLServerConnection.Open()
                    ' All three statements that follow (header insert, deliveryl update,
                    ' serialtrans update) share this transaction. Either all of them commit or all
                    ' of them are rolled back together.
                    dbSQLServerTrans = dbSQLServerConnection.BeginTransaction(IsolationLevel.ReadCommitted)
                    With dbSQLServerCommand
                        .Connection = dbSQLServerConnection
                        .Transaction = dbSQLServerTrans
                    End With

                    Try
                        ' A non-numeric exchange rate is replaced with 1 before saving, so
                        ' CDbl(txtExchangeRate.Text) in the insert does not throw. Only the insert
                        ' branch applies this default.
                        If IsNumeric(txtExchangeRate.Text) = False Then txtExchangeRate.Text = "1"

                        ' lvTableFields collects the column names of the user-defined fields, and
                        ' lvTableFieldData collects their matching value tokens. Both end with a
                        ' comma, because they are spliced into the middle of the insert, between
                        ' tax and totalPaymentDue. When there are no custom fields, both stay
                        ' empty.
                        lvTableFields = ""
                        lvTableFieldData = ""

                        '' Get User-Defined Fields ======================================================================================================
                        dt = New DataTable
                        ' Each row describes one user-defined field. dataType A and T are stored as
                        ' text, D as a date and N as a number. validationType N reads a txtU_
                        ' textbox and V reads a cboU_ dropdown. The row order drives both the
                        ' column list and the value list, so the two must stay in the same order.
                        dt = CustomFields(g_TableName)
                        ' For example, a row with aliasID Color, dataType A and validationType N
                        ' adds "U_Color," to the columns, "@U_Color," to the values, and a
                        ' parameter @U_Color holding the trimmed textbox text. A row with dataType
                        ' N, validationType N and text 12.5 adds "U_<alias>," and the literal
                        ' '12.5', with no parameter.
                        For Each row In dt.Rows
                            If Trim(lvTableFields) = "" Then
                                lvTableFields = "U_" & row("aliasID") & ","
                            Else
                                lvTableFields = lvTableFields & "U_" & row("aliasID") & ","
                            End If

                            If row("dataType") = "A" OrElse row("dataType") = "T" Then
                                Select Case row("validationType")
                                    Case "N"
                                        Dim txtAlpha As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                        If Trim(lvTableFieldData) = "" Then
                                            lvTableFieldData = "@U_" & row("aliasID") & ","
                                        Else
                                            lvTableFieldData = lvTableFieldData & "@U_" & row("aliasID") & ","
                                        End If
                                        ' Text-type values are bound as parameters on the shared
                                        ' command. They stay on it until the Parameters.Clear that
                                        ' follows the header insert, so they must be added before
                                        ' that insert runs.
                                        dbSQLServerCommand.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(txtAlpha.Text))
                                    Case "V"
                                        Dim cboAlpha As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                        If Trim(lvTableFieldData) = "" Then
                                            lvTableFieldData = "@U_" & row("aliasID") & ","
                                        Else
                                            lvTableFieldData = lvTableFieldData & "@U_" & row("aliasID") & ","
                                        End If
                                        dbSQLServerCommand.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(cboAlpha.SelectedValue))
                                End Select
                            ElseIf row("dataType") = "D" Then
                                Dim txtDate As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                ' This appends without the empty check used in the other cases,
                                ' which gives the same string: appending to an empty string equals
                                ' assigning.
                                lvTableFieldData = lvTableFieldData & "@U_" & row("aliasID") & ","
                                ' An empty date textbox is stored as NULL. Any other text goes
                                ' through CDate, so text that is not a date throws and rolls back
                                ' the whole save. Accepted dates are sent as "yyyy-MM-dd HH:mm:ss"
                                ' text.
                                dbSQLServerCommand.Parameters.AddWithValue("@U_" & row("aliasID"), If(Trim(txtDate.Text) = "", CObj(DBNull.Value), Format(CDate(txtDate.Text), "yyyy-MM-dd HH:mm:ss")))
                            ElseIf row("dataType") = "N" Then
                                Select Case row("validationType")
                                    Case "N"
                                        Dim txtNumeric As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                        ' Numeric custom fields are not bound as parameters. CDbl
                                        ' turns the text into a number, and that number is written
                                        ' into the SQL as a quoted literal.
                                        If IsNumeric(txtNumeric.Text) = True Then
                                            If Trim(lvTableFieldData) = "" Then
                                                lvTableFieldData = "'" & CDbl(txtNumeric.Text) & "',"
                                            Else
                                                lvTableFieldData = lvTableFieldData & "'" & CDbl(txtNumeric.Text) & "',"
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        End If
                                    Case "V"
                                        Dim cboNumeric As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                        If IsNumeric(cboNumeric.SelectedValue) = True Then
                                            If Trim(lvTableFieldData) = "" Then
                                                lvTableFieldData = "'" & CDbl(cboNumeric.SelectedValue) & "', "
                                            Else
                                                lvTableFieldData = lvTableFieldData & "'" & CDbl(cboNumeric.SelectedValue) & "', "
                                            End If
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        End If
                                End Select
                            End If
                        Next
                        '' Get User-Defined Fields ======================================================================================================

                        lvSQL = "Insert Into deliveryh ( " & _
                                "transno, " & _
                                " draftNo, " & _
                                " brcode, " & _
                                " status, " & _
                                " drNo, " & _
                                " transDate, " & _
                                " deliveryDate, " & _
                                " documentDate, " & _
                                " customercode, " & _
                                " doctype, " & _
                                " customerRefNo, " & _
                                " remarks, " & _
                                " totalBeforeDiscount, " & _
                                " discount, " & _
                                " freight, " & _
                                " tax, " & _
                                lvTableFields & _
                                " totalPaymentDue, " & _
                                " salesPerson, " & _
                                " paymentTerms, " & _
                                " currencyCode, " & _
                                " exchangerate, " & _
                                " dtAdded, " & _
                                " addedByuser, " & _
                                " shipToAddress, " & _
                                " billToAddress, " & _
                                " childBP " & _
                                " ) Values ( " & _
                                " '', " & _
                                " @draftNo, " & _
                                " '" & Session("brcode") & "', " & _
                                " 'Draft', " & _
                                " @drNo, " & _
                                " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                " @customerCode, " & _
                                " @docType, " & _
                                " @customerRefNo, " & _
                                " @remarks, " & _
                                " '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                " '" & CDbl(txtDiscount.Text) & "', " & _
                                " '" & CDbl(txtFreight.Text) & "', " & _
                                " '" & CDbl(txtTax.Text) & "', " & _
                                lvTableFieldData & _
                                " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                " @salesPerson, " & _
                                " @paymentTerms, " & _
                                " @currencyCode, " & _
                                " '" & CDbl(txtExchangeRate.Text) & "', " & _
                                " now(), " & _
                                " '" & Session("usercd") & "', " & _
                                " @shipToAddress, " & _
                                " @billToAddress, " & _
                                " @childBP " & _
                                " ) "
                        ' The branch code, the draft status, the three dates, the amounts, the
                        ' exchange rate and the user code are built into the SQL text. The
                        ' remaining fields are bound as parameters below. The dates go through
                        ' CDate, and the amounts and rate through CDbl, so any of them that will
                        ' not convert throws inside the Try and triggers the rollback. transno is
                        ' inserted as an empty string; the new record is identified only by
                        ' draftNo.
                        dbSQLServerCommand.CommandText = lvSQL
                        dbSQLServerCommand.CommandType = CommandType.Text
                        ' The header parameters are added after the user-defined field parameters
                        ' from the loop, on the same command. Their names must not collide with
                        ' any @U_ name.
                        dbSQLServerCommand.Parameters.AddWithValue("@draftNo", Trim(txtTransNo.Text))
                        dbSQLServerCommand.Parameters.AddWithValue("@drNo", Trim(txtDRNo.Text))
                        dbSQLServerCommand.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                        dbSQLServerCommand.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        dbSQLServerCommand.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                        dbSQLServerCommand.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        dbSQLServerCommand.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                        dbSQLServerCommand.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        dbSQLServerCommand.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        dbSQLServerCommand.Parameters.AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                        dbSQLServerCommand.Parameters.AddWithValue("@billToAddress", cboBillTo.SelectedValue)
                        dbSQLServerCommand.Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                        dbSQLServerCommand.ExecuteNonQuery()
                        ' The parameters are cleared after each statement, because the next
                        ' statements reuse the same command and bind @transNo and @usercd again.
                        ' Adding a name a second time without clearing would leave duplicate
                        ' parameters.
                        dbSQLServerCommand.Parameters.Clear()

                        ' Claims this user's unattached delivery lines for this branch, meaning
                        ' lines whose transno and lnstatus are both empty, by giving them the
                        ' draft number. It also resets openqty to qty and marks each line POSTED.
                        lvSQL = "Update deliveryl set " & _
                            "   transno=@transNo, " & _
                            "   openqty=qty, " & _
                            "   lnstatus='POSTED' where transno=''" & _
                            "        and lnstatus=''" & _
                            "        and brcode=@brcode" & _
                            "       and usercd=@usercd"
                        dbSQLServerCommand.CommandText = lvSQL
                        dbSQLServerCommand.CommandType = CommandType.Text
                        dbSQLServerCommand.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                        dbSQLServerCommand.Parameters.AddWithValue("@brcode", Session("brcode"))
                        dbSQLServerCommand.Parameters.AddWithValue("@usercd", Session("usercd"))
                        dbSQLServerCommand.ExecuteNonQuery()
                        dbSQLServerCommand.Parameters.Clear()

                        'update serial trans
                        lvSQL = "Update serialtrans set " & _
                                "   transno=@transNo where transno=''" & _
                                "        and fromModule = 'DEL'" & _
                                "        and isActive = '1'" & _
                                "        and addedByUser=@usercd"
                        ' Attaches this user's active serial-number rows from the DEL module that
                        ' have no transno yet to the draft number. This runs in the same
                        ' transaction as the header insert.
                        dbSQLServerCommand.CommandText = lvSQL
                        dbSQLServerCommand.CommandType = CommandType.Text
                        dbSQLServerCommand.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                        dbSQLServerCommand.Parameters.AddWithValue("@usercd", Session("usercd"))
                        dbSQLServerCommand.ExecuteNonQuery()
                        dbSQLServerCommand.Parameters.Clear()


                        ' The commit happens before the command and connection are released. After
                        ' this point the draft, its lines and its serial rows are all durable
                        ' together.
                        dbSQLServerTrans.Commit()
                        lda.Dispose()
                        dbSQLServerCommand.Dispose()
                        dbSQLServerConnection.Close()

                        ' Storing the draft number here is what switches later saves to the update
                        ' branch and tells the view methods which record to load.
                        Session("transNo") = txtTransNo.Text

                        ' The form is put into read-only view: the entry fields are disabled, and
                        ' the session state is re-initialised before ViewData reloads the saved
                        ' record and GetPrintLayout runs.
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Draft"
                        Session("stat") = "Draft"
                        InitializeSession()
                        ViewData()
                        GetPrintLayout()
                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False
                        ' This condition reads lblStatus after ViewData and GetPrintLayout have
                        ' run, not only the "Draft" text set just above. Printing is allowed for
                        ' Draft, Closed and Open documents.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If

                        btnCopyFrom.Enabled = False
                        btnClose.Visible = False

                        ' btnAddNew is looked up inside ActionPanel instead of being used as a
                        ' page field. It is shown only when that lookup finds it.
                        btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(btnAddNew) Then btnAddNew.Visible = True

                        ' Editing is offered only when the approval status is blank or "For Edit".
                        ' Any other approval state hides the Edit button.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If
                        lnkSearchCustomer.Style("display") = "none"

                        ' PopulateItems runs before the success message, and the item grid and its
                        ' edit buttons are then disabled, so the saved lines cannot be changed
                        ' until the user chooses Edit.
                        PopulateItems()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False

                    Catch ex As Exception
                        ' The rollback undoes every statement of this save that already ran.
                        ' Because lnvalid is already False, the Do loop ends after this handler
                        ' instead of trying again.
                        dbSQLServerTrans.Rollback()
                        lda.Dispose()
                        dbSQLServerCommand.Dispose()
                        dbSQLServerConnection.Close()
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            Loop

        Else
            ' Update branch: it rewrites the header that Session("transNo") identifies, using the
            ' same connection and transaction pattern as the insert.
            dbSQLServerConnection = New MySqlConnection
            dbSQLServerCommand = New MySqlCommand
            lda = New MySqlDataAdapter
            ds = New DataSet

            dbSQLServerConnection = ibsBasePage.GetConnection(Session("dbName"))
            dbSQLServerConnection.Open()
            dbSQLServerTrans = dbSQLServerConnection.BeginTransaction(IsolationLevel.ReadCommitted)
            With dbSQLServerCommand
                .Connection = dbSQLServerConnection
                .Transaction = dbSQLServerTrans
            End With
            Try
                ' In this branch lvTableFieldData holds "U_alias = value," assignment pairs
                ' instead of separate column and value lists. These pairs are spliced into the SET
                ' clause after documentDate.
                lvTableFieldData = ""

                '' Get User-Defined Fields ======================================================================================================
                dt = New DataTable
                dt = CustomFields(g_TableName)
                For Each row In dt.Rows

                    If row("dataType") = "A" OrElse row("dataType") = "T" Then
                        Select Case row("validationType")
                            Case "N"
                                Dim txtAlpha As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If Trim(lvTableFieldData) = "" Then
                                    ' For example, aliasID Color gives "U_Color = @U_Color,", with
                                    ' the parameter bound to the trimmed textbox text.
                                    lvTableFieldData = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                Else
                                    lvTableFieldData = lvTableFieldData & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                End If
                                dbSQLServerCommand.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(txtAlpha.Text))
                            Case "V"
                                Dim cboAlpha As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If Trim(lvTableFieldData) = "" Then
                                    lvTableFieldData = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                Else
                                    lvTableFieldData = lvTableFieldData & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                End If
                                dbSQLServerCommand.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(cboAlpha.SelectedValue))
                        End Select
                    ElseIf row("dataType") = "D" Then
                        Dim txtDate As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                        lvTableFieldData = lvTableFieldData & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                        ' The date handling is the same as in the insert: empty text becomes NULL,
                        ' other text is converted with CDate, and text that is not a date makes
                        ' the update throw and roll back.
                        dbSQLServerCommand.Parameters.AddWithValue("@U_" & row("aliasID"), If(Trim(txtDate.Text) = "", CObj(DBNull.Value), Format(CDate(txtDate.Text), "yyyy-MM-dd HH:mm:ss")))
                    ElseIf row("dataType") = "N" Then
                        Select Case row("validationType")
                            Case "N"
                                Dim txtNumeric As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If IsNumeric(txtNumeric.Text) = True Then
                                    If Trim(lvTableFieldData) = "" Then
                                        ' Numeric custom fields are written as quoted literals
                                        ' inside the assignment, for example "U_Qty = '12.5',". No
                                        ' parameter is added for them.
                                        lvTableFieldData = "U_" & row("aliasID") & " = '" & CDbl(txtNumeric.Text) & "',"
                                    Else
                                        lvTableFieldData = lvTableFieldData & "U_" & row("aliasID") & " = '" & CDbl(txtNumeric.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                End If
                            Case "V"
                                Dim cboNumeric As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If IsNumeric(cboNumeric.SelectedValue) = True Then
                                    If Trim(lvTableFieldData) = "" Then
                                        lvTableFieldData = "U_" & row("aliasID") & " = '" & CDbl(cboNumeric.SelectedValue) & "', "
                                    Else
                                        lvTableFieldData = lvTableFieldData & "U_" & row("aliasID") & " = '" & CDbl(cboNumeric.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next
                '' Get User-Defined Fields ======================================================================================================

                lvSQL = "Update deliveryh Set " & _
                                "   brcode = '" & Session("brcode") & "', " & _
                                "   status = 'Draft', " & _
                                "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                lvTableFieldData & _
                                "   customercode = @customerCode, " & _
                                "   doctype = @docType, " & _
                                "   customerRefNo = @customerRefNo, " & _
                                "   remarks = @remarks, " & _
                                "   totalBeforeDiscount = '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                                "   freight = '" & CDbl(txtFreight.Text) & "', " & _
                                "   tax = '" & CDbl(txtTax.Text) & "', " & _
                                "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                "   salesPerson = @salesPerson, " & _
                                "   paymentTerms = @paymentTerms, " & _
                                "   currencyCode = @currencyCode, " & _
                                "   exchangerate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                                "   dtLastModified  = now(), " & _
                                "   lastModifiedByUser = '" & Session("usercd") & "', " & _
                                "   shipToAddress = @shipToAddress, " & _
                                "   billToAddress = @billToAddress, " & _
                                "   childBP = @childBP " & _
                                " where draftNo = @draftNo "
                ' The update is keyed on draftNo. It never changes draftNo, transno, drNo or the
                ' added-by columns; instead it stamps dtLastModified and lastModifiedByUser. The
                ' exchange rate has no numeric default in this branch, so text that is not a
                ' number makes CDbl throw and the whole update roll back.
                dbSQLServerCommand.CommandText = lvSQL
                dbSQLServerCommand.CommandType = CommandType.Text
                ' The key value is the trimmed session draft number, not the textbox value.
                dbSQLServerCommand.Parameters.AddWithValue("@draftNo", Trim(Session("transNo")))
                dbSQLServerCommand.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                dbSQLServerCommand.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                dbSQLServerCommand.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                dbSQLServerCommand.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                dbSQLServerCommand.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                dbSQLServerCommand.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                dbSQLServerCommand.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                dbSQLServerCommand.Parameters.AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                dbSQLServerCommand.Parameters.AddWithValue("@billToAddress", cboBillTo.SelectedValue)
                dbSQLServerCommand.Parameters.AddWithValue("@childBP", cboChildBP.SelectedValue)
                dbSQLServerCommand.ExecuteNonQuery()
                dbSQLServerCommand.Parameters.Clear()

                lvSQL = "Update deliveryl set " & _
                        "   transno=@transNo, " & _
                        "   openqty=qty, " & _
                        "   lnstatus='POSTED' where transno=@oldTransNo "
                lvSQL = "Update serialtrans set " & _
                        "   transno=@transNo where transno=@oldTransNo "
                ' The statement that runs here is the serialtrans update assigned just above. It
                ' moves serial rows from the session draft number to the trimmed textbox number.
                dbSQLServerCommand.CommandText = lvSQL
                dbSQLServerCommand.CommandType = CommandType.Text
                dbSQLServerCommand.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                ' @oldTransNo is taken from the session value untrimmed, while @transNo is
                ' trimmed. Serial rows match only when their stored transno equals the session
                ' value exactly.
                dbSQLServerCommand.Parameters.AddWithValue("@oldTransNo", Session("transNo"))
                dbSQLServerCommand.ExecuteNonQuery()
                dbSQLServerCommand.Parameters.Clear()

                ' The header update and the serial update commit together, or the handler below
                ' rolls them back together.
                dbSQLServerTrans.Commit()
                lda.Dispose()
                dbSQLServerCommand.Dispose()
                dbSQLServerConnection.Close()

                ' Unlike the insert branch, lblStatus is not set here before ViewData, so the
                ' print check below relies on the status that ViewData loads.
                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False
                InitializeSession()

                ' The session is re-initialised first, and the stat value is then set to Draft
                ' before ViewData reloads the record.
                Session("stat") = "Draft"
                ViewData()
                GetPrintLayout()
                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False
                ' Printing is allowed for Draft, Closed and Open documents, using the status label
                ' as it stands after ViewData.
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If

                btnClose.Visible = False
                btnCopyFrom.Enabled = False
                btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                If Not IsNothing(btnAddNew) Then btnAddNew.Visible = True

                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                    btnEdit.Visible = True
                Else
                    btnEdit.Visible = False
                End If
                lnkSearchCustomer.Style("display") = "none"

                PopulateItems()
                ShowPopupMessage("Record Successfully Updated!", "Updated!")
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
                ' Only the update branch resets EditMode, which ends the edit session that led to
                ' this save.
                Session("EditMode") = "False"
            Catch ex As Exception
                ' The rollback undoes both the header update and the serial update. The popup
                ' reports the exception text, with single quotes removed.
                dbSQLServerTrans.Rollback()
                lda.Dispose()
                dbSQLServerCommand.Dispose()
                dbSQLServerConnection.Close()
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If

    End Sub

End Class
