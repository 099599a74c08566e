' Saves the purchase order on this page as a Draft inside one MySQL transaction. With an empty
' transaction number it inserts a new header row under a freshly generated draft number; otherwise
' it updates the header row whose draftNo matches the number already shown. In both cases
' user-defined field values from CustomFields(g_TableName) are bound through AddUDFParameter onto
' the same command that later receives the fixed parameters. The step then stamps this user's
' unassigned purchaseorderl lines with the number and commits. Finally the form is switched to a
' read-only Draft state, or, on any exception, rolled back and an error popup is shown.
Imports System.Web.UI
Imports QCore.WebControls
Imports QCore
Imports QDODB
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports MySql.Data.MySqlClient
Imports System.Data.OleDb
Imports System.Data
Imports Microsoft.Office.Interop
Imports Microsoft.Reporting
Imports Microsoft.Reporting.WebForms
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports [Shared].Approver
Imports System.Web.Mail
Imports BeldeTix.clsInventory
Imports BeldeTix.Base64

Partial Class PurchaseOrderForm
    Inherits System.Web.UI.Page


    Public Sub SaveDraftDocument()
        ' bLoop drives the search for an unused draft number; it is set to False as soon as a free
        ' number is found, so the save below runs at most once per call.
        Dim clsBase As New BasePage: Dim sSQL As String = "" : Dim dt As New DataTable : Dim bLoop As Boolean = True

        ' A blank number means the document has never been saved, so it takes the insert path; any
        ' other value is treated as an existing draftNo and takes the update path.
        If Trim(txtTransNo.Text) = "" Then
            txtTransNo.Text = GenerateNewDraftNo()

            ' Keeps generating candidates until no purchaseorderh row already carries the draft
            ' number, so the insert below does not reuse an existing one.
            Do While bLoop
                sSQL = "Select * From purchaseorderh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                dt = clsBase.GetSQLQuery(sSQL, Session("dbName"))
                If dt.Rows.Count > 0 Then
                    bLoop = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    bLoop = False

                    '----------------start of SaveData------------------
                    Dim dbConn As New MySqlConnection()
                    Dim dbTrans As MySqlTransaction
                    Dim dbCmd As New MySqlCommand
                    Dim da As New MySqlDataAdapter
                    Dim ds As New DataSet
                    ' The connection, transaction and command are shared by the header insert and
                    ' the line update, so both commit or roll back together.
                    dbConn = clsBase.GetConnection(Session("dbName"))
                    dbConn.Open()
                    dbTrans = dbConn.BeginTransaction(IsolationLevel.ReadCommitted)
                    With dbCmd
                        .Connection = dbConn
                        .Transaction = dbTrans
                    End With
                    '----------------end of OpenConnection------------------

                    Try
                        ' A non-numeric exchange rate is replaced with 1 so the CDbl conversion
                        ' for @exchangerate further down cannot fail on it.
                        If IsNumeric(txtExchangeRate.Text) = False Then txtExchangeRate.Text = "1"
                        Dim sVal As String = ""
                        Dim sValData As String = ""
                        Dim dtUDF As New DataTable
                        ' Each row describes one user-defined column: aliasID names the column
                        ' U_<aliasID> and the control txtU_ or cboU_<aliasID>, dataType A or N
                        ' picks text or numeric handling, validationType N or V picks a text box
                        ' or a drop-down, and descr is used in error messages.
                        dtUDF = CustomFields(g_TableName)
                        For Each row In dtUDF.Rows
                            ' The column list and the parameter count are captured first so that a
                            ' row whose type combination adds no parameter can be undone at the
                            ' end of the iteration.
                            Dim sValPrev As String = sVal
                            Dim nParamCount As Integer = dbCmd.Parameters.Count
                            ' sVal collects column names and sValData the matching parameter
                            ' placeholders, each ending in a comma. For example, aliases 5 and 7
                            ' give "U_5,U_7," and "@U0,@U1,", because AddUDFParameter names each
                            ' placeholder after the current parameter count.
                            If Trim(sVal) = "" Then
                                sVal = "U_" & row("aliasID") & ","
                            Else
                                sVal = sVal & "U_" & row("aliasID") & ","
                            End If
                            ' Text fields are bound as trimmed strings with no validation, while
                            ' numeric fields are checked with IsNumeric and bound as Double.
                            If row("dataType") = "A" Then
                                Select Case row("validationType")
                                    Case "N"
                                        Dim UDF_Text = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                        If Trim(sValData) = "" Then
                                            sValData = AddUDFParameter(dbCmd, Trim(UDF_Text.Text)) & ","
                                        Else
                                            sValData = sValData & AddUDFParameter(dbCmd, Trim(UDF_Text.Text)) & ","
                                        End If
                                    Case "V"
                                        Dim UDF_Combo = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                        If Trim(sValData) = "" Then
                                            sValData = AddUDFParameter(dbCmd, Trim(UDF_Combo.SelectedValue)) & ","
                                        Else
                                            sValData = sValData & AddUDFParameter(dbCmd, Trim(UDF_Combo.SelectedValue)) & ","
                                        End If
                                End Select
                            ElseIf row("dataType") = "N" Then
                                Select Case row("validationType")
                                    Case "N"
                                        Dim UDF_Text = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                        If IsNumeric(UDF_Text.Text) = True Then
                                            If Trim(sValData) = "" Then
                                                sValData = AddUDFParameter(dbCmd, CDbl(UDF_Text.Text)) & ","
                                            Else
                                                sValData = sValData & AddUDFParameter(dbCmd, CDbl(UDF_Text.Text)) & ","
                                            End If
                                        Else
                                            ' Throwing inside the Try sends control to the Catch
                                            ' below, which rolls back the transaction and shows
                                            ' this text, so nothing has been written yet when a
                                            ' field is invalid.
                                            Throw New Exception("Please enter a valid numeric value for " & row("descr"))
                                        End If
                                    Case "V"
                                        Dim UDF_Combo = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                        If IsNumeric(UDF_Combo.SelectedValue) = True Then
                                            If Trim(sValData) = "" Then
                                                sValData = AddUDFParameter(dbCmd, CDbl(UDF_Combo.SelectedValue)) & ", "
                                            Else
                                                sValData = sValData & AddUDFParameter(dbCmd, CDbl(UDF_Combo.SelectedValue)) & ", "
                                            End If
                                        Else
                                            Throw New Exception("Please enter a valid numeric value for " & row("descr"))
                                        End If
                                End Select
                            End If
                            ' If no parameter was added for this row, the column name is removed
                            ' again so the column list and the values list stay the same length.
                            If dbCmd.Parameters.Count = nParamCount Then sVal = sValPrev
                        Next

                        ' The column list and the VALUES list must line up position by position.
                        ' The user-defined columns are inserted after tax in the first list and
                        ' their placeholders after @tax in the second, and both trailing commas
                        ' run into totalPaymentDue.
                        sSQL = "Insert Into purchaseOrderh ( " &
                               "transno,  draftNo,  brcode,  status,  transDate,  deliveryDate,  documentDate,  vendorcode, " &
                               " doctype,  vendorRefNo,  remarks,  totalBeforeDiscount,  discount,  freight,  tax, " & sVal & " " &
                               "totalPaymentDue,  buyer,  PurchaseRequisition,  PurchaseOrderReference,  paymentTerms,  currencyCode,  exchangerate,  dtAdded,  addedByuser " &
                               " ) Values (  '',  @draftNo, " &
                               " @brcode, " &
                               " 'Draft', " &
                               " @transDate, " &
                               " @deliveryDate, " &
                               " @documentDate, " &
                               " @vendorcode, " &
                               " @doctype, " &
                               " @vendorRefNo, " &
                               " @remarks, " &
                               " @totalBeforeDiscount, " &
                               " @discount, " &
                               " @freight, " &
                               " @tax, " &
                               sValData &
                               " @totalPaymentDue, " &
                               " @buyer, " &
                               " @PurchaseRequisition, " &
                               " @PurchaseOrderReference, " &
                               " @paymentTerms, " &
                               " @currencyCode, " &
                               " @exchangerate, " &
                               " now(), " &
                               " @addedByuser " &
                               " ) "

                        ' The fixed parameters are added after the user-defined ones, so the @U0,
                        ' @U1… names are already taken by then and cannot collide with these named
                        ' parameters.
                        dbCmd.Parameters.AddWithValue("@draftNo", Trim(txtTransNo.Text))
                        dbCmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                        ' CDate parses the text box value and Format turns it into a yyyy-MM-dd
                        ' string for MySQL; text that cannot be parsed as a date throws and is
                        ' handled by the Catch.
                        dbCmd.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                        dbCmd.Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                        dbCmd.Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                        dbCmd.Parameters.AddWithValue("@vendorcode", Trim(txtVendorCode.Text))
                        dbCmd.Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                        dbCmd.Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                        dbCmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        dbCmd.Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalPaymentDue.Text))
                        dbCmd.Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                        dbCmd.Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                        dbCmd.Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                        dbCmd.Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                        dbCmd.Parameters.AddWithValue("@buyer", txtBuyer.Text)
                        dbCmd.Parameters.AddWithValue("@PurchaseRequisition", txtPurchaseRequisition.Text)
                        dbCmd.Parameters.AddWithValue("@PurchaseOrderReference", txtPurchaseOrderReference.Text)
                        dbCmd.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        dbCmd.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        dbCmd.Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                        dbCmd.Parameters.AddWithValue("@addedByuser", Session("usercd"))

                        dbCmd.CommandText = sSQL
                        dbCmd.CommandType = CommandType.Text
                        dbCmd.ExecuteNonQuery()


                        ' Lines entered before the header existed have an empty transno and
                        ' lnstatus. Those belonging to this branch and user receive the new draft
                        ' number, an open quantity equal to their quantity, and status POSTED.
                        sSQL = "Update purchaseorderl set " &
                                     "   transno=@transno, " &
                                     "   openqty=qty, " &
                                     "   lnstatus='POSTED' where transno='' " &
                                     "       and lnstatus='' " &
                                     "       and brcode=@brcode" &
                                     "       and usercd=@usercd"

                        ' The header parameters are still on the shared command, and @brcode would
                        ' be added a second time, so the collection is cleared before the line
                        ' update.
                        dbCmd.Parameters.Clear()
                        dbCmd.Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                        dbCmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                        dbCmd.Parameters.AddWithValue("@usercd", Session("usercd"))

                        dbCmd.CommandText = sSQL
                        dbCmd.CommandType = CommandType.Text
                        dbCmd.ExecuteNonQuery()

                        ' The commit happens only after both statements succeed; a failure in
                        ' either one lands in the Catch and undoes both.
                        dbTrans.Commit()
                        da.Dispose()
                        dbCmd.Dispose()
                        dbConn.Close()

                        txtTransNo.Text = txtTransNo.Text

                        ' After a successful save the form is locked: header fields and the number
                        ' and date boxes are disabled, and the post, save and cancel buttons are
                        ' hidden.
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
                        ' Printing stays enabled only for the Draft, Closed and Open statuses.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        btnCopyFrom.Enabled = False
                        btnClose.Visible = False

                        Dim btnAddNew As Button
                        ' FindControl returns Nothing when ActionPanel has no btnAddNew, so the
                        ' null check avoids an exception in that case.
                        btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(btnAddNew) Then
                            btnAddNew.Visible = True
                        End If

                        ' Editing is offered again only when the approval status is empty or For
                        ' Edit.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If

                        lnkSearchCustomer.Style("display") = "none"
                        PopulateItems(Nothing)
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False

                    Catch ex As Exception
                        ' Rolling back here discards both the header insert and any line updates
                        ' from this attempt.
                        dbTrans.Rollback()
                        da.Dispose()
                        dbCmd.Dispose()
                        dbConn.Close()
                        ' Clearing the number means the next save goes through the new-draft
                        ' branch again and generates a fresh draft number. bLoop is already False,
                        ' so the loop ends after this failed attempt.
                        txtTransNo.Text = ""
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            Loop

        Else
            '--------------start edit  -------------'
            Dim dbConn As New MySqlConnection()
            ' The update path opens its own connection and ReadCommitted transaction, shared by
            ' the header update and the line update.
            Dim dbTrans As MySqlTransaction
            Dim dbCmd As New MySqlCommand
            Dim da As New MySqlDataAdapter
            Dim ds As New DataSet
            dbConn = clsBase.GetConnection(Session("dbName"))
            dbConn.Open()
            dbTrans = dbConn.BeginTransaction(IsolationLevel.ReadCommitted)
            With dbCmd
                .Connection = dbConn
                .Transaction = dbTrans
            End With
            '--------------end edit  -------------'
            Try
                ' sValEdit builds assignments such as "U_5 = @U0,U_7 = @U1,". They are placed
                ' directly before brcode in the SET clause, so the trailing comma separates them
                ' from the fixed assignments.
                Dim sValEdit As String = ""
                Dim dtUDF As New DataTable
                dtUDF = CustomFields(g_TableName)
                For Each row In dtUDF.Rows
                    ' The type handling mirrors the insert branch: text fields are bound as
                    ' trimmed strings, and numeric fields must pass IsNumeric before being bound
                    ' as Double.
                    If row("dataType") = "A" Then
                        Select Case row("validationType")
                            Case "N"
                                Dim UDF_Text = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If Trim(sValEdit) = "" Then
                                    sValEdit = "U_" & row("aliasID") & " = " & AddUDFParameter(dbCmd, Trim(UDF_Text.Text)) & ","
                                Else
                                    sValEdit = sValEdit & "U_" & row("aliasID") & " = " & AddUDFParameter(dbCmd, Trim(UDF_Text.Text)) & ","
                                End If

                            Case "V"
                                Dim UDF_Combo = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If Trim(sValEdit) = "" Then
                                    sValEdit = "U_" & row("aliasID") & " = " & AddUDFParameter(dbCmd, Trim(UDF_Combo.SelectedValue)) & ","
                                Else
                                    sValEdit = sValEdit & "U_" & row("aliasID") & " = " & AddUDFParameter(dbCmd, Trim(UDF_Combo.SelectedValue)) & ","
                                End If
                        End Select
                    ElseIf row("dataType") = "N" Then
                        Select Case row("validationType")
                            Case "N"
                                Dim UDF_Text = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If IsNumeric(UDF_Text.Text) = True Then
                                    If Trim(sValEdit) = "" Then
                                        sValEdit = "U_" & row("aliasID") & " = " & AddUDFParameter(dbCmd, CDbl(UDF_Text.Text)) & ","
                                    Else
                                        sValEdit = sValEdit & "U_" & row("aliasID") & " = " & AddUDFParameter(dbCmd, CDbl(UDF_Text.Text)) & ","
                                    End If
                                Else
                                    ' This exception is caught below, which rolls back the
                                    ' transaction before anything is committed and reports the
                                    ' field's descr.
                                    Throw New Exception("Please enter a valid numeric value for " & row("descr"))
                                End If
                            Case "V"
                                Dim UDF_Combo = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If IsNumeric(UDF_Combo.SelectedValue) = True Then
                                    If Trim(sValEdit) = "" Then
                                        sValEdit = "U_" & row("aliasID") & " = " & AddUDFParameter(dbCmd, CDbl(UDF_Combo.SelectedValue)) & ", "
                                    Else
                                        sValEdit = sValEdit & "U_" & row("aliasID") & " = " & AddUDFParameter(dbCmd, CDbl(UDF_Combo.SelectedValue)) & ", "
                                    End If
                                Else
                                    Throw New Exception("Please enter a valid numeric value for " & row("descr"))
                                End If
                        End Select
                    End If
                Next

                ' The header row is located by draftNo and its status is set back to 'Draft'.
                ' ExecuteNonQuery's row count is not checked, so a number with no matching row
                ' updates nothing and still reaches the success path.
                sSQL = "Update purchaseorderh Set " & sValEdit & "" &
                       "   brcode = @brcode, " &
                       "   status = 'Draft', " &
                       "   transDate = @transDate, " &
                       "   deliveryDate = @deliveryDate, " &
                       "   documentDate = @documentDate, " &
                       "   vendorcode = @vendorcode, " &
                       "   doctype = @doctype, " &
                       "   VendorRefNo = @vendorRefNo, " &
                       "   remarks = @remarks, " &
                       "   totalBeforeDiscount = @totalBeforeDiscount, " &
                       "   discount = @discount, " &
                       "   freight = @freight, " &
                       "   tax = @tax, " &
                       "   totalPaymentDue = @totalPaymentDue, " &
                       "   buyer = @buyer, " &
                       "   paymentTerms = @paymentTerms, " &
                       "   currencyCode = @currencyCode, " &
                       "   exchangerate = @exchangerate, " &
                       "   PurchaseRequisition = @PurchaseRequisition, " &
                       "   PurchaseOrderReference = @PurchaseOrderReference, " &
                       "   dtLastModified  = now(), " &
                       "   lastModifiedByUser = @lastModifiedByUser " &
                       " where draftNo = @draftNo "

                ' Parameters bind by name, so the order of these calls need not follow the SET
                ' clause; the @U parameters added by AddUDFParameter are already in the
                ' collection.
                dbCmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                dbCmd.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                dbCmd.Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                dbCmd.Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                dbCmd.Parameters.AddWithValue("@vendorcode", Trim(txtVendorCode.Text))
                dbCmd.Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                dbCmd.Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                dbCmd.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                dbCmd.Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalPaymentDue.Text))
                dbCmd.Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                dbCmd.Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                dbCmd.Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                dbCmd.Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                dbCmd.Parameters.AddWithValue("@buyer", txtBuyer.Text)
                dbCmd.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                dbCmd.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                ' No numeric fallback is applied to the exchange rate on this path, so a
                ' non-numeric value makes CDbl throw and the save ends in the Catch with a Not
                ' Saved message.
                dbCmd.Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                dbCmd.Parameters.AddWithValue("@PurchaseRequisition", txtPurchaseRequisition.Text)
                dbCmd.Parameters.AddWithValue("@PurchaseOrderReference", txtPurchaseOrderReference.Text)
                dbCmd.Parameters.AddWithValue("@lastModifiedByUser", Session("usercd"))
                dbCmd.Parameters.AddWithValue("@draftNo", Trim(txtTransNo.Text))

                dbCmd.CommandText = sSQL
                dbCmd.CommandType = CommandType.Text
                dbCmd.ExecuteNonQuery()


                ' The same line stamping as in the insert branch. Here the values are written into
                ' the SQL text: the number is passed through MySqlHelper.EscapeString and the
                ' session branch and user codes are inserted as they are.
                sSQL = "Update purchaseorderl set " &
                           "   transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " &
                           "   openqty=qty, " &
                           "   lnstatus='POSTED' where transno='' " &
                           "       and lnstatus='' " &
                           "       and brcode='" & Session("brcode") & "'" &
                           "       and usercd='" & Session("usercd") & "'"

                dbCmd.CommandText = sSQL
                dbCmd.CommandType = CommandType.Text
                dbCmd.ExecuteNonQuery()

                ' Header and line changes commit together only after both statements have run
                ' without error.
                dbTrans.Commit()
                da.Dispose()
                dbCmd.Dispose()
                dbConn.Close()

                ' The form is returned to its read-only Draft state, as after a new save.
                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False

                InitializeSession()
                Session("stat") = "Draft"
                ViewData()

                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False

                ' Printing stays enabled only for the Draft, Closed and Open statuses.
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If

                btnClose.Visible = False
                btnCopyFrom.Enabled = False

                Dim btnAddNew As Button
                ' FindControl returns Nothing when ActionPanel has no btnAddNew, and the check
                ' skips the visibility change in that case.
                btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                If Not IsNothing(btnAddNew) Then
                    btnAddNew.Visible = True
                End If

                ' The edit button returns only when the approval status is empty or For Edit.
                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                    btnEdit.Visible = True
                Else
                    btnEdit.Visible = False
                End If
                lnkSearchCustomer.Style("display") = "none"
                PopulateItems(Nothing)
                ShowPopupMessage("Record Successfully Updated!", "Updated!")
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
                ' Leaving edit mode happens only on a successful update; the Catch leaves
                ' Session("EditMode") unchanged.
                Session("EditMode") = "False"


            Catch ex As Exception
                ' Rolling back discards the header update and any line stamping from this attempt.
                ' The transaction number stays in the text box, so the user can retry the same
                ' draft.
                dbTrans.Rollback()
                da.Dispose()
                dbCmd.Dispose()
                dbConn.Close()
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try

        End If
    End Sub

    Private Function AddUDFParameter(ByVal cmd As MySqlCommand, ByVal value As Object) As String
        Dim sName As String = "@U" & cmd.Parameters.Count
        cmd.Parameters.AddWithValue(sName, value)
        Return sName
    End Function



End Class
