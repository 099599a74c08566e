' Saves the goods-receipt header form as a draft. It inserts a new header row under a freshly
' generated draft number, or updates the existing row named by the session draft number. Both
' branches run one ReadCommitted transaction: write the header, stamp this user's pending rows in
' grpol and pending GRPO rows in serialtrans with the draft number, then commit. Any exception
' rolls all three back and shows the message in a popup. After a commit the page is reloaded
' read-only, and Session("grpotransNo") decides which branch the next call takes.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

#Region "methods"

    ''' <summary>
    ''' Reads the session keys dbName, brcode, usercd and grpotransNo, and assumes the date and
    ''' amount textboxes hold text that CDate and CDbl can convert; a conversion failure inside the
    ''' Try rolls back and reports "Not Saved!".
    ''' </summary>
    Sub SaveDraftDocument()
        ' Used only for its helpers, GetSQLQuery for the existence check and GetConnection for the
        ' transactional connection.
        Dim m As New BasePage()
        Dim Query = ""
        Dim dt As New DataTable
        ' Starts True so the loop below runs at least once; it turns False once a generated number
        ' is not found in grpoh.
        Dim IsExisted = True

        ' An empty session draft number means the form has not been saved yet, so a new header is
        ' inserted; under VB string comparison a missing session key (Nothing) also equals "" and
        ' takes this branch.
        If Session("grpotransNo") = "" Then
            ' The textbox becomes the single source of the draft number for the existence check,
            ' the insert and the line and serial stamping.
            txtTransNo.Text = GenerateNewDraftNo()
            ' Each pass tests one candidate number: on a hit a new number is generated and the
            ' loop repeats; on a miss the insert runs and the loop ends after that pass, since
            ' IsExisted is already False even if the insert then fails.
            While IsExisted = True
                Query = "Select * From grpoh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                dt = m.GetSQLQuery(Query, CStr(Session("dbName")))
                ' For example, if GenerateNewDraftNo returns a number already stored in grpoh,
                ' Rows.Count is 1 and a new number is drawn; this check runs outside the
                ' transaction opened below.
                If dt.Rows.Count > 0 Then
                    IsExisted = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    IsExisted = False

                    ' The connection, command and transaction are created only after a free number
                    ' has been found, so none are opened for rejected candidates.
                    Dim MainConn As New MySqlConnection
                    Dim command As New MySqlCommand
                    Dim MainTrans As MySqlTransaction
                    Dim da As New MySqlDataAdapter
                    Dim ds As New DataSet

                    MainConn = m.GetConnection(CStr(Session("dbName")))
                    MainConn.Open()
                    ' All three statements share this transaction through the command, so the
                    ' header, the lines and the serials commit or roll back together.
                    MainTrans = MainConn.BeginTransaction(IsolationLevel.ReadCommitted)

                    With command
                        .Connection = MainConn
                        .Transaction = MainTrans
                    End With

                    Try
                        ' A non-numeric exchange rate falls back to 1 so the CDbl conversion below
                        ' succeeds; the other amount fields get no fallback, and a non-numeric
                        ' value there throws and is rolled back by the Catch.
                        If Not IsNumeric(txtExchangeRate.Text) Then
                            txtExchangeRate.Text = "1"
                        End If
                        ' The header's transno is inserted as an empty string and status as
                        ' 'Draft'; the row is identified by draftNo alone, and dtAdded is taken
                        ' from the database server's now().
                        Query = "Insert Into grpoh " &
                        "( " &
                            "transno, " &
                            " draftNo, " &
                            " brcode, " &
                            " status, " &
                            " transDate, " &
                            " deliveryDate, " &
                            " documentDate, " &
                            " vendorcode, " &
                            " doctype, " &
                            " vendorRefNo, " &
                            " remarks, " &
                            " totalBeforeDiscount, " &
                            " discount, " &
                            " freight, " &
                            " tax, " &
                            " totalPaymentDue, " &
                            " buyer, " &
                            " PurchaseRequisition, " &
                            " PurchaseOrderReference, " &
                            " paymentTerms, " &
                            " receivingSlip, " &
                            " currencyCode, " &
                            " exchangeRate, " &
                            " dtAdded, " &
                            " addedByuser " &
                        " ) " &
                        "Values ( " &
                            " '', " &
                            " @draftNo, " &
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
                            " @totalPaymentDue, " &
                            " @buyer, " &
                            " @PurchaseRequisition, " &
                            " @PurchaseOrderReference, " &
                            " @paymentTerms, " &
                            " @receivingSlip, " &
                            " @currencyCode, " &
                            " @exchangeRate, " &
                            " now(), " &
                            " @addedByuser " &
                        " ) "

                        With command
                            .CommandText = Query
                            .CommandType = CommandType.Text
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@draftNo", Trim(txtTransNo.Text))
                            .Parameters.AddWithValue("@brcode", CStr(Session("brcode")))
                            ' CDate parses the textbox text under the current culture and Format
                            ' rewrites it as yyyy-MM-dd, so the value sent does not depend on how
                            ' the date was typed; text that is not a date throws.
                            .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@vendorcode", Trim(txtVendorCode.Text))
                            .Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                            .Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                            .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                            .Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalPaymentDue.Text))
                            .Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                            .Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                            .Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                            .Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                            .Parameters.AddWithValue("@buyer", txtBuyer.Text)
                            .Parameters.AddWithValue("@PurchaseRequisition", txtPurchaseRequisition.Text)
                            .Parameters.AddWithValue("@PurchaseOrderReference", txtPurchaseOrderReference.Text)
                            .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                            .Parameters.AddWithValue("@receivingSlip", txtReceivingSlip.Text)
                            .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                            .Parameters.AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                            .Parameters.AddWithValue("@addedByuser", CStr(Session("usercd")))
                            .ExecuteNonQuery()
                        End With

                        ' Stamps the line rows this user staged in this branch that still have an
                        ' empty transno and lnstatus: they receive the draft number, lnstatus
                        ' 'POSTED' and openqty reset to qty. Rows stamped on an earlier save no
                        ' longer match transno='', so they are left unchanged.
                        Query = "Update grpol set " &
                                "   transno=@transno, " &
                                "   openqty=qty, " &
                                "   lnstatus='POSTED' " &
                                "where transno='' " &
                                "       and lnstatus='' " &
                                "       and brcode=@brcode" &
                                "       and usercd=@usercd"
                        With command
                            .CommandText = Query
                            .CommandType = CommandType.Text
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                            .Parameters.AddWithValue("@brcode", CStr(Session("brcode")))
                            .Parameters.AddWithValue("@usercd", CStr(Session("usercd")))
                            .ExecuteNonQuery()
                        End With

                        ' Stamps active GRPO serial rows added by this user that have no transno
                        ' yet; unlike the line update, this filter does not include the branch
                        ' code.
                        Query = "Update serialtrans set " &
                                "   transno=@transno " &
                                "where transno='' " &
                                "        and fromModule = 'GRPO' " &
                                "       and isActive = '1' " &
                                "       and addedByUser=@usercd"
                        With command
                            .CommandText = Query
                            .CommandType = CommandType.Text
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                            .Parameters.AddWithValue("@usercd", CStr(Session("usercd")))
                            .ExecuteNonQuery()
                        End With

                        ' The commit makes the header, line and serial writes visible together;
                        ' the UI switching below runs only after the commit succeeds.
                        MainTrans.Commit()

                        ' The connection is released here on the success path; the Catch repeats
                        ' the same cleanup for the failure path.
                        da.Dispose()
                        command.Dispose()
                        MainConn.Close()

                        ' Once this is stored, the next call takes the update branch and targets
                        ' this draft number instead of generating a new one.
                        Session("grpotransNo") = txtTransNo.Text
                        ' Locks the header fields, the number and the transaction date, and marks
                        ' the form as Draft before the session is reinitialised and the record is
                        ' reloaded.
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
                        ' Printing is allowed for Draft, Closed and Open documents; because
                        ' lblStatus was just set to "Draft", this condition is always true in the
                        ' insert branch.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        btnCopyFrom.Enabled = False
                        btnClose.Visible = False

                        ' btnAddNew lives inside ActionPanel and is looked up by ID; TryCast
                        ' returns Nothing if the control is absent or is not a Button, and the
                        ' guard then skips it.
                        Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(btnAddNew) Then
                            btnAddNew.Visible = True
                        End If
                        ' Editing is offered only when there is no approval status yet or the
                        ' document was sent back "For Edit".
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If

                        ' Hides the search link with CSS, so the control stays on the page and can
                        ' be shown again later.
                        lnkSearchCustomer.Style("display") = "none"
                        PopulateItems()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False

                    Catch ex As Exception
                        ' Undoes the header insert and any line or serial stamping done so far, so
                        ' a partly saved draft never remains.
                        MainTrans.Rollback()
                        da.Dispose()
                        command.Dispose()
                        MainConn.Close()
                        ' Apostrophes are stripped from the exception text before it goes to the
                        ' popup; for example, "can't" is shown as "cant".
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try 'transact conn to db
                End If
            End While

        Else

            ' Update branch: no number is generated, and every statement below is keyed by the
            ' draft number held in the session.
            Dim MainConn As New MySqlConnection
            Dim command As New MySqlCommand
            Dim MainTrans As MySqlTransaction
            Dim da As New MySqlDataAdapter
            Dim ds As New DataSet

            MainConn = m.GetConnection(CStr(Session("dbName")))
            MainConn.Open()
            ' Same transactional setup as the insert branch, so the header update and both
            ' stamping statements commit or roll back as one unit.
            MainTrans = MainConn.BeginTransaction(IsolationLevel.ReadCommitted)

            With command
                .Connection = MainConn
                .Transaction = MainTrans
            End With

            Try

                'GRPO PART

                Query = "Update grpoh " &
                "Set " &
                "   brcode = @brcode, " &
                "   status = 'Draft', " &
                "   transDate = @transDate, " &
                "   deliveryDate = @deliveryDate, " &
                "   documentDate = @documentDate, " &
                "   vendorcode = @vendorcode, " &
                "   doctype = @doctype, " &
                "   vendorRefNo = @vendorRefNo, " &
                "   remarks = @remarks, " &
                "   totalBeforeDiscount = @totalBeforeDiscount, " &
                "   discount = @discount, " &
                "   freight = @freight, " &
                "   tax = @tax, " &
                "   totalPaymentDue = @totalPaymentDue, " &
                "   buyer = @buyer, " &
                "   PurchaseRequisition = @PurchaseRequisition, " &
                "   PurchaseOrderReference = @PurchaseOrderReference, " &
                "   paymentTerms = @paymentTerms, " &
                "   receivingSlip = @receivingSlip, " &
                "   currencyCode = @currencyCode, " &
                "   exchangerate = @exchangerate, " &
                "   dtLastModified  = now(), " &
                "   lastModifiedByUser = @lastModifiedByUser " &
                " where draftNo = @draftNo "
                ' The exchange rate gets no fallback to 1 here, so a non-numeric rate throws and
                ' the whole update is rolled back.
                With command
                    .CommandText = Query
                    .CommandType = CommandType.Text
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@brcode", CStr(Session("brcode")))
                    .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                    .Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                    .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                    .Parameters.AddWithValue("@vendorcode", Trim(txtVendorCode.Text))
                    .Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                    .Parameters.AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                    .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                    .Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalPaymentDue.Text))
                    .Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                    .Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                    .Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                    .Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                    .Parameters.AddWithValue("@buyer", txtBuyer.Text)
                    .Parameters.AddWithValue("@PurchaseRequisition", txtPurchaseRequisition.Text)
                    .Parameters.AddWithValue("@PurchaseOrderReference", txtPurchaseOrderReference.Text)
                    .Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                    .Parameters.AddWithValue("@receivingSlip", txtReceivingSlip.Text)
                    .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                    .Parameters.AddWithValue("@exchangerate", CDbl(txtExchangeRate.Text))
                    .Parameters.AddWithValue("@lastModifiedByUser", CStr(Session("usercd")))
                    ' The row is located by the session draft number rather than the textbox,
                    ' which was disabled after the first save.
                    .Parameters.AddWithValue("@draftNo", Trim(CStr(Session("grpotransNo"))))
                    .ExecuteNonQuery()
                End With

                ' Runs the same line stamping as the insert branch, so lines staged since the
                ' previous save now receive this draft number.
                Query = "Update grpol set " &
                        "   transno=@transno, " &
                        "   openqty=qty, " &
                        "   lnstatus='POSTED' " &
                        "where transno='' " &
                        "       and lnstatus='' " &
                        "       and brcode=@brcode" &
                        "       and usercd=@usercd"
                With command
                    .CommandText = Query
                    .CommandType = CommandType.Text
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@transno", Trim(CStr(Session("grpotransNo"))))
                    .Parameters.AddWithValue("@brcode", CStr(Session("brcode")))
                    .Parameters.AddWithValue("@usercd", CStr(Session("usercd")))
                    .ExecuteNonQuery()
                End With

                ' Serial rows staged since the previous save are attached to the same draft
                ' number.
                Query = "Update serialtrans set " &
                        "   transno=@transno " &
                        "where transno='' " &
                        "        and fromModule = 'GRPO' " &
                        "       and isActive = '1' " &
                        "       and addedByUser=@usercd"
                With command
                    .CommandText = Query
                    .CommandType = CommandType.Text
                    .Parameters.Clear()
                    .Parameters.AddWithValue("@transno", Trim(CStr(Session("grpotransNo"))))
                    .Parameters.AddWithValue("@usercd", CStr(Session("usercd")))
                    .ExecuteNonQuery()
                End With

                ' The commit comes before any UI change, so the form shows the saved state only
                ' when all three writes succeeded.
                MainTrans.Commit()

                da.Dispose()
                command.Dispose()
                MainConn.Close()

                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False
                ' In this branch the session is reinitialised before Session("stat") is set, the
                ' reverse of the insert branch.
                InitializeSession()
                Session("stat") = "Draft"
                ViewData()
                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False
                ' lblStatus is not assigned in this branch, so the check sees whatever value the
                ' label holds after ViewData.
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnClose.Visible = False
                btnCopyFrom.Enabled = False

                Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                If Not IsNothing(btnAddNew) Then
                    btnAddNew.Visible = True
                End If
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

                ' The edit-mode flag is cleared only in this branch, after a successful update.
                Session("EditMode") = "False" 'allows close alert message

            Catch ex As Exception
                ' Rolls back the header update and both stamping statements, so the stored draft
                ' stays as it was before this call.
                MainTrans.Rollback()
                da.Dispose()
                command.Dispose()
                MainConn.Close()
                ' The same message format as the insert branch is used, with apostrophes removed
                ' from the exception text.
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try 'transact conn to db
        End If
    End Sub

#End Region

End Class
