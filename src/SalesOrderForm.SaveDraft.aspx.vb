' Saves the sales order header on the form as a draft row in salesorderh, and takes one of two
' paths depending on whether txtTransNo is empty. With no number, it generates a draft number and
' re-queries until that number is not yet in salesorderh. It then inserts the header and, in the
' same transaction, stamps this branch's and user's unnumbered salesorderl lines with the number.
' With a number, it updates the existing header row matched by draftNo. In both paths,
' user-defined fields from CustomFields are read from controls in pnlUDF, spliced into the SQL
' text, and their parameters are added to the same command; after a commit the form is locked and
' reloaded, while on failure the transaction is rolled back and the error is shown in a popup.
Imports System.Web.Script.Serialization
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Color

Partial Class SalesOrderForm
    Inherits System.Web.UI.Page

    Public Sub SaveDraftDocument()
        ' cls supplies both the lookup query and the connection, and each is keyed by the database
        ' name held in Session("dbName").
        Dim cls As New BasePage
        Dim DMS_sql As String = ""
        Dim DMS_dt As New DataTable
        ' isExisting starts True so the loop runs at least once. It turns False only when a free
        ' draft number is found, and the insert happens in that same pass, so the loop ends after
        ' one insert attempt whether that attempt commits or fails.
        Dim isExisting As Boolean = True

        ' An empty transaction number means the form holds a document that has never been saved. A
        ' filled one means a draft already stored, which the Else branch updates in place by
        ' draftNo.
        If Trim(txtTransNo.Text) = "" Then
            '====================================
            txtTransNo.Text = GenerateNewDraftNo()
            While isExisting = True

                ' Checks the generated number against existing drafts. Any returned row means the
                ' number is taken, and a fresh number is generated for the next pass.
                DMS_sql = "Select * From salesorderh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                DMS_dt = cls.GetSQLQuery(DMS_sql, Session("dbName"))

                If DMS_dt.Rows.Count > 0 Then
                    isExisting = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    isExisting = False
                    '============================================================
                    Dim DMS_conn As New MySqlConnection
                    Dim DMS_cmd As New MySqlCommand
                    Dim DMS_trans As MySqlTransaction
                    Dim DMS_da As New MySqlDataAdapter
                    Dim DMS_ds As New DataSet

                    'Create connection + new transaction


                    DMS_conn = cls.GetConnection(Session("dbName"))
                    ' The connection is opened and the transaction begun before any UDF parameter
                    ' is added. The command is bound to both, so the header insert and the line
                    ' update below commit or roll back as one unit.
                    DMS_conn.Open()

                    DMS_trans = DMS_conn.BeginTransaction(IsolationLevel.ReadCommitted)

                    With DMS_cmd
                        .Connection = DMS_conn
                        .Transaction = DMS_trans
                    End With
                    Try
                        ' A non-numeric exchange rate is replaced with "1" before CDbl turns it
                        ' into SQL text. For example, an empty box or "abc" saves a rate of 1
                        ' instead of throwing inside the Try.
                        If IsNumeric(txtExchangeRate.Text) = False Then
                            txtExchangeRate.Text = "1"
                        End If
                        Dim udfField As String = ""
                        Dim udfValues As String = ""
                        Dim dtUdfs As New DataTable
                        ' Each row describes one user-defined field. dataType selects text (A),
                        ' numeric (N) or date (D) handling, and validationType selects either a
                        ' TextBox named "txtU_" plus aliasID or a DropDownList named "cboU_" plus
                        ' aliasID inside pnlUDF.
                        dtUdfs = CustomFields(g_TableName)

                        ' A UDF row appends its column name ("U_" & aliasID & ",") only when it
                        ' added a value to udfValues, so the column and value lists line up in
                        ' the same order. Both lists end with a comma because they are spliced
                        ' in just before totalPaymentDue.
                        For Each dr In dtUdfs.Rows
                            ' This snapshot is compared at the end of the iteration to tell
                            ' whether the field contributed anything to the value list.
                            Dim udfValuesBefore As String = udfValues

                            ' validate data if numeric and text based on defined UDF
                            If dr("dataType") = "A" Then
                                Select Case dr("validationType")
                                    Case "N"
                                        ' Text fields are always sent as named parameters, so
                                        ' their content reaches the server as a value rather than
                                        ' as part of the statement text.
                                        Dim txtU As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)


                                        If Trim(udfValues) = "" Then
                                            udfValues = "@U_" & dr("aliasID") & ","
                                        Else
                                            udfValues = udfValues & "@U_" & dr("aliasID") & ","
                                        End If
                                        DMS_cmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(txtU.Text))

                                    Case "V"
                                        Dim cboU As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                        If Trim(udfValues) = "" Then
                                            udfValues = "@U_" & dr("aliasID") & ","
                                        Else
                                            udfValues = udfValues & "@U_" & dr("aliasID") & ","
                                        End If
                                        DMS_cmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(cboU.SelectedValue))
                                End Select
                            ElseIf dr("dataType") = "N" Then
                                Select Case dr("validationType")
                                    Case "N"
                                        Dim txtU As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)

                                        ' Numeric fields become quoted literals after CDbl. When
                                        ' the entry is not numeric, a popup is shown and nothing
                                        ' is appended, so the column is also left out of the
                                        ' column list.
                                        If Not IsNumeric(txtU.Text) Then
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                        Else
                                            If Trim(udfValues) = "" Then
                                                udfValues = "'" & CDbl(txtU.Text) & "',"
                                            Else
                                                udfValues = udfValues & "'" & CDbl(txtU.Text) & "',"
                                            End If
                                        End If
                                    Case "V"
                                        Dim cboU As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                                        If Not IsNumeric(cboU.SelectedValue) Then
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                                        Else
                                            If Trim(udfValues) = "" Then
                                                ' This branch ends in ", " rather than ",". Both
                                                ' forms end in a comma, so the splice before
                                                ' totalPaymentDue still yields valid separators.
                                                udfValues = "'" & CDbl(cboU.SelectedValue) & "', "
                                            Else
                                                udfValues = udfValues & "'" & CDbl(cboU.SelectedValue) & "', "
                                            End If
                                        End If
                                End Select
                            ElseIf dr("dataType") = "D" Then
                                Dim txtU As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                                ' An empty date box writes the SQL keyword null. That still
                                ' changes udfValues, so the column name is still listed; a filled
                                ' box is sent as a parameter instead.
                                If txtU.Text.Trim = "" Then
                                    udfValues = udfValues & " null,"
                                Else
                                    udfValues = udfValues & "@U_" & dr("aliasID") & ","
                                    DMS_cmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(txtU.Text))
                                End If
                            End If
                            ' Worked example: aliasID 1 (A/N, text "x") and aliasID 2 (D, blank)
                            ' give udfField "U_1,U_2," and udfValues "@U_1, null,". The insert
                            ' then reads "tax, U_1,U_2, totalPaymentDue" against "'<tax>', @U_1,
                            ' null, '<total>'".
                            If udfValues <> udfValuesBefore Then
                                If Trim(udfField) = "" Then
                                    udfField = "U_" & dr("aliasID") & ","
                                Else
                                    udfField = udfField & "U_" & dr("aliasID") & ","
                                End If
                            End If
                        Next
                        '====================================
                        DMS_sql = "Insert Into salesorderh ( " & _
                                    "transno, " & _
                                    " draftNo, " & _
                                    " brcode, " & _
                                    " status, " & _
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
                                    udfField & _
                                    " totalPaymentDue, " & _
                                    " salesPerson, " & _
                                    " paymentTerms, " & _
                                    " currencyCode, " & _
                                    " exchangerate, " & _
                                    " dtAdded, " & _
                                    " addedByuser, " & _
                                    " shipToAddress, " & _
                                    " billToAddress, " & _
                                    " discountPercentage, " & _
                                    " childBP " & _
                                    " ) Values ( " & _
                                        " '', " & _
                                        " @draftNo, " & _
                                        " @brcode, " & _
                                        " 'Draft', " & _
                                        " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                        " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                        " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                        " @customercode, " & _
                                        " @doctype, " & _
                                        " @customerRefNo, " & _
                                        " @remarks, " & _
                                        " '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                                        " '" & CDbl(txtDiscount.Text) & "', " & _
                                        " '" & CDbl(txtFreight.Text) & "', " & _
                                        " '" & CDbl(txtTax.Text) & "', " & _
                                        udfValues & _
                                        " '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                                        " @salesPerson, " & _
                                        " @paymentTerms, " & _
                                        " @currencyCode, " & _
                                        " '" & CDbl(txtExchangeRate.Text) & "', " & _
                                        " now(), " & _
                                        " @usercd, " & _
                                        " @shipTo, " & _
                                        " @billTo, " & _
                                        " " & CDbl(txtDiscountPercentage.Text) & ", " & _
                                        " @childBP " & _
                                        " ) "

                        ' The insert above writes an empty string to transno and 'Draft' to
                        ' status; the generated number goes only into draftNo. The three dates are
                        ' parsed with CDate and rewritten as year-month-day text, and the amounts
                        ' pass through CDbl, so unparseable input throws and ends in the Catch.
                        ' The UDF parameters were already added to this same collection during the
                        ' loop.
                        With DMS_cmd.Parameters
                            ' This is the number that the loop settled on as unused in
                            ' salesorderh.
                            .AddWithValue("@draftNo", Trim(txtTransNo.Text))
                            ' Appending "" turns a missing session value into an empty string
                            ' instead of passing Nothing as the parameter value.
                            .AddWithValue("@brcode", Session("brcode") & "")
                            .AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                            .AddWithValue("@doctype", cboDocType.SelectedValue)
                            .AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                            .AddWithValue("@remarks", Trim(txtRemarks.Text))
                            .AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                            .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                            .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                            .AddWithValue("@usercd", Session("usercd") & "")
                            .AddWithValue("@shipTo", cboShipTo.SelectedValue)
                            .AddWithValue("@billTo", cboBillTo.SelectedValue)
                            .AddWithValue("@childBP", cboChildBP.SelectedValue)
                        End With

                        DMS_cmd.CommandText = DMS_sql
                        DMS_cmd.CommandType = CommandType.Text
                        ' Writes the header first, so the line update that follows can claim lines
                        ' under the same draft number within the open transaction.
                        DMS_cmd.ExecuteNonQuery()

                        ' The same command is reused with every parameter still attached, and this
                        ' statement uses only @draftNo, @brcode and @usercd. Lines that were saved
                        ' with an empty transno by this branch and user are assigned to the new
                        ' draft, their open quantity is reset to the full quantity, and their
                        ' status is set to 'POSTED'.
                        DMS_sql = "Update salesorderl set " & _
                                        "   transno=@draftNo, " & _
                                        "   openqty=qty, " & _
                                        "   lnstatus='POSTED' where transno=''  " & _
                                        "      and brcode=@brcode" & _
                                        "       and usercd=@usercd"

                        DMS_cmd.CommandText = DMS_sql
                        DMS_cmd.CommandType = CommandType.Text
                        DMS_cmd.ExecuteNonQuery()

                        ' Committing only after both statements means a failure in the line update
                        ' also undoes the header insert.
                        DMS_trans.Commit()

                        DMS_da.Dispose()
                        DMS_cmd.Dispose()
                        DMS_conn.Close()

                        ' From here on the form switches to view mode: fields are locked, the
                        ' number and date are fixed, and the status label reads Draft.
                        EnableFields(False)

                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Draft"
                        ' This refresh sequence runs only on the success path. The Catch skips it
                        ' entirely, so a failed save leaves the form editable with the user's
                        ' input.
                        InitializeSession()
                        ViewData()
                        GetPrintLayout()

                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False
                        ' lblStatus was set to "Draft" just above, so this test passes here and
                        ' the print button ends up enabled.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        btnCopyFrom.Enabled = False
                        btnClose.Visible = False
                        ' btnAddNew is looked up by ID inside ActionPanel and may not be present,
                        ' which is why it is checked for Nothing before use.
                        Dim btn As Button = CType(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(btn) Then btn.Visible = True

                        ' Edit is offered only when there is no approval status or when the status
                        ' is "For Edit".
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If

                        lnkSearchCustomer.Style("display") = "none"  'hide search customer

                        PopulateItems(Nothing)

                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        ' Line-grid editing is switched off together with its apply and edit
                        ' buttons, which matches the locked header.
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False
                    Catch ex As Exception
                        ' After a rollback, txtTransNo is cleared so that a later call takes the
                        ' insert branch again.
                        DMS_trans.Rollback()
                        txtTransNo.Text = ""
                        DMS_da.Dispose()
                        DMS_cmd.Dispose()
                        DMS_conn.Close()


                        ' Single quotes are removed from the exception text before it is placed in
                        ' the popup.
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If

            End While


        Else
            '====================================
            Dim DMS_conn As New MySqlConnection
            Dim DMS_cmd As New MySqlCommand
            Dim DMS_trans As MySqlTransaction
            Dim DMS_da As New MySqlDataAdapter
            Dim DMS_ds As New DataSet

            'Create connection + new transaction


            DMS_conn = cls.GetConnection(Session("dbName"))
            ' The setup matches the insert path. There is no duplicate-number loop here because
            ' the draft already exists and is found by draftNo.
            DMS_conn.Open()

            ' The transaction covers only the single header update below, so it either applies
            ' fully or not at all.
            DMS_trans = DMS_conn.BeginTransaction(IsolationLevel.ReadCommitted)

            With DMS_cmd
                .Connection = DMS_conn
                .Transaction = DMS_trans
            End With
            ' Here udfValues holds "column = value," pairs instead of a bare value list, because
            ' they are spliced into the SET clause just before totalPaymentDue. No separate column
            ' list is needed.
            Dim udfValues As String = ""
            Dim dtUdfs As New DataTable
            dtUdfs = CustomFields(g_TableName)

            ' Worked example: aliasID 1 (A/N, text) and aliasID 3 (N/V, selected "5") give "U_1 =
            ' @U_1,U_3 = '5', ". The SET clause then reads "tax = '<tax>', U_1 = @U_1,U_3 = '5',
            ' totalPaymentDue = ...".
            For Each dr In dtUdfs.Rows

                ' validate data if numeric and text based on defined UDF
                If dr("dataType") = "A" Then
                    Select Case dr("validationType")
                        Case "N"
                            Dim txtU As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)

                            If Trim(udfValues) = "" Then
                                udfValues = "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                            Else
                                udfValues = udfValues & "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                            End If
                            DMS_cmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(txtU.Text))
                        Case "V"
                            Dim cboU As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)
                            If Trim(udfValues) = "" Then
                                udfValues = "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                            Else
                                udfValues = udfValues & "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                            End If
                            DMS_cmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(cboU.SelectedValue))
                    End Select
                ElseIf dr("dataType") = "N" Then
                    Select Case dr("validationType")
                        Case "N"
                            Dim txtU As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                            ' A valid number adds an assignment. An invalid one shows a popup and
                            ' adds nothing, so that column is absent from the SET list and keeps
                            ' its stored value.
                            If IsNumeric(txtU.Text) Then
                                If Trim(udfValues) = "" Then
                                    udfValues = "U_" & dr("aliasID") & " = '" & CDbl(txtU.Text) & "',"
                                Else
                                    udfValues = udfValues & "U_" & dr("aliasID") & " = '" & CDbl(txtU.Text) & "',"
                                End If
                            Else
                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")
                            End If
                        Case "V"
                            Dim cboU As DropDownList = TryCast(Me.pnlUDF.FindControl("cboU_" & dr("aliasID")), DropDownList)


                            If IsNumeric(cboU.SelectedValue) Then
                                If Trim(udfValues) = "" Then
                                    udfValues = "U_" & dr("aliasID") & " = '" & CDbl(cboU.SelectedValue) & "', "
                                Else
                                    udfValues = udfValues & "U_" & dr("aliasID") & " = '" & CDbl(cboU.SelectedValue) & "', "
                                End If
                            Else
                                ShowPopupMessage("Please enter a valid numeric value for " & Replace(dr("descr"), "'", ""), "Invalid entry")

                            End If

                    End Select
                ElseIf dr("dataType") = "D" Then
                    Dim txtU As TextBox = TryCast(Me.pnlUDF.FindControl("txtU_" & dr("aliasID")), TextBox)
                    If txtU.Text.Trim = "" Then
                        ' An empty date box explicitly clears the column; for example, a blank box
                        ' for aliasID 2 gives "U_2 = null,".
                        udfValues += "U_" & dr("aliasID") & " = null,"
                    Else
                        udfValues += "U_" & dr("aliasID") & " = @U_" & dr("aliasID") & ","
                        DMS_cmd.Parameters.AddWithValue("@U_" & dr("aliasID"), Trim(txtU.Text))
                    End If
                End If

            Next
            ' The UDF loop above runs before this Try. Only building the statement, executing it
            ' and committing are covered by the rollback in the Catch.
            Try
                '====================================
                DMS_sql = "Update salesorderh Set " & _
                            "   brcode = @brcode, " & _
                            "   status = 'Draft', " & _
                            "   transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                            "   deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                            "   documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                            "   customercode = @customercode, " & _
                            "   doctype = @doctype, " & _
                            "   customerRefNo = @customerRefNo, " & _
                            "   remarks = @remarks, " & _
                            "   totalBeforeDiscount = '" & CDbl(txtTotalBeforeDiscount.Text) & "', " & _
                            "   discount = '" & CDbl(txtDiscount.Text) & "', " & _
                            "   freight = '" & CDbl(txtFreight.Text) & "', " & _
                            "   tax = '" & CDbl(txtTax.Text) & "', " & _
                            udfValues & _
                            "   totalPaymentDue = '" & CDbl(txtTotalPaymentDue.Text) & "', " & _
                            "   salesPerson = @salesPerson, " & _
                            "   paymentTerms = @paymentTerms, " & _
                            "   currencyCode = @currencyCode, " & _
                            "   exchangerate = '" & CDbl(txtExchangeRate.Text) & "', " & _
                            "   dtLastModified  = now(), " & _
                            "   lastModifiedByUser = @usercd, " & _
                            "   shipToAddress = @shipTo, " & _
                            "   billToAddress = @billTo, " & _
                            "   discountPercentage = " & CDbl(txtDiscountPercentage.Text) & ", " & _
                            "   childBP = @childBP " & _
                            " where draftNo = @draftNo "

                ' These are the same parameter names as in the insert path, but here @draftNo
                ' selects the row in the WHERE clause instead of being written as a value.
                With DMS_cmd.Parameters
                    .AddWithValue("@brcode", Session("brcode") & "")
                    .AddWithValue("@customercode", Trim(txtCustomerCode.Text))
                    .AddWithValue("@doctype", cboDocType.SelectedValue)
                    .AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                    .AddWithValue("@remarks", Trim(txtRemarks.Text))
                    .AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                    .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                    .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                    .AddWithValue("@usercd", Session("usercd") & "")
                    .AddWithValue("@shipTo", cboShipTo.SelectedValue)
                    .AddWithValue("@billTo", cboBillTo.SelectedValue)
                    .AddWithValue("@childBP", cboChildBP.SelectedValue)
                    .AddWithValue("@draftNo", Trim(txtTransNo.Text))
                End With

                DMS_cmd.CommandText = DMS_sql
                DMS_cmd.CommandType = CommandType.Text
                ' Only the header row is changed on this path; salesorderl lines are not touched.
                DMS_cmd.ExecuteNonQuery()
                ' The commit happens before the connection is closed, so the refresh calls below
                ' run after the change is final.
                DMS_trans.Commit()

                DMS_da.Dispose()
                DMS_cmd.Dispose()
                DMS_conn.Close()


                EnableFields(False)

                txtTransNo.Enabled = False
                txtTransDate.Enabled = False

                ' Unlike the insert path, InitializeSession runs before the status label is set.
                ' The label still reads "Draft" by the time the print-button test runs.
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
                ' The button states after an update mirror those set after a first save, so both
                ' paths leave the form in the same view mode.
                btnClose.Visible = False
                btnCopyFrom.Enabled = False
                Dim btn As Button = CType(ActionPanel.FindControl("btnAddNew"), Button)
                If Not IsNothing(btn) Then btn.Visible = True

                If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                    btnEdit.Visible = True
                Else
                    btnEdit.Visible = False
                End If

                lnkSearchCustomer.Style("display") = "none"  'hide search customer
                PopulateItems(Nothing)

                ' The message differs from the insert path, which lets the user tell an update
                ' from a first save.
                ShowPopupMessage("Record Successfully Updated!", "Updated!")
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
            Catch ex As Exception
                ' Unlike the insert path, txtTransNo keeps its value after a rollback, so a retry
                ' takes this update path again against the same draftNo.
                DMS_trans.Rollback()
                DMS_da.Dispose()
                DMS_cmd.Dispose()
                DMS_conn.Close()

                ' As in the insert path, single quotes are removed from the exception text before
                ' it is placed in the popup.
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")

            End Try

        End If
    End Sub

End Class
