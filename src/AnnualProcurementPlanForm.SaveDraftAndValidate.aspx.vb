' Code-behind for an annual procurement plan page. It saves the plan header as a draft, validates
' the form and its item lines, builds numbers, deletes lines, and switches controls between edit
' and view modes. Session("transNo") decides the save path: empty means a new header is inserted
' under a fresh draft number, otherwise the header with that draft number is updated.
' Session("brcode"), Session("usercd") and Session("dbName") scope every query to the current
' branch, user and database. ValidateFields must pass before anything is written, and on a new
' save, unattached lines are tied to the header inside the same transaction.
Imports QCore
Imports BeldeTix.QTransactionProperty
Imports BeldeTix.QTransactionPropertyList
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class AnnualProcurementPlanForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Each write runs in its own ReadCommitted transaction. On success the page switches to view
    ''' mode; on any exception the transaction is rolled back and an error popup is shown.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        Dim mysql, newMysql, DraftNoMysql As String
        Dim AProcurement As New BasePage
        If ValidateFields() Then
            mysql = ""
            Dim tbl As New DataTable
            Dim checkIfRecordExists As Boolean = True
            ' An empty Session("transNo") means the header has never been saved, so a new row is
            ' inserted; otherwise the existing draft is updated further down.
            If "" = (Session("transNo")) Then
                Me.txtTransNo.Text = GenerateNewDraftNo()
                ' The candidate number is max+1, so it is normally unused, and the lookup only
                ' repeats when a matching draftNo already exists. Once a free number is found the
                ' flag is set False before the insert, so a failed insert ends the loop instead of
                ' retrying.
                While (checkIfRecordExists = True)
                    'generate new transaction number
                    DraftNoMysql = "Select * From AProcurementh where draftNo = '" & Trim(Me.txtTransNo.Text) & "'"
                    tbl = AProcurement.GetSQLQuery(DraftNoMysql, Session("dbName"))
                    If tbl.Rows.Count() > 0 Then
                        checkIfRecordExists = True
                        Me.txtTransNo.Text = GenerateNewDraftNo()
                    Else
                        checkIfRecordExists = False

                        ' The header insert and the line update share one connection and
                        ' transaction, so both are committed or rolled back together.
                        Dim conn As New MySqlConnection
                        Dim command As New MySqlCommand
                        Dim trans As MySqlTransaction
                        Dim da As New MySqlDataAdapter
                        Dim ds As New DataSet

                        conn = AProcurement.GetConnection(Session("dbName"))

                        conn.Open()
                        trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)

                        With command
                            .Connection = conn
                            .Transaction = trans
                        End With

                        Try

                            ' A non-numeric exchange rate is replaced with 1 before CDbl reads it
                            ' below, so a blank rate field does not cause an exception.
                            If IsNumeric(txtExchangeRate.Text) = False Then
                                txtExchangeRate.Text = "1"
                            End If
                            ' The transno column is inserted as an empty string, and the generated
                            ' number goes into draftNo with status 'Draft'. Dates are parsed with
                            ' CDate and written as yyyy-MM-dd. Totals go through CDbl, so a
                            ' non-numeric total throws here and is handled by the rollback in the
                            ' Catch block.
                            newMysql = "Insert Into AProcurementh ( " & _
                                "transno, " & _
                                " draftNo, " & _
                                " brcode, " & _
                                " status, " & _
                                " transDate, " & _
                                " deliveryDate, " & _
                                " documentDate, " & _
                                " vendorcode, " & _
                                " doctype, " & _
                                " vendorRefNo, " & _
                                " remarks, " & _
                                " totalBeforeDiscount, " & _
                                " discount, " & _
                                " freight, " & _
                                " tax, " & _
                                " totalPaymentDue, " & _
                                " buyer, " & _
                                " budgetYear, " & _
                                " paymentTerms, " & _
                                " currencyCode, " & _
                                " exchangerate, " & _
                                " dtAdded, " & _
                                " addedByuser " & _
                                " ) Values ( " & _
                                " '', " & _
                                " '" & Trim(txtTransNo.Text) & "', " & _
                                " '" & Session("brcode") & "', " & _
                                " 'Draft', " & _
                                " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                " @vendorcode, " & _
                                " @doctype, " & _
                                " @vendorRefNo, " & _
                                " @remarks, " & _
                                " '" & (CDbl(txtTotalBeforeDiscount.Text)) & "', " & _
                                " '" & (CDbl(txtDiscount.Text)) & "', " & _
                                " '" & (CDbl(txtFreight.Text)) & "', " & _
                                " '" & (CDbl(txtTax.Text)) & "', " & _
                                " '" & (CDbl(txtTotalPaymentDue.Text)) & "', " & _
                                " @buyer, " & _
                                " @budgetYear, " & _
                                " @paymentTerms, " & _
                                " @currencyCode, " & _
                                " '" & (CDbl(txtExchangeRate.Text)) & "', " & _
                                " now(), " & _
                                " '" & Session("usercd") & "' " & _
                                " ) "
                            ' Free-text fields and dropdown values are passed as parameters whose
                            ' names match the placeholders in the statement above.
                            command.Parameters.AddWithValue("@vendorcode", Trim(txtVendorCode.Text))
                            command.Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                            command.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                            command.Parameters.AddWithValue("@buyer", txtBuyer.Text)
                            command.Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                            command.Parameters.AddWithValue("@budgetYear", cboBudgetYear.SelectedValue)
                            command.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                            command.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                            command.CommandText = newMysql
                            command.CommandType = CommandType.Text
                            command.ExecuteNonQuery()

                            ' Lines added before the first save have an empty transno and lnstatus
                            ' for this branch and user. They receive the draft number (not the
                            ' empty header transno), openqty is set to qty, and they are marked
                            ' POSTED. Later lookups by Session("transNo") find them through this
                            ' draft number.
                            newMysql = "Update AProcurementl set " & _
                                "   transno='" & Trim(txtTransNo.Text) & "', " & _
                                "   openqty=qty, " & _
                                "   lnstatus='POSTED'" & _
                                " where transno=''" & _
                                "        and lnstatus=''" & _
                                "        and brcode='" & Session("brcode") & "'" & _
                                "       and usercd='" & Session("usercd") & "'"
                            command.CommandText = newMysql
                            command.CommandType = CommandType.Text
                            command.ExecuteNonQuery()

                            ' Commit comes before disposal, so the rows persist before the
                            ' connection is closed.
                            trans.Commit()
                            da.Dispose()
                            command.Dispose()
                            conn.Close()

                            ' Storing the draft number makes the next save click take the update
                            ' path instead of inserting again.
                            Session("transNo") = txtTransNo.Text


                            EnableFields(False)
                            txtTransNo.Enabled = False
                            txtTransDate.Enabled = False
                            lblStatus.Text = "Draft"
                            ' InitializeSession empties the cached header values in session before
                            ' ViewData runs.
                            InitializeSession()
                            ViewData()

                            btnPost.Visible = False
                            btnSaveAsDraft.Visible = False
                            btnCancel.Visible = False
                            btnPrint.Visible = True
                            btnClose.Visible = True
                            btnAddNew.Visible = True
                            btnEdit.Visible = True
                            lnkSearchCustomer.Style("display") = "none"

                            PopulateItems()
                            ShowPopupMessage("Record Successfully Saved!", "Saved!")

                            EnableDisableGvList(False)
                            btnApplyChanges.Enabled = False
                            btnEditList.Enabled = False

                        Catch ex As Exception
                            ' The rollback discards the header insert as well as the line update.
                            ' Single quotes are stripped because ShowPopupMessage embeds the text
                            ' in a single-quoted JavaScript string.
                            trans.Rollback()
                            da.Dispose()
                            command.Dispose()
                            conn.Close()
                            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                        End Try
                    End If
                End While

            Else

                'Update Existing AProcurement 

                Dim conn As New MySqlConnection
                Dim command As New MySqlCommand
                Dim trans As MySqlTransaction
                Dim da As New MySqlDataAdapter
                Dim ds As New DataSet

                ' This path updates only the header; line rows are not touched.
                conn = AProcurement.GetConnection(Session("dbName"))
                conn.Open()
                trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)

                With command
                    .Connection = conn
                    .Transaction = trans
                End With

                Try

                    ' The row is found by draftNo equal to Session("transNo"). The transno, status
                    ' and brcode columns are left as they are, while addedByuser is overwritten
                    ' with the current user and dtLastModified is set to the server time.
                    newMysql = "Update AProcurementh Set " & _
                                " transDate = '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                                " deliveryDate = '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " & _
                                " documentDate = '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                                " vendorcode = @vendorcode, " & _
                                " doctype = @doctype, " & _
                                " vendorRefNo = @vendorRefNo, " & _
                                " remarks = @remarks, " & _
                                " totalBeforeDiscount = '" & (CDbl(txtTotalBeforeDiscount.Text)) & "', " & _
                                " discount = '" & (CDbl(txtDiscount.Text)) & "', " & _
                                " freight = '" & (CDbl(txtFreight.Text)) & "', " & _
                                " tax = '" & (CDbl(txtTax.Text)) & "', " & _
                                " totalPaymentDue = '" & (CDbl(txtTotalPaymentDue.Text)) & "', " & _
                                " buyer = @buyer, " & _
                                " budgetYear = @budgetYear, " & _
                                " paymentTerms = @paymentTerms, " & _
                                " currencyCode = @currencyCode, " & _
                                " exchangerate = '" & (CDbl(txtExchangeRate.Text)) & "', " & _
                                " dtLastModified = now(), " & _
                                " addedByuser = '" & Session("usercd") & "' " & _
                                " Where draftNo = '" & Session("transNo") & "' "


                    With command
                        .Parameters.AddWithValue("@vendorcode", Trim(txtVendorCode.Text))
                        .Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                        .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        .Parameters.AddWithValue("@buyer", txtBuyer.Text)
                        .Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                        .Parameters.AddWithValue("@budgetYear", cboBudgetYear.SelectedValue)
                        .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        .CommandText = newMysql
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()

                        ' Commit, disposal and the view-mode switch all sit inside the With block
                        ' and the Try, so a failure at any point is handled by the Catch below.
                        trans.Commit()
                        da.Dispose()
                        command.Dispose()
                        conn.Close()

                        EnableFields(False)

                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        InitializeSession()
                        ViewData()

                        btnPost.Visible = False
                        btnSaveAsDraft.Visible = False
                        btnCancel.Visible = False
                        btnPrint.Visible = True
                        btnClose.Visible = True
                        btnAddNew.Visible = True
                        btnEdit.Visible = True
                        lnkSearchCustomer.Style("display") = "none"
                        PopulateItems()
                        ShowPopupMessage("Record Successfully Updated!", "Updated!")

                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False
                    End With
                Catch ex As Exception
                    ' The header values are unchanged after a rollback, and the form stays in edit
                    ' mode because the view-mode switch above did not run.
                    trans.Rollback()
                    da.Dispose()
                    command.Dispose()
                    conn.Close()
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try

            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order. The first failing check shows its popup and returns False, and
    ''' later checks are skipped, so only one message appears per click.
    ''' </summary>
    Function ValidateFields() As Boolean

        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            ValidateFields = False
            Return ValidateFields
        End If


        If Not IsDate(txtTransDate.Text) Then

            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            ValidateFields = False
            Return ValidateFields
        End If

        ' DateInterval.DayOfYear counts whole days. For example, a transaction date of tomorrow
        ' gives -1 and is rejected, while today gives 0 and passes.
        If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            ValidateFields = False
            Return ValidateFields
        End If


        ' The delivery date is only checked for being a valid date; future delivery dates are
        ' accepted.
        If Not IsDate(txtDeliveryDate.Text) Then
            ShowPopupMessage("Please enter a valid date prepared.", "Invalid Entry!")
            ValidateFields = False
            Return ValidateFields
        End If

        If Not IsDate(txtDocumentDate.Text) Then
            ShowPopupMessage("Please enter a valid date submitted.", "Invalid Entry!")
            ValidateFields = False
            Return ValidateFields
        End If


        If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Date Submitted cannot be a future date.", "Invalid Entry!")
            ValidateFields = False
            Return ValidateFields
        End If


        If Me.cboBudgetYear.SelectedValue = "" Then

            ShowPopupMessage("Please select a bugdet year.", "No department selected.")
            ValidateFields = False
            Return ValidateFields
        End If

        Dim tbl As New DataTable
        Dim mysql As String = ""
        Dim AProcurement As New BasePage
        ' For a new record, the lines counted are those not yet attached (empty transno) for this
        ' branch and user. For a saved record, they are the lines carrying its draft number.
        If "" = (Session("transNo")) Then
            mysql = "select serNo, " & _
                    "       itemcd, " & _
                    "       itemnm, " & _
                    "       qty " & _
                    "From AProcurementl where transno=''" & _
                    "        and brcode='" & Session("brcode") & "'" & _
                    "       and usercd='" & Session("usercd") & "'"
        Else
            mysql = "select serNo, " & _
                    "       itemcd, " & _
                    "       itemnm, " & _
                    "       qty " & _
                    "From AProcurementl where transno='" & Session("transNo") & "' "
        End If

        tbl = AProcurement.GetSQLQuery(mysql, Session("dbName"))
        ' A plan with no item lines fails validation, so neither save path runs without at least
        ' one line.
        If tbl.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            ValidateFields = False
            Return ValidateFields
        End If

        ValidateFields = True
    End Function

    ''' <summary>
    ''' Reads the last six characters of each transNo in this branch as an unsigned number and adds
    ''' one; the ifnull turns an empty table into 0. For example, a highest value of 41 gives "APP-"
    ''' &amp; brcode &amp; "-000042". btnAddNew_Click only displays this value, because a new save
    ''' replaces it with a draft number.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim tbl As New DataTable
        Dim mysql As String = ""
        Dim newTransNo As Long = 0
        Dim AProcurement As New BasePage
        mysql = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM AProcurementh where brcode='" & Session("brcode") & "'"

        tbl = AProcurement.GetSQLQuery(mysql, Session("dbName"))
        ' The aggregate query returns a single row, so the loop reads the first row and exits.
        For Each dr In tbl.Rows
            newTransNo = dr("MaxTrans")
            Exit For
        Next

        Return "APP-" & Session("brcode") & "-" & (newTransNo + 1).ToString.PadLeft(6, "0")

    End Function

    Function GenerateNewDraftNo() As String
        Dim tbl As New DataTable
        Dim mysql As String = ""
        Dim newTransNo As Long = 0
        Dim AProcurement As New BasePage
        ' The maximum is taken over all branches, as the draft number carries no branch code.
        ' Example: a highest value of 7 returns "DRAFT-PPMP-000008".
        mysql = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans FROM AProcurementh"

        ' GetSQLQuery returns one aggregate row; only its MaxTrans value is used.
        tbl = AProcurement.GetSQLQuery(mysql, Session("dbName"))
        For Each dr In tbl.Rows
            newTransNo = dr("MaxTrans")
            Exit For
        Next

        Return "DRAFT-PPMP-" & (newTransNo + 1).ToString.PadLeft(6, "0")

    End Function

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("AnnualProcurementPlanlistForm.aspx")
    End Sub


    ''' <summary>
    ''' CommandArgument holds line ID, item type and BOM ID separated by semicolons. Because And
    ''' evaluates both sides, the BOM ID must be numeric for every row, not only for FG rows.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim mysql As String = ""
        Dim AProcurement As New BasePage
        Dim arrfldVal As String() = CType(sender, LinkButton).CommandArgument.ToString.Split(";")
        Dim fldID As String = arrfldVal(0)
        Dim txtItemTypeDetail As String = arrfldVal(1)
        Dim fldbomID As String = arrfldVal(2)

        Dim conn As MySqlConnection = AProcurement.GetConnection(Session("dbName"))
        Dim command As New MySqlCommand
        command.Connection = conn
        command.CommandType = CommandType.Text

        ' For an FG line that belongs to a BOM, every line of that BOM under the current transNo
        ' and user is removed together. Any other line is removed alone by its lineID. For an
        ' unsaved plan, Session("transNo") is empty, which matches the unattached lines.
        If txtItemTypeDetail = "FG" And CDbl(fldbomID) > 0 Then
            mysql = "Delete From AProcurementl Where bomID=@bomID " & _
                    "      and transno=@transno" & _
                    "      and usercd = @usercd "
            command.Parameters.AddWithValue("@bomID", Trim(fldbomID))
            command.Parameters.AddWithValue("@transno", CStr(Session("transNo")))
            command.Parameters.AddWithValue("@usercd", CStr(Session("usercd")))
        Else
            mysql = "Delete From AProcurementl Where lineID=@lineID "
            command.Parameters.AddWithValue("@lineID", Trim(fldID))
        End If

        command.CommandText = mysql
        ' Finally closes the connection even when the delete throws, but SaveSession and the
        ' redirect run only after a successful delete.
        Try
            conn.Open()
            command.ExecuteNonQuery()
        Finally
            command.Dispose()
            conn.Close()
        End Try

        SaveSession()
        ' Redirecting to the same URL reloads the page, so the grid reflects the deletion on the
        ' next request.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub


    ''' <summary>
    ''' The script block is registered with a fixed key, so ASP.NET keeps only the first
    ''' registration, and a single popup appears per request. The message text must not contain
    ''' single quotes.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    ''' <summary>
    ''' Clears Session("transNo") so the next save inserts a new draft. The three dates default to
    ''' today in MM/dd/yyyy format, and the form returns to edit mode with the list grid enabled.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""
        InitializeSession()
        PopulateItems()
        ClearFields()
        EnableFields(True)
        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtDeliveryDate.Text = Format(Now, "MM/dd/yyyy")
        txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"

        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnClose.Visible = False
        btnAddNew.Visible = False
        btnEdit.Visible = False
        ' This restores the label that btnEdit_Click changes to "Save".
        btnSaveAsDraft.Text = "Save as Draft"
        lnkSearchCustomer.Style("display") = "inline"

        ' Apply Changes starts enabled, so ValidateFields blocks saving until the line list has
        ' been applied.
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)

    End Sub

    ''' <summary>
    ''' Session("transNo") is kept, so a save after editing takes the update path for the same
    ''' draft.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        btnSaveAsDraft.Text = "Save"
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnClose.Visible = False
        btnAddNew.Visible = False
        btnEdit.Visible = False
        lnkSearchCustomer.Style("display") = "inline"

        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)

    End Sub


    ''' <summary>
    ''' Resets the cached header values to empty strings. Session("transNo") is not cleared here, so
    ''' the page keeps pointing at the current draft.
    ''' </summary>
    Sub InitializeSession()
        Session("DeliveryDate") = ""
        Session("DocumentDate") = ""
        Session("transDate") = ""
        Session("VendorCode") = ""
        Session("VendorName") = ""
        Session("VendorContact") = ""
        Session("VendorRefNo") = ""
        Session("Discount") = ""
        Session("Freight") = ""
        Session("Tax") = ""
        Session("paymentTerms") = ""
        Session("Buyer") = ""
        Session("Remarks") = ""
        Session("department") = ""
        Session("budgetYear") = ""
        Session("currencyCode") = ""
        Session("exchangeRate") = ""
    End Sub

End Class
