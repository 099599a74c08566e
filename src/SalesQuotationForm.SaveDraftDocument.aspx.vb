' Saves the sales quotation on the page as a draft header in salesquotationh, either inserting a
' new draft or updating the one whose number is already in txtTransNo. Custom fields are read from
' the definitions returned by CustomFields and the matching txtU_ or cboU_ controls in pnlUDF,
' then spliced into the SQL text as extra columns or assignments. All database writes of one save
' share a single connection and a ReadCommitted transaction, which is committed before the page is
' switched to read-only view mode. Any exception, including validation failures raised on purpose,
' rolls back and is reported in a popup.
Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Web
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.Data
Imports System.Web.Services

Partial Class SalesQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' A blank txtTransNo selects the insert path with a freshly generated draft number; any other
    ''' value selects the update path, which rewrites the header stored under that draft number.
    ''' </summary>
    Sub SaveDraftDocument()
        ' goDB supplies both the lookup query used for the duplicate check and the MySQL
        ' connection used for the writes.
        Dim goDB As New BasePage()
        Dim gsSQL As String = ""
        Dim rsUser As New DataTable
        ' Loop flag for the number check: it stays True while generated draft numbers collide with
        ' stored ones, and the save runs only once a free number is found.
        Dim iTry As Boolean = True
        If VB.Trim(txtTransNo.Text) = "" Then
            txtTransNo.Text = GenerateNewDraftNo()
            While (iTry = True)
                ' This lookup runs through GetSQLQuery before any transaction is opened, so it is
                ' not part of the save's transaction.
                gsSQL = "Select * From salesquotationh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                rsUser = goDB.GetSQLQuery(gsSQL, Session("dbName"))

                ' A hit means the number is taken; a new one is generated and the loop checks
                ' again. A miss clears the flag, so the loop ends after this single save attempt,
                ' whether it succeeds or fails.
                If rsUser.Rows.Count > 0 Then
                    iTry = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    iTry = False
                    Dim mySqlConn As New MySqlConnection
                    Dim mySqlCmd As New MySqlCommand
                    Dim myAdapter As New MySqlDataAdapter
                    Dim mySqlTrans As MySqlTransaction
                    Dim dsMaster As New DataSet

                    mySqlConn = goDB.GetConnection(Session("dbName"))
                    mySqlConn.Open()
                    ' One transaction spans the header insert and the line update below, so both
                    ' become visible together on commit.
                    mySqlTrans = mySqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
                    With mySqlCmd
                        .Connection = mySqlConn
                        .Transaction = mySqlTrans
                    End With
                    Try
                        ' A non-numeric exchange rate is replaced by 1 before it is bound, so CDbl
                        ' at the parameter step cannot fail on it in this branch.
                        If Not IsNumeric(txtExchangeRate.Text) Then txtExchangeRate.Text = "1"
                        Dim Columns As String = ""
                        Dim Values As String = ""
                        Dim TableUDF As New DataTable
                        ' Each definition row supplies dataType, validationType, aliasID and
                        ' descr, and aliasID also names the form control, e.g. aliasID X maps to
                        ' txtU_X or cboU_X.
                        TableUDF = CustomFields(g_TableName)
                        ' A custom-field row adds its U_<aliasID> column after the branches
                        ' below, only when they added the matching entry to Values. The INSERT
                        ' pairs the two lists by position, so their order and count must agree.
                        ' For example, a text field X and an empty date field Y give Columns
                        ' "U_X,U_Y," and Values "@U_X, null,".
                        For Each row In TableUDF.Rows
                            ' Snapshot of the placeholder list, compared after the branches to
                            ' tell whether this row added anything.
                            Dim ValuesBefore As String = Values

                            ' Text-typed fields are bound as trimmed strings without any format
                            ' check, read from a text box for validation type N or from a
                            ' dropdown's selected value for V.
                            If row("dataType") = "A" Then
                                Select Case row("validationType")
                                    Case "N"
                                        Dim txtField As TextBox = pnlUDF.FindControl("txtU_" & row("aliasID"))
                                        If Trim(Values) = "" Then
                                            Values = "@U_" & row("aliasID") & ","
                                        Else
                                            Values = Values & "@U_" & row("aliasID") & ","
                                        End If
                                        mySqlCmd.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(txtField.Text))
                                    Case "V"
                                        Dim cboField As DropDownList = pnlUDF.FindControl("cboU_" & row("aliasID"))
                                        If Trim(Values) = "" Then
                                            Values = "@U_" & row("aliasID") & ","
                                        Else
                                            Values = Values & "@U_" & row("aliasID") & ","
                                        End If
                                        mySqlCmd.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(cboField.SelectedValue))
                                End Select
                            ElseIf row("dataType") = "N" Then
                                ' Numeric fields must pass IsNumeric and are bound as Double, so
                                ' "12.5" is stored as 12.5. Any other input throws, which rolls
                                ' back the transaction and shows the field's description with
                                ' single quotes removed.
                                Select Case row("validationType")
                                    Case "N"
                                        Dim txtField As TextBox = pnlUDF.FindControl("txtU_" & row("aliasID"))
                                        If IsNumeric(txtField.Text) Then
                                            If Trim(Values) = "" Then
                                                Values = "@U_" & row("aliasID") & ","
                                            Else
                                                Values = Values & "@U_" & row("aliasID") & ","
                                            End If
                                            mySqlCmd.Parameters.AddWithValue("@U_" & row("aliasID"), CDbl(txtField.Text))
                                        Else
                                            Throw New Exception("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""))
                                        End If
                                    Case "V"
                                        Dim cboField As DropDownList = pnlUDF.FindControl("cboU_" & row("aliasID"))
                                        If IsNumeric(cboField.SelectedValue) Then
                                            If Trim(Values) = "" Then
                                                Values = "@U_" & row("aliasID") & ", "
                                            Else
                                                Values = Values & "@U_" & row("aliasID") & ", "
                                            End If
                                            mySqlCmd.Parameters.AddWithValue("@U_" & row("aliasID"), CDbl(cboField.SelectedValue))
                                        Else
                                            Throw New Exception("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""))
                                        End If
                                End Select
                            ElseIf row("dataType") = "D" Then
                                ' A blank date is written as a SQL null literal with no parameter
                                ' added; otherwise the trimmed text is bound unchanged, without
                                ' the yyyy-MM-dd formatting applied to the header dates.
                                Dim txtField As TextBox = pnlUDF.FindControl("txtU_" & row("aliasID"))
                                If txtField.Text.Trim = "" Then
                                    Values = Values & " null,"
                                Else
                                    Values = Values & "@U_" & row("aliasID") & ","
                                    mySqlCmd.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(txtField.Text))
                                End If
                            End If
                            ' Any change to Values marks the row as contributing. That includes
                            ' the literal null from the date branch, so a blank date still gets
                            ' its column, while rows with an unmatched type or validation type add
                            ' neither column nor value.
                            If Values <> ValuesBefore Then
                                If Trim(Columns) = "" Then
                                    Columns = "U_" & row("aliasID") & ","
                                Else
                                    Columns = Columns & "U_" & row("aliasID") & ","
                                End If
                            End If
                        Next
                        ' Both spliced lists end with a comma and are placed right after tax, so
                        ' totalPaymentDue follows directly in each list. The transno is inserted
                        ' as an empty string and status as the literal Draft; dtAdded comes from
                        ' the database server's now().
                        gsSQL = "Insert Into salesquotationh
(
    transno, 
    draftNo, 
    brcode, 
    status, 
    transDate, 
    deliveryDate, 
    documentDate, 
    customercode, 
    doctype, 
    customerRefNo, 
    remarks, 
    totalBeforeDiscount, 
    discount, 
    freight, 
    tax, " & Columns & "
    totalPaymentDue, 
    salesPerson, 
    paymentTerms, 
    currencyCode, 
    exchangerate, 
    dtAdded, 
    addedByuser, 
    shipToAddress, 
    billToAddress, 
    childBP 
 ) 
Values ( 
 '', 
 @draftNo, 
 @brcode, 
 'Draft', 
 @transDate, 
 @deliveryDate, 
 @documentDate, 
 @customercode, 
 @doctype, 
 @customerRefNo, 
 @remarks, 
 @totalBeforeDiscount, 
 @discount, 
 @freight, 
 @tax, " & Values & "
 @totalPaymentDue, 
 @salesPerson, 
 @paymentTerms, 
 @currencyCode, 
 @exchangerate, 
  now(), 
 @addedByuser, 
 @shipToAddress, 
 @billToAddress, 
 @childBP 
 ) "
                        ' The header parameters are added after the custom-field ones on the same
                        ' command; every name here must match a placeholder in the INSERT text.
                        With mySqlCmd.Parameters
                            .AddWithValue("@draftNo", Trim(txtTransNo.Text))
                            .AddWithValue("@brcode", Session("brcode"))
                            ' CDate parses the text box in the server's culture and Format turns
                            ' it into yyyy-MM-dd text; an unparsable date throws and ends in the
                            ' rollback path.
                            .AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                            .AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                            .AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                            .AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                            .AddWithValue("@doctype", cboDocType.SelectedValue)
                            .AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                            .AddWithValue("@remarks", Trim(txtRemarks.Text))
                            ' CDbl throws on blank or non-numeric totals, which likewise aborts
                            ' and rolls back the save.
                            .AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                            .AddWithValue("@discount", CDbl(txtDiscount.Text))
                            .AddWithValue("@freight", CDbl(txtFreight.Text))
                            .AddWithValue("@tax", CDbl(txtTax.Text))
                            .AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                            .AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                            .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                            .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                            .AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                            .AddWithValue("@addedByuser", Session("usercd"))
                            .AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                            .AddWithValue("@billToAddress", cboBillTo.SelectedValue)
                            .AddWithValue("@childBP", cboChildBP.SelectedValue)
                        End With
                        mySqlCmd.CommandText = gsSQL
                        mySqlCmd.CommandType = CommandType.Text
                        mySqlCmd.ExecuteNonQuery()

                        ' Links this user's pending lines in this branch, those still carrying an
                        ' empty transno, to the new draft number, setting open quantity to the
                        ' full quantity and the line status to POSTED.
                        gsSQL = "Update salesquotationl set   
transno=@transno, 
   openqty=qty,
   lnstatus='POSTED'
where transno=''  
     and brcode=@brcode
     and usercd=@usercd    "

                        ' Clearing first drops the header and custom-field parameters, so the
                        ' reused command holds only the three values this statement uses.
                        mySqlCmd.Parameters.Clear()
                        mySqlCmd.Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                        mySqlCmd.Parameters.AddWithValue("@brcode", Session("brcode"))
                        mySqlCmd.Parameters.AddWithValue("@usercd", Session("usercd"))
                        mySqlCmd.CommandText = gsSQL
                        mySqlCmd.CommandType = CommandType.Text
                        mySqlCmd.ExecuteNonQuery()
                        ' The commit makes the header insert and the line linking permanent
                        ' together.
                        mySqlTrans.Commit()
                        ' The connection is closed before the page updates, so an exception from
                        ' the steps below skips the rollback in the catch and leaves the committed
                        ' draft in place.
                        myAdapter.Dispose()
                        mySqlCmd.Dispose()
                        mySqlConn.Close()

                        ' Locks the entry fields, the number and the transaction date so the saved
                        ' draft is shown read-only.
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Draft"
                        InitializeSession()

                        ViewData()
                        GetPrintLayout()
                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False
                        ' lblStatus was just set to Draft, so the first test holds here and
                        ' printing is enabled.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        btnCopyFrom.Enabled = False
                        btnClose.Visible = False
                        ' FindControl returns Nothing when ActionPanel holds no such button, hence
                        ' the check before use.
                        Dim btnAddNew As Button = ActionPanel.FindControl("btnAddNew") 'AddNew
                        If Not IsNothing(btnAddNew) Then
                            btnAddNew.Visible = True
                        End If

                        ' Editing is offered only when there is no approval status or it is For
                        ' Edit; any other status hides the Edit button.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If
                        ' Hides the customer search link through its CSS display style instead of
                        ' removing it from the page.
                        lnkSearchCustomer.Style("display") = "none"
                        PopulateItems(Nothing)
                        Me.ShowPopupMessage("Record Successfully Saved!", "Saved!")

                        ' Turns off editing of the item grid and its apply and edit buttons, to
                        ' match the read-only header.
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False

                    Catch ex As Exception
                        ' Rolling back undoes both the header insert and the line linking. Once
                        ' committed, the connection is closed and the saved draft keeps its number.
                        ' Single quotes are removed from the error text before it is shown.
                        If mySqlConn.State = ConnectionState.Open Then
                            mySqlTrans.Rollback()
                            txtTransNo.Text = ""
                        End If
                        myAdapter.Dispose()
                        mySqlCmd.Dispose()
                        mySqlConn.Close()
                        Me.ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            End While
        Else
            ' Existing draft: the same connection and transaction setup as above, but only the
            ' header is updated, and the line table is not touched.
            Dim mySqlConn As New MySqlConnection
            Dim mySqlCmd As New MySqlCommand
            Dim myAdapter As New MySqlDataAdapter
            Dim mySqlTrans As MySqlTransaction
            Dim dsMaster As New DataSet

            mySqlConn = goDB.GetConnection(Session("dbName"))
            mySqlConn.Open()
            mySqlTrans = mySqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
            With mySqlCmd
                .Connection = mySqlConn
                .Transaction = mySqlTrans
            End With
            Try
                Dim Values As String = ""
                Dim TableUDF As New DataTable
                ' Each custom field becomes a complete assignment, so no separate column list is
                ' needed. A text field X and a blank date Y give "U_X = @U_X,U_Y = null,".
                TableUDF = CustomFields(g_TableName)
                For Each row In TableUDF.Rows

                    ' Text-typed fields are bound as trimmed strings with no validation, as in the
                    ' insert branch.
                    If row("dataType") = "A" Then
                        Select Case row("validationType")
                            Case "N"
                                Dim txtField As TextBox = pnlUDF.FindControl("txtU_" & row("aliasID"))
                                If Trim(Values) = "" Then
                                    Values = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                Else
                                    Values = Values & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                End If
                                mySqlCmd.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(txtField.Text))
                            Case "V"
                                Dim cboField As DropDownList = pnlUDF.FindControl("cboU_" & row("aliasID"))
                                If Trim(Values) = "" Then
                                    Values = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                Else
                                    Values = Values & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                End If
                                mySqlCmd.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(cboField.SelectedValue))
                        End Select
                    ElseIf row("dataType") = "N" Then
                        ' Numeric fields must pass IsNumeric and are bound as Double; other input
                        ' throws with the field's description and the update is rolled back.
                        Select Case row("validationType")
                            Case "N"
                                Dim txtField As TextBox = pnlUDF.FindControl("txtU_" & row("aliasID"))
                                If IsNumeric(txtField.Text) Then
                                    If Trim(Values) = "" Then
                                        Values = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                    Else
                                        Values = Values & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                    End If
                                    mySqlCmd.Parameters.AddWithValue("@U_" & row("aliasID"), CDbl(txtField.Text))
                                Else
                                    Throw New Exception("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""))
                                End If
                            Case "V"
                                Dim cboField As DropDownList = pnlUDF.FindControl("cboU_" & row("aliasID"))
                                If IsNumeric(cboField.SelectedValue) Then
                                    If Trim(Values) = "" Then
                                        Values = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ", "
                                    Else
                                        Values = Values & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ", "
                                    End If
                                    mySqlCmd.Parameters.AddWithValue("@U_" & row("aliasID"), CDbl(cboField.SelectedValue))
                                Else
                                    Throw New Exception("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""))
                                End If
                        End Select
                    ElseIf row("dataType") = "D" Then
                        ' A blank date sets the column to null without a parameter; otherwise the
                        ' trimmed text is bound as typed.
                        Dim txtField As TextBox = pnlUDF.FindControl("txtU_" & row("aliasID"))
                        If txtField.Text.Trim = "" Then
                            Values = Values & "U_" & row("aliasID") & " = null,"
                        Else
                            Values = Values & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                            mySqlCmd.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(txtField.Text))
                        End If
                    End If
                Next

                ' The spliced assignments sit between freight and tax and each ends with a comma,
                ' so the SET list stays well formed. status is written back as Draft and
                ' dtLastModified takes the server's now().
                gsSQL = "Update salesquotationh Set  
  brcode = @brcode, 
   status = 'Draft', 
   transDate = @transDate, 
   deliveryDate = @deliveryDate, 
   documentDate = @documentDate, 
   customercode = @customercode, 
   doctype = @doctype, 
   customerRefNo = @customerRefNo, 
   remarks = @remarks, 
   totalBeforeDiscount = @totalBeforeDiscount, 
   discount = @discount, 
   freight = @freight, " & Values & " 
   tax = @tax, 
   totalPaymentDue = @totalPaymentDue, 
   salesPerson = @salesPerson, 
   paymentTerms = @paymentTerms, 
   currencyCode = @currencyCode, 
   exchangerate = @exchangerate, 
   dtLastModified  = now(), 
   lastModifiedByUser = @lastModifiedByUser, 
   shipToAddress = @shipToAddress, 
   billToAddress = @billToAddress, 
   childBP = @childBP 
 where draftNo = @draftNo "
                With mySqlCmd.Parameters
                    .AddWithValue("@brcode", Session("brcode"))
                    ' Dates are parsed and reformatted to yyyy-MM-dd as in the insert; unparsable
                    ' dates or non-numeric totals throw and roll back.
                    .AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                    .AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                    .AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                    .AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                    .AddWithValue("@doctype", cboDocType.SelectedValue)
                    .AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                    .AddWithValue("@remarks", Trim(txtRemarks.Text))
                    .AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                    .AddWithValue("@discount", CDbl(txtDiscount.Text))
                    .AddWithValue("@freight", CDbl(txtFreight.Text))
                    .AddWithValue("@tax", CDbl(txtTax.Text))
                    .AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                    .AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                    .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                    .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                    ' In this branch the exchange rate has no default of 1, so a non-numeric value
                    ' makes CDbl throw and the update is rolled back.
                    .AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                    .AddWithValue("@lastModifiedByUser", Session("usercd"))
                    .AddWithValue("@shipToAddress", cboShipTo.SelectedValue)
                    .AddWithValue("@billToAddress", cboBillTo.SelectedValue)
                    .AddWithValue("@childBP", cboChildBP.SelectedValue)
                    ' Bound last but used only in the WHERE clause: the draft number in txtTransNo
                    ' selects the header row to overwrite.
                    .AddWithValue("@draftNo", Trim(txtTransNo.Text))
                End With
                mySqlCmd.CommandText = gsSQL
                mySqlCmd.CommandType = CommandType.Text
                ' The affected-row count is not read, so the success path below follows any
                ' statement that runs without an error.
                mySqlCmd.ExecuteNonQuery()
                mySqlTrans.Commit()
                ' The connection is closed before the page updates, so later exceptions reach the
                ' catch with nothing left to roll back.
                myAdapter.Dispose()
                mySqlCmd.Dispose()
                mySqlConn.Close()
                ' Switches the page to read-only view mode with the same field locking and button
                ' layout as after a new draft is saved.
                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False
                InitializeSession()
                lblStatus.Text = "Draft"
                ViewData()
                GetPrintLayout()
                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnClose.Visible = False
                btnCopyFrom.Enabled = False
                Dim btnAddNew As Button = ActionPanel.FindControl("btnAddNew") 'AddNew
                If Not IsNothing(btnAddNew) Then
                    btnAddNew.Visible = True
                End If

                ' Edit stays available only for a blank or For Edit approval status, matching the
                ' insert branch.
                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                    btnEdit.Visible = True
                Else
                    btnEdit.Visible = False
                End If
                lnkSearchCustomer.Style("display") = "none"
                PopulateItems(Nothing)
                Me.ShowPopupMessage("Record Successfully Updated!", "Updated!")
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False

            Catch ex As Exception
                ' Rolling back leaves the stored draft as it was before this save. Once
                ' committed, the connection is closed and there is nothing to roll back.
                If mySqlConn.State = ConnectionState.Open Then mySqlTrans.Rollback()
                ' Disposal and closing also run on the failure path, so the connection is released
                ' whether or not the update succeeded.
                myAdapter.Dispose()
                mySqlCmd.Dispose()
                mySqlConn.Close()
                ' The popup prefixes the message with Error: and uses the title Not Saved!, for
                ' validation failures and database errors alike.
                Me.ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If
    End Sub
End Class
