' Posts an annual procurement plan, meaning its header and its item lines, to MySQL in a single
' transaction when the post button is clicked. The path depends on the session's transaction
' number. If there is none, a new header row is inserted and this user's unassigned lines for the
' branch are claimed. Otherwise the session value is treated as a draft number: the header
' carrying it gets a newly generated transaction number, and its lines are moved to that number.
' Both paths first loop until the number in txtTransNo is unused in the header table, then commit,
' lock the form and swap the action buttons; any failure rolls back and shows an error popup.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class AnnualProcurementPlanForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Nothing runs unless ValidateFields returns True, so a failed validation leaves the page
    ''' exactly as it was.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        ' The BasePage instance only serves as the helper for the lookup query and for opening the
        ' connection that the transaction uses.
        Dim ari As New BasePage

        'For Posting Transaction     
        If ValidateFields() = True Then
            Dim strSQL As String = ""
            ' An unset session value is Nothing, and Nothing = "" is True in VB, so a missing
            ' value also selects the new-record path.
            If Session("transNo") = "" Then
                Dim dt As New DataTable
                Dim AddTransNo As Boolean = True
                ' The loop ends after a single write attempt, because the flag is cleared as soon
                ' as an unused number is found, whether the write then succeeds or fails.
                While AddTransNo = True
                    ' Backslashes and apostrophes are doubled so the trimmed number fits inside
                    ' the quoted MySQL literal of this concatenated query.
                    strSQL = "Select * From AProcurementh where transNo = '" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "'"
                    dt = ari.GetSQLQuery(strSQL, Session("dbName"))
                    ' A matching header row means the number is already taken, so a fresh one is
                    ' generated and checked again on the next pass.
                    If dt.Rows.Count > 0 Then
                        AddTransNo = True
                        txtTransNo.Text = GenerateNewTransNo()
                    Else
                        ' The uniqueness check above used its own query before this connection was
                        ' opened, so it is not part of the transaction below.
                        AddTransNo = False
                        Dim mysqlConn As New MySql.Data.MySqlClient.MySqlConnection
                        Dim mysqlCmd As New MySql.Data.MySqlClient.MySqlCommand
                        Dim mysqlTran As MySql.Data.MySqlClient.MySqlTransaction
                        Dim mysqlAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter
                        Dim ds As New DataSet


                        mysqlConn = ari.GetConnection(Session("dbName"))
                        mysqlConn.Open()
                        ' Header insert and line update share this ReadCommitted transaction, so
                        ' either both are kept or neither is.
                        mysqlTran = mysqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
                        With mysqlCmd
                            .Connection = mysqlConn
                            .Transaction = mysqlTran
                        End With


                        Try

                            ' A blank or non-numeric exchange rate becomes 1 before it is bound;
                            ' the other amount fields get no such default and CDbl throws on them,
                            ' which lands in the Catch.
                            If IsNumeric(txtExchangeRate.Text) = False Then
                                txtExchangeRate.Text = "1"
                            End If
                            ' The status is fixed to 'For Approval' and dtAdded is taken from the
                            ' MySQL server clock through now(), not from the web server.
                            strSQL = "Insert Into AProcurementh " & _
                                    "( " & _
                                    " transno, " & _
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
                                    " ) " & _
                                    "Values " & _
                                    "( " & _
                                    " @transNo, " & _
                                    " @brcode, " & _
                                    " 'For Approval', " & _
                                    " @transDate, " & _
                                    " @deliveryDate, " & _
                                    " @documentDate, " & _
                                    " @vendorCode, " & _
                                    " @docType, " & _
                                    " @vendorRefNo, " & _
                                    " @remarks, " & _
                                    " @totalBeforeDiscount, " & _
                                    " @discount, " & _
                                    " @freight, " & _
                                    " @tax, " & _
                                    " @totalPaymentDue, " & _
                                    " @buyer, " & _
                                    " @budgetYear, " & _
                                    " @paymentTerms, " & _
                                    " @currencyCode, " & _
                                    " @exchangeRate, " & _
                                    " now(), " & _
                                    " @userCd " & _
                                    " ) "

                            ' The parameter set is cleared only here, so the line update further
                            ' down reuses @transNo, @brcode and @userCd from this same collection.
                            With mysqlCmd.Parameters
                                .Clear()
                                .AddWithValue("@transNo", Trim(txtTransNo.Text))
                                ' Appending "" turns a missing session value into an empty string
                                ' rather than Nothing.
                                .AddWithValue("@brcode", Session("brcode") & "")
                                ' CDate reads the text under the current culture and the result is
                                ' rebound as a yyyy-MM-dd string; unparseable text throws and
                                ' rolls everything back.
                                .AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                                .AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                                .AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                                .AddWithValue("@vendorCode", Trim(txtVendorCode.Text))
                                .AddWithValue("@docType", cboDocType.SelectedValue)
                                .AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                                .AddWithValue("@remarks", Trim(txtRemarks.Text))
                                .AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                                .AddWithValue("@discount", CDbl(txtDiscount.Text))
                                .AddWithValue("@freight", CDbl(txtFreight.Text))
                                .AddWithValue("@tax", CDbl(txtTax.Text))
                                .AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                                .AddWithValue("@buyer", txtBuyer.Text)
                                .AddWithValue("@budgetYear", cboBudgetYear.SelectedValue)
                                .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                                .AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                                .AddWithValue("@userCd", Session("usercd") & "")
                            End With

                            With mysqlCmd
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With

                            ' Claims the lines this user entered for this branch that still have
                            ' an empty transno and lnstatus, stamps them with the new number,
                            ' marks them POSTED and sets openqty to their full qty.
                            strSQL = "Update AProcurementl set " + _
                                        "   transno=@transNo, " + _
                                        "   openqty=qty, " + _
                                        "   lnstatus='POSTED' " + _
                                        "where transno=''  " + _
                                        "      and lnstatus=''  " + _
                                        "      and brcode=@brcode" + _
                                        "      and usercd=@userCd"

                            With mysqlCmd
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With

                            ' Commit happens only after both statements succeed; the UI changes
                            ' below run only on this success path.
                            mysqlTran.Commit()

                            mysqlAdapter.Dispose()
                            mysqlCmd.Dispose()
                            mysqlConn.Close()
                           
                            ' The session now holds the committed number, so later code on the
                            ' page sees this record as an existing transaction.
                            Session("transNo") = txtTransNo.Text
                            EnableFields(False)
                            txtTransNo.Enabled = False
                            txtTransDate.Enabled = False
                            ' The label shows "Posted" here, while the header row itself was
                            ' written with status 'For Approval'.
                            lblStatus.Text = "Posted"
                            
                            ' Session setup and the data reload run after the commit, so ViewData
                            ' sees the rows just written.
                            InitializeSession()
                            ViewData()
                            
                            ' After posting, only Print, Add New and Approved stay visible;
                            ' editing, saving, cancelling and closing are hidden.
                            btnSaveAsDraft.Text = "Save as Draft"
                            btnPost.Visible = False
                            btnSaveAsDraft.Visible = False
                            btnCancel.Visible = False
                            btnPrint.Visible = True
                            btnClose.Visible = False
                            btnAddNew.Visible = True
                            btnEdit.Visible = False
                            btnApproved.Visible = True
                            ' The customer search link is hidden through CSS display rather than
                            ' Visible, so it stays in the rendered markup.
                            lnkSearchCustomer.Style("display") = "none"

                            'refresh table
                            PopulateItems()
                
                            ShowPopupMessage("Record Successfully Saved!", "Saved!")
                            ' The item grid and its edit buttons are disabled so posted lines
                            ' cannot be changed from this view.
                            EnableDisableGvList(False)
                            btnApplyChanges.Enabled = False
                            btnEditList.Enabled = False
                        Catch ex As Exception
                            ' Any exception after BeginTransaction, such as a bad date, a bad
                            ' amount or a failed statement, undoes both writes before the
                            ' connection is closed.
                            mysqlTran.Rollback()

                            mysqlAdapter.Dispose()
                            mysqlCmd.Dispose()
                            mysqlConn.Close()
                            ' Apostrophes are removed from the exception text before it is passed
                            ' to the popup; the form's fields and buttons are left as they were.
                            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                        End Try
                    End If
                End While
            Else
                ' In this branch the session value is a draft number, and the record is being
                ' promoted from draft to a real transaction.
                Dim dt As New DataTable
                Dim AddTransNo As Boolean = True
                ' A new number is always generated first, so whatever was in txtTransNo is
                ' replaced even if it was unused.
                txtTransNo.Text = GenerateNewTransNo()
                ' Same uniqueness loop as the new-record path: regenerate until no header row has
                ' this transNo, then write once.
                While AddTransNo = True
                    strSQL = "Select * From AProcurementh where transNo = '" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "'"
                    dt = ari.GetSQLQuery(strSQL, Session("dbName"))
                    If dt.Rows.Count > 0 Then
                        AddTransNo = True
                        txtTransNo.Text = GenerateNewTransNo()
                    Else
                        AddTransNo = False
                        Dim mysqlConn As New MySql.Data.MySqlClient.MySqlConnection
                        Dim mysqlCmd As New MySql.Data.MySqlClient.MySqlCommand
                        Dim mysqlTran As MySql.Data.MySqlClient.MySqlTransaction
                        Dim mysqlAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter
                        Dim ds As New DataSet

                        mysqlConn = ari.GetConnection(Session("dbName"))
                        mysqlConn.Open()
                        mysqlTran = mysqlConn.BeginTransaction(IsolationLevel.ReadCommitted)
                        With mysqlCmd
                            .Connection = mysqlConn
                            .Transaction = mysqlTran
                        End With


                        Try

                            If IsNumeric(txtExchangeRate.Text) = False Then
                                txtExchangeRate.Text = "1"
                            End If
                            ' The header is found by draftNo rather than transNo, and its transNo
                            ' is overwritten with the fresh number; status becomes 'For Approval'
                            ' and the modification time comes from now().
                            strSQL = "Update AProcurementh Set " + _
                                            "    transNo = @transNo, " + _
                                            "    status = 'For Approval', " + _
                                            "    transDate = @transDate, " + _
                                            "    deliveryDate = @deliveryDate, " + _
                                            "    documentDate = @documentDate, " + _
                                            "    vendorcode = @vendorCode, " + _
                                            "    doctype = @docType, " + _
                                            "    vendorRefNo = @vendorRefNo, " + _
                                            "    remarks = @remarks, " + _
                                            "    totalBeforeDiscount = @totalBeforeDiscount, " + _
                                            "    discount = @discount, " + _
                                            "    freight = @freight, " + _
                                            "    tax = @tax, " + _
                                            "    totalPaymentDue = @totalPaymentDue, " + _
                                            "    buyer = @buyer, " + _
                                            "    budgetYear = @budgetYear, " + _
                                            "    paymentTerms = @paymentTerms, " + _
                                            "    currencyCode = @currencyCode, " + _
                                            "    exchangerate = @exchangeRate, " + _
                                            "    dtLastModified  = now(), " + _
                                            "    lastModifiedByUser = @userCd " + _
                                            " where draftNo = @draftNo "

                            ' As in the insert path, the cleared collection also feeds the line
                            ' update, which needs @transNo and @draftNo.
                            With mysqlCmd.Parameters
                                .Clear()
                                .AddWithValue("@transNo", Trim(txtTransNo.Text))
                                .AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                                .AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                                .AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                                .AddWithValue("@vendorCode", Trim(txtVendorCode.Text))
                                .AddWithValue("@docType", cboDocType.SelectedValue)
                                .AddWithValue("@vendorRefNo", Trim(txtVendorRefNo.Text))
                                .AddWithValue("@remarks", Trim(txtRemarks.Text))
                                .AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                                .AddWithValue("@discount", CDbl(txtDiscount.Text))
                                .AddWithValue("@freight", CDbl(txtFreight.Text))
                                .AddWithValue("@tax", CDbl(txtTax.Text))
                                .AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                                .AddWithValue("@buyer", txtBuyer.Text)
                                .AddWithValue("@budgetYear", cboBudgetYear.SelectedValue)
                                .AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                                .AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                                .AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                                .AddWithValue("@userCd", Session("usercd") & "")
                                ' The draft number is read from the session and trimmed, not from
                                ' the text box, which by now holds the new number.
                                .AddWithValue("@draftNo", Trim(Session("transNo")))
                            End With
            
                            With mysqlCmd
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With


                            ' The draft's lines are found by their transno still equal to the
                            ' draft number, then renumbered, marked POSTED and opened for their
                            ' full qty; unlike the insert path, branch and user are not checked.
                            strSQL = "Update AProcurementl set " + _
                                        "   transno=@transNo, " + _
                                        "   openqty=qty, " + _
                                        "   lnstatus='POSTED' " + _
                                        "where transno=@draftNo "

                            With mysqlCmd
                                .CommandText = strSQL
                                .CommandType = CommandType.Text
                                .ExecuteNonQuery()
                            End With


                            ' Both updates become permanent together here; a failure in either one
                            ' goes to the Catch and rolls back.
                            mysqlTran.Commit()

                            mysqlAdapter.Dispose()
                            mysqlCmd.Dispose()
                            mysqlConn.Close()

                            ' The session switches from the draft number to the new transaction
                            ' number, so a later click would no longer match the draft row.
                            Session("transNo") = txtTransNo.Text

                            EnableFields(False)
                            txtTransNo.Enabled = False
                            txtTransDate.Enabled = False
                            ' This path labels the record "For Approval", matching the status
                            ' written to the header.
                            lblStatus.Text = "For Approval"
                           
                          
                            InitializeSession()

                            ViewData()

                            ' Button layout matches the new-record path: Print, Add New and
                            ' Approved remain, the rest are hidden.
                            btnPost.Visible = False
                            btnSaveAsDraft.Text = "Save as Draft"
                            btnSaveAsDraft.Visible = False
                            btnCancel.Visible = False
                            btnPrint.Visible = True
                            btnClose.Visible = False
                            btnAddNew.Visible = True
                            btnEdit.Visible = False
                            btnApproved.Visible = True
                            lnkSearchCustomer.Style("display") = "none"
                            'refresh table
                            PopulateItems()

                            ShowPopupMessage("Record Successfully Saved!", "Saved!")
                            EnableDisableGvList(False)
                            btnApplyChanges.Enabled = False
                            btnEditList.Enabled = False
                        Catch ex As Exception
                            ' Rolling back here leaves both the header and the lines still on the
                            ' draft number, so the draft can be posted again.
                            mysqlTran.Rollback()
                
                            mysqlAdapter.Dispose()
                            mysqlCmd.Dispose()
                            mysqlConn.Close()
                            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                        End Try
                    End If
                End While
            End If
        End If
    End Sub

End Class
