Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports QCore

Partial Public Class ProcurementPlanForm
    Inherits System.Web.UI.Page

    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click

        Dim dclass As New BasePage

        If ValidateFields() Then
            Dim strSQL As String = ""

            Dim dtResult As New DataTable
            Dim isDraftExisting As Boolean = True

            ' An empty Session("transNo") means the record has not been saved yet, so this branch
            ' inserts a new header. A non-empty value names an existing draft, and the Else branch
            ' updates it instead. In Visual Basic, a missing session value also compares equal to
            ' "" here.
            If Session("transNo") = "" Then

                ' The number that btnAddNew_Click placed in this box is replaced: drafts are keyed
                ' by draftNo, and the header's transno column is written as an empty string.
                Me.txtTransNo.Text = GenerateNewDraftNo()

                ' The loop regenerates the draft number only while a header row already holds the
                ' candidate. The first free number leads to exactly one insert attempt, successful
                ' or not, because that branch sets isDraftExisting to False before anything can
                ' fail.
                While isDraftExisting
                    strSQL = "Select * From Procurementh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                    dtResult = dclass.GetSQLQuery(strSQL, Session("dbName"))
                    If dtResult.Rows.Count > 0 Then
                        isDraftExisting = True
                        Me.txtTransNo.Text = GenerateNewDraftNo()
                    Else
                        isDraftExisting = False

                        Dim con As New MySqlConnection, cmd As New MySqlCommand, trn As MySqlTransaction
                        Dim da As New MySqlDataAdapter, ds As New DataSet

                        ' The header insert and the line update below share this connection and
                        ' transaction. Either both take effect or neither does.
                        con = dclass.GetConnection(Session("dbName"))
                        con.Open()
                        'BEGINS TRANSACTION
                        trn = con.BeginTransaction(IsolationLevel.ReadCommitted)
                        With cmd
                            .Connection = con
                            .Transaction = trn
                        End With

                        Try
                            ' A blank or non-numeric exchange rate is forced to 1 so that CDbl
                            ' below does not throw. The other CDbl and CDate conversions do throw
                            ' on bad text, which lands in the Catch and rolls the transaction
                            ' back.
                            If IsNumeric(txtExchangeRate.Text) = False Then
                                txtExchangeRate.Text = "1"
                            End If
                            Dim doctype As String = "1"

                            strSQL = "Insert Into Procurementh (" _
                       & "transno, " _
                       & " draftNo, " _
                       & " brcode, " _
                       & " status, " _
                       & " transDate, " _
                       & " deliveryDate, " _
                       & " documentDate, " _
                       & " vendorcode, " _
                       & " doctype, " _
                       & " vendorRefNo, " _
                       & " remarks, " _
                       & " totalBeforeDiscount, " _
                       & " discount, " _
                       & " freight, " _
                       & " tax, " _
                       & " totalPaymentDue, " _
                       & " buyer, " _
                       & " departmentCode, " _
                       & " budgetYear, " _
                       & " paymentTerms, " _
                       & " currencyCode, " _
                       & " exchangerate, " _
                       & " dtAdded, " _
                       & " addedByuser " _
                       & " ) Values (" _
                       & " '', " _
                       & " @draftNo, " _
                       & " @brcode, " _
                       & " 'Draft', " _
                       & " @transDate, " _
                       & " @deliveryDate, " _
                       & " @documentDate, " _
                       & " @vendorcode, " _
                       & " @doctype, " _
                       & " @vendorRefNo, " _
                       & " @remarks, " _
                       & " @totalBeforeDiscount, " _
                       & " @discount, " _
                       & " @freight, " _
                       & " @tax, " _
                       & " @totalPaymentDue, " _
                       & " @buyer, " _
                       & " @departmentCode, " _
                       & " @budgetYear, " _
                       & " @paymentTerms, " _
                       & " @currencyCode, " _
                       & " @exchangerate, " _
                       & " now(), " _
                       & " @addedByuser " _
                       & " ) "

                            ' Every header value goes through parameters. The transno column stays
                            ' '' and the status is the literal 'Draft' set in the SQL text.
                            With cmd
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .Parameters.Clear()
                                .Parameters.AddWithValue("@draftNo", Trim(txtTransNo.Text))
                                .Parameters.AddWithValue("@brcode", Session("brcode"))
                                ' CDate parses the text with the current culture, and Format turns
                                ' it into a yyyy-MM-dd string that MySQL accepts for a date
                                ' column.
                                .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                                .Parameters.AddWithValue("@vendorcode", Trim(txtVendorCode.Text))
                                .Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                                .Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                                .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                                .Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                                .Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                                .Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                                .Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                                .Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                                .Parameters.AddWithValue("@buyer", txtBuyer.Text)
                                .Parameters.AddWithValue("@departmentCode", cboDepartment.SelectedValue)
                                .Parameters.AddWithValue("@budgetYear", cboBudgetYear.SelectedValue)
                                .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                                .Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                                .Parameters.AddWithValue("@addedByuser", Session("usercd"))
                                .ExecuteNonQuery()
                            End With

                            ' Claims the pending item lines for this draft. These are lines with
                            ' transno '' and lnstatus '' belonging to this branch and user. The
                            ' update stamps them with the draft number, copies qty into openqty
                            ' and marks them 'POSTED', so they no longer look pending to another
                            ' new record.
                            strSQL = "Update Procurementl set " _
                                & "   transno='" & Trim(txtTransNo.Text) & "', " _
                                & "   openqty=qty, " _
                                & "   lnstatus='POSTED' where transno='' "
                            strSQL = strSQL _
                                & "       and lnstatus='' " _
                                & "       and brcode='" & Session("brcode") & "'"
                            strSQL = strSQL _
                               & "       and usercd='" & Session("usercd") & "'"

                            ' Parameters are cleared because the update text has no placeholders.
                            ' Leftover insert parameters would otherwise stay attached to the
                            ' reused command.
                            With cmd
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .Parameters.Clear()
                                .ExecuteNonQuery()
                            End With

                            ' Commit happens before the session is touched. If anything above
                            ' throws, Session("transNo") stays empty and the next click takes the
                            ' insert path again.
                            trn.Commit()
                            da.Dispose()
                            cmd.Dispose()
                            con.Close()

                            ' From here on the page treats the record as saved. A later Save click
                            ' goes to the update branch keyed by this draft number.
                            Session("transNo") = Me.txtTransNo.Text
                            EnableFields(False)
                            Me.txtTransNo.Enabled = False
                            Me.txtTransDate.Enabled = False

                            lblStatus.Text = "Draft"
                            Session("stat") = "Draft"
                            InitializeSession()
                            ViewData()
                            ' These toggles switch the page to view mode and are the exact reverse
                            ' of those in btnEdit_Click and btnAddNew_Click.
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

                            ' The item grid is locked, and Apply Changes is disabled. This keeps
                            ' ValidateFields from rejecting the next save because of that button.
                            EnableDisableGvList(False)
                            btnApplyChanges.Enabled = False
                            btnEditList.Enabled = False

                        Catch ex As Exception
                            ' Rolling back undoes the header insert if the line update failed, so
                            ' no header is left without its lines.
                            trn.Rollback()
                            da.Dispose()
                            cmd.Dispose()
                            con.Close()

                            ' Apostrophes are stripped because ShowPopupMessage embeds the text
                            ' inside a single-quoted JavaScript string.
                            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                        End Try
                    End If
                End While

            Else
                Dim con As New MySqlConnection, cmd As New MySqlCommand, trn As MySqlTransaction
                Dim da As New MySqlDataAdapter, ds As New DataSet

                ' The update path uses the same transaction pattern as the insert path, though
                ' here only the single header update runs inside it.
                con = dclass.GetConnection(Session("dbName"))
                con.Open()
                'BEGINS TRANSACTION
                trn = con.BeginTransaction(IsolationLevel.ReadCommitted)
                With cmd
                    .Connection = con
                    .Transaction = trn
                End With

                Try

                    ' The row is located by draftNo taken from the session, not from the text box.
                    ' The addedByuser column is overwritten with whoever saves last, and
                    ' dtLastModified is set by the server clock. Lines are not re-stamped here;
                    ' they already carry the draft number from the first save.
                    strSQL = "Update Procurementh Set " _
                        & "   transDate = @transDate, " _
                        & "   deliveryDate = @deliveryDate, " _
                        & "   documentDate = @documentDate, " _
                        & "   vendorcode = @vendorcode, " _
                        & "   doctype = @doctype, " _
                        & "   vendorRefNo = @vendorRefNo, " _
                        & "   remarks = @remarks, " _
                        & "   totalBeforeDiscount = @totalBeforeDiscount, " _
                        & "   discount = @discount, " _
                        & "   freight = @freight, " _
                        & "   tax = @tax, " _
                        & "   totalPaymentDue = @totalPaymentDue, " _
                        & "   buyer = @buyer, " _
                        & "   departmentCode = @departmentCode, " _
                        & "   budgetYear = @budgetYear, " _
                        & "   paymentTerms = @paymentTerms, " _
                        & "   currencyCode = @currencyCode, " _
                        & "   exchangerate = @exchangerate, " _
                        & "   dtLastModified = now(), " _
                        & "   addedByuser = @addedByuser "
                    strSQL = strSQL _
                        & " Where draftNo = @draftNo "

                    With cmd
                        .CommandText = strSQL
                        .CommandType = CommandType.Text
                        .Parameters.Clear()
                        .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                        .Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                        .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                        .Parameters.AddWithValue("@vendorcode", Trim(txtVendorCode.Text))
                        .Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                        .Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                        .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        .Parameters.AddWithValue("@totalBeforeDiscount", CDbl((txtTotalBeforeDiscount.Text)))
                        .Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                        .Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                        .Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                        .Parameters.AddWithValue("@totalPaymentDue", CDbl((txtTotalPaymentDue.Text)))
                        .Parameters.AddWithValue("@buyer", txtBuyer.Text)
                        .Parameters.AddWithValue("@departmentCode", cboDepartment.SelectedValue)
                        .Parameters.AddWithValue("@budgetYear", cboBudgetYear.SelectedValue)
                        .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        .Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                        .Parameters.AddWithValue("@addedByuser", Session("usercd"))
                        ' Session("transNo") holds the draft number that the insert branch stored
                        ' after its commit.
                        .Parameters.AddWithValue("@draftNo", Session("transNo"))
                        .ExecuteNonQuery()
                    End With

                    trn.Commit()
                    da.Dispose()
                    cmd.Dispose()
                    con.Close()

                    EnableFields(False)
                    Me.txtTransNo.Enabled = False
                    Me.txtTransDate.Enabled = False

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

                Catch ex As Exception
                    ' Nothing is written on failure. The page keeps its edit state, so the user
                    ' can correct the input and retry.
                    trn.Rollback()
                    da.Dispose()
                    cmd.Dispose()
                    con.Close()

                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when every check passes. Each check that fails shows one popup and leaves
    ''' through Exit Function, which returns the Boolean default False. The checks run in this
    ''' order, so only the first problem is reported.
    ''' </summary>
    Public Function ValidateFields() As Boolean

        ' An enabled Apply Changes button means the item grid still has edits that are not
        ' applied, so saving is refused until they are applied.
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If

        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Exit Function
        End If

        ' DateDiff counts days from the entered date to today. A negative result means the date
        ' lies in the future; for example, a date two days ahead gives -2 and is rejected, while
        ' today gives 0 and passes.
        If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            Exit Function
        End If

        ' The delivery date is checked only for being a valid date; it may fall in the future.
        If Not IsDate(txtDeliveryDate.Text) Then
            ShowPopupMessage("Please enter a valid date prepared.", "Invalid Entry!")
            Exit Function
        End If

        If Not IsDate(txtDocumentDate.Text) Then
            ShowPopupMessage("Please enter a valid date submitted.", "Invalid Entry!")
            Exit Function
        End If

        If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Date Submitted cannot be a future date.", "Invalid Entry!")
            Exit Function
        End If


        If cboDepartment.SelectedValue = "" Then
            ShowPopupMessage("Please select a department.", "No department selected.")
            Exit Function
        End If

        If cboBudgetYear.SelectedValue = "" Then
            ShowPopupMessage("Please enter a budget year.", "No budget year.")
            Exit Function
        End If


        Dim dtResult As New DataTable
        Dim strSQL As String = ""
        Dim dclass As New BasePage

        ' The item check mirrors the lines that the save will touch. A new record counts the
        ' pending lines of this branch and user, with transno ''. A saved draft counts the lines
        ' already stamped with its draft number.
        If Session("transNo") = "" Then
            strSQL = "select serNo, " _
                      & "       itemcd, " _
                      & "       itemnm, " _
                      & "       qty From Procurementl where transno='' " _
                      & "       and brcode='" & Session("brcode") & "'" _
                      & "       and usercd='" & Session("usercd") & "'"
        Else
            strSQL = "select serNo, " _
                        & "       itemcd, " _
                        & "       itemnm, " _
                        & "       qty From Procurementl where transno='" & Session("transNo") & "' "
        End If

        dtResult = dclass.GetSQLQuery(strSQL, Session("dbName"))

        ' A record with zero item lines cannot be saved or posted.
        If dtResult.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Exit Function
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds the next transaction number for the current branch. The query takes the last six
    ''' characters of each transno in that branch, converts them to numbers and keeps the maximum,
    ''' or 0 when there are no rows. For example, a maximum of 123 yields "PPMP-" plus the branch
    ''' code plus "-000124". PadLeft only pads, so a count above 999999 produces more than six
    ''' digits.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim dtResult As New DataTable
        Dim strSQL As String = ""
        Dim dWHTrans As Long = 0
        Dim dclass As New BasePage

        strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM Procurementh where brcode='" & Session("brcode") & "'"

        dtResult = dclass.GetSQLQuery(strSQL, Session("dbName"))
        ' The aggregate query returns a single row, so only the first row is read.
        For Each row In dtResult.Rows
            dWHTrans = row("MaxTrans")
            Exit For
        Next

        Return "PPMP-" & Session("brcode") & "-" & (dWHTrans + 1).ToString.PadLeft(6, "0")

    End Function

    ''' <summary>
    ''' Works like GenerateNewTransNo, but over draftNo across all branches, with the prefix
    ''' "DRAFT-PPMP-". For example, a highest draft suffix of 41 gives "DRAFT-PPMP-000042". The
    ''' result is only a candidate, and the save loop checks it against existing rows.
    ''' </summary>
    Public Function GenerateNewDraftNo() As String
        Dim dtResult As New DataTable
        Dim strSQL As String = ""
        Dim dWHTrans As Long = 0
        Dim dclass As New BasePage

        strSQL = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans FROM Procurementh"

        dtResult = dclass.GetSQLQuery(strSQL, Session("dbName"))
        For Each row In dtResult.Rows
            dWHTrans = row("MaxTrans")
            Exit For
        Next

        Return "DRAFT-PPMP-" & (dWHTrans + 1).ToString.PadLeft(6, "0")


    End Function

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("ProcurementPlanlistForm.aspx")

    End Sub

    ''' <summary>
    ''' Deletes item lines for the row whose link was clicked. The link's CommandArgument must hold
    ''' at least three values separated by semicolons, in the order serial number, item type, BOM
    ''' id.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)

        Dim strSQL As String = ""
        Dim dclass As New BasePage

        Dim paramArr As String() = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";")
        Dim serNo As String = paramArr(0)
        Dim itmtype As String = paramArr(1)
        Dim bomid As String = paramArr(2)


        Dim con As MySqlConnection = dclass.GetConnection(Session("dbName"))
        Dim cmd As New MySqlCommand
        con.Open()
        Try
            cmd.Connection = con
            cmd.CommandType = CommandType.Text
            ' A finished-good row with a positive BOM id removes every line of that BOM for the
            ' current transaction and user. Any other row removes only its own line, found by
            ' lineID, which is passed in the first value.
            If itmtype = "FG" And bomid > 0 Then
                strSQL = "Delete From Procurementl Where bomID=@bomID " _
                    & "      and transno=@transno" _
                    & "      and usercd = @usercd "
                cmd.CommandText = strSQL
                cmd.Parameters.AddWithValue("@bomID", Trim(bomid))
                cmd.Parameters.AddWithValue("@transno", Convert.ToString(Session("transNo")))
                cmd.Parameters.AddWithValue("@usercd", Convert.ToString(Session("usercd")))
            Else
                strSQL = "Delete From Procurementl Where lineID=@lineID "
                cmd.CommandText = strSQL
                cmd.Parameters.AddWithValue("@lineID", Trim(serNo))
            End If
            cmd.ExecuteNonQuery()
        Finally
            cmd.Dispose()
            con.Close()
        End Try

        SaveSession()
        ' Redirecting to the same URL reloads the page with a GET request. The grid shows the
        ' remaining lines, and a browser refresh does not repeat the delete postback.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ' The script runs the page's client-side AlertMessage with both texts inside single
        ' quotes. Every call uses the key "Alert", and ASP.NET emits a given type-and-key block
        ' only once per request, so only the first message of a request is shown.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    ''' <summary>
    ''' Starts a blank record. Clearing Session("transNo") makes the next save take the insert path
    ''' and makes ValidateFields look at pending lines with transno ''.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""
        InitializeSession()
        PopulateItems()

        ClearFields()
        EnableFields(True)

        ' All three dates default to today, which passes the no-future-date checks in
        ' ValidateFields.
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
        btnSaveAsDraft.Text = "Save as Draft"
        lnkSearchCustomer.Style("display") = "inline"
        ' Enabling Apply Changes means ValidateFields refuses to save until the user confirms the
        ' item list.
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
        EnableDisableGvList(True)
    End Sub

    ''' <summary>
    ''' Session("transNo") is left as it is, so the following Save click updates the existing draft
    ''' instead of inserting a new one.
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
End Class
