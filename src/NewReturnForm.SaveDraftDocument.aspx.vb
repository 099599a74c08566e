' Saves the return form as a draft in one MySQL transaction, and picks between inserting a new
' header row and updating the existing one by whether Session("transNo") holds a draft number. For
' a new draft it takes numbers from GenerateNewDraftNo until none matches an existing
' returnh.draftNo. It then inserts the header and stamps that number onto the current user's
' unassigned returnl lines. Both paths add custom columns from the CustomFields rows for
' g_TableName, reading each value from a pnlUDF control named after the row's aliasID. On commit
' the page becomes read-only and Session("stat") becomes Draft. On any exception the transaction
' is rolled back and the error is shown in a popup.
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls

Partial Public Class NewReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Expects the session to hold dbName, brcode and usercd, and the date, total and dropdown
    ''' controls to be filled; the insert path also stores the new number in Session("transNo") so
    ''' that later calls take the update path.
    ''' </summary>
    Public Sub SaveDraftDocument()
        Dim bp As New BasePage
        Dim strSQL As String = ""
        Dim ds As New System.Data.DataTable
        ' Loop flag that stays True while the candidate draft number is already taken.
        Dim isNotDuplicateKey As Boolean = True

        ' An empty Session("transNo") means no draft exists yet. In this late-bound comparison an
        ' unset session value (Nothing) also equals "", so a fresh session takes the insert path
        ' too.
        If Session("transNo") = "" Then
            txtTransNo.Text = GenerateNewDraftNo()
            ' The flag starts True, so the body runs at least once. It turns False only when a
            ' free number is found, and that same pass attempts the insert, so the loop ends after
            ' one insert attempt whether it commits or rolls back.
            Do Until isNotDuplicateKey = False
                ' Each candidate number is checked against existing headers; this check runs
                ' before, and outside, the transaction opened below.
                strSQL = "Select * From returnh where draftNo = '" & Trim(txtTransNo.Text) & "'"
                ds = bp.GetSQLQuery(strSQL, Session("dbName"))
                ' A matching row means the number is taken, so a new one is generated and checked
                ' on the next pass.
                If ds.Rows.Count > 0 Then
                    isNotDuplicateKey = True
                    txtTransNo.Text = GenerateNewDraftNo()
                Else
                    isNotDuplicateKey = False

                    Dim cn As New MySqlConnection
                    Dim cm As New MySqlCommand
                    Dim da As New MySqlDataAdapter
                    Dim ds2 As New DataSet

                    cn = bp.GetConnection(Session("dbName"))
                    cn.Open()
                    Dim trans As MySqlTransaction
                    ' One ReadCommitted transaction covers both the header insert and the line
                    ' update, so either both are kept or neither is.
                    trans = cn.BeginTransaction(IsolationLevel.ReadCommitted)
                    With cm
                        .Connection = cn
                        .Transaction = trans
                    End With
                    Try
                        ' A blank or non-numeric rate becomes 1 and is written back into the
                        ' textbox, so the later CDbl on it cannot fail and the page shows the
                        ' value that was saved.
                        If Not IsNumeric(txtExchangeRate.Text) Then
                            txtExchangeRate.Text = "1"
                        End If

                        Dim UDFVal As String = ""
                        Dim UDFHeader As String = ""
                        Dim dt As New DataTable
                        ' Each row describes one extra returnh column U_<aliasID>. dataType A
                        ' stores trimmed text and N stores a Double, while validationType N reads
                        ' a txtU_ textbox and V reads a cboU_ dropdown; rows with any other
                        ' dataType add nothing.
                        dt = CustomFields(g_TableName)
                        For Each row In dt.Rows
                            ' UDFHeader gets a column only for a row that adds a value to UDFVal.
                            Dim prevUDFVal As String = UDFVal

                            If row("dataType") = "A" Then
                                Select Case row("validationType")
                                    Case "N"
                                        ' The control is found by the txtU_<aliasID> naming rule.
                                        ' If it is missing, TryCast gives Nothing and reading Text
                                        ' throws, which the Catch turns into a rollback.
                                        Dim tb As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                        If Trim(UDFVal) = "" Then
                                            UDFVal = "@U_" & row("aliasID") & ","
                                        Else
                                            UDFVal = UDFVal & "@U_" & row("aliasID") & ","
                                        End If
                                        ' The parameter name matches the placeholder just appended
                                        ' to UDFVal, which keeps placeholders and parameters
                                        ' one-to-one.
                                        cm.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(tb.Text))
                                    Case "V"
                                        Dim dp As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                        If Trim(UDFVal) = "" Then
                                            UDFVal = "@U_" & row("aliasID") & ","
                                        Else
                                            UDFVal = UDFVal & "@U_" & row("aliasID") & ","
                                        End If
                                        cm.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(dp.SelectedValue))
                                End Select
                            ElseIf row("dataType") = "N" Then
                                Select Case row("validationType")
                                    Case "N"
                                        Dim tb As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                        ' A numeric field is included only when its text parses.
                                        ' Otherwise a popup names the field, with single quotes
                                        ' stripped from its description, and the column is left
                                        ' out of the insert while saving continues.
                                        If IsNumeric(tb.Text) Then
                                            If Trim(UDFVal) = "" Then
                                                UDFVal = "@U_" & row("aliasID") & ","
                                            Else
                                                UDFVal = UDFVal & "@U_" & row("aliasID") & ","
                                            End If
                                            cm.Parameters.AddWithValue("@U_" & row("aliasID"), CDbl(tb.Text))
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        End If
                                    Case "V"
                                        Dim dp As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                        ' The same rule applies to a numeric dropdown; these
                                        ' placeholders end in ", " rather than ",", and the SQL
                                        ' text accepts either.
                                        If IsNumeric(dp.SelectedValue) Then
                                            If Trim(UDFVal) = "" Then
                                                UDFVal = "@U_" & row("aliasID") & ", "
                                            Else
                                                UDFVal = UDFVal & "@U_" & row("aliasID") & ", "
                                            End If
                                            cm.Parameters.AddWithValue("@U_" & row("aliasID"), CDbl(dp.SelectedValue))
                                        Else
                                            ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        End If
                                End Select
                            End If
                            ' The header gets a column only when this row added a placeholder.
                            ' Example: valid fields aliasID 1 (A/N) and 2 (N/V) give UDFVal
                            ' "@U_1,@U_2, " and UDFHeader "U_1,U_2,". If field 2 were not numeric,
                            ' both would stop after field 1, keeping column and value counts
                            ' equal.
                            If UDFVal <> prevUDFVal Then
                                UDFHeader = UDFHeader & "U_" & row("aliasID") & ","
                            End If
                        Next

                        ' Custom columns and their placeholders are spliced in right after tax,
                        ' each ending in its own comma, so empty strings for both still leave
                        ' valid SQL. transno is stored empty and status is fixed to Draft.
                        strSQL = "Insert Into returnh ( " & _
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
                                 " tax, " & UDFHeader & _
                                 " totalPaymentDue, " & _
                                 " salesPerson, " & _
                                 " paymentTerms, " & _
                                 " currencyCode, " & _
                                 " exchangerate, " & _
                                 " dtAdded, " & _
                                 " addedByuser, " & _
                                 " returnType " & _
                                 " ) " & _
                                 "Values ( " & _
                                 " '', " & _
                                 " @draftNo, " & _
                                 " @brcode, " & _
                                 " 'Draft', " & _
                                 " @transDate, " & _
                                 " @deliveryDate, " & _
                                 " @documentDate, " & _
                                 " @customerCode, " & _
                                 " @docType, " & _
                                 " @customerRefNo, " & _
                                 " @remarks, " & _
                                 " @totalBeforeDiscount, " & _
                                 " @discount, " & _
                                 " @freight, " & _
                                 " @tax, " & UDFVal & _
                                 " @totalPaymentDue, " & _
                                 " @salesPerson, " & _
                                 " @paymentTerms, " & _
                                 " @currencyCode, " & _
                                 " @exchangeRate, " & _
                                 " now(), " & _
                                 " @userCd, " & _
                                 " @returnType " & _
                                 " ) "

                        ' This is the number that just passed the duplicate check above.
                        cm.Parameters.AddWithValue("@draftNo", Trim(txtTransNo.Text))
                        cm.Parameters.AddWithValue("@brcode", Convert.ToString(Session("brcode")))
                        ' CDate parses the text using the server culture, and the date is sent as
                        ' a yyyy-MM-dd string; an unparsable date throws and the whole save rolls
                        ' back.
                        cm.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                        cm.Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                        cm.Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                        cm.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                        cm.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                        cm.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                        cm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        ' CDbl throws on blank or non-numeric totals, which also rolls back;
                        ' unlike the exchange rate, these are not defaulted.
                        cm.Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                        cm.Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                        cm.Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                        cm.Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                        cm.Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                        cm.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                        cm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                        cm.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                        cm.Parameters.AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                        cm.Parameters.AddWithValue("@userCd", Convert.ToString(Session("usercd")))
                        cm.Parameters.AddWithValue("@returnType", cboReturnType.SelectedValue)

                        cm.CommandText = strSQL
                        cm.CommandType = CommandType.Text
                        cm.ExecuteNonQuery()

                        ' The same command object is reused, so its parameters are cleared before
                        ' @brcode and @userCd are declared again for the next statement.
                        cm.Parameters.Clear()
                        ' Claims this user's pending lines in the branch. Rows whose transno and
                        ' lnstatus are still empty get the draft number, openqty is reset to qty
                        ' and lnstatus becomes POSTED, so a later save no longer matches them.
                        strSQL = "Update returnl set " & _
                                 "   transno=@transNo, " & _
                                 "   openqty=qty, " & _
                                 "   lnstatus='POSTED' where transno='' " & _
                                 "       and lnstatus='' " & _
                                 "       and brcode=@brcode" & _
                                 "       and usercd=@userCd"
                        cm.Parameters.AddWithValue("@transNo", Trim(txtTransNo.Text))
                        cm.Parameters.AddWithValue("@brcode", Convert.ToString(Session("brcode")))
                        cm.Parameters.AddWithValue("@userCd", Convert.ToString(Session("usercd")))
                        cm.CommandText = strSQL
                        cm.CommandType = CommandType.Text
                        cm.ExecuteNonQuery()

                        ' Commits only after both statements succeed; cleanup is done here because
                        ' the Catch does its own.
                        trans.Commit()
                        da.Dispose()
                        cm.Dispose()
                        cn.Close()

                        Dim btnAddNew As Button


                        ' Storing the number sends the next call of this method into the update
                        ' branch for the same draft.
                        Session("transNo") = txtTransNo.Text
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
                        ' lblStatus was just set to Draft, so on this path printing is enabled.
                        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                            btnPrints.Disabled = False
                        Else
                            btnPrints.Disabled = True
                        End If
                        btnCopyFrom.Enabled = False
                        btnClose.Visible = False
                        ' btnAddNew is looked up inside ActionPanel and may be absent, hence the
                        ' TryCast and the Nothing check.
                        btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(btnAddNew) Then
                            btnAddNew.Visible = True
                        End If
                        ' Edit stays available only while no approval status is set or the status
                        ' is For Edit.
                        If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If
                        ' Hidden through CSS so the customer cannot be picked again on the
                        ' read-only form.
                        lnkSearchCustomer.Style("display") = "none"
                        PopulateItems()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                        EnableDisableGvList(False)
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False
                    Catch ex As Exception
                        ' Rolling back undoes the header insert and the line update together.
                        trans.Rollback()
                        da.Dispose()
                        cm.Dispose()
                        cn.Close()

                        ' Single quotes are removed from the exception text before it goes into
                        ' the popup.
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            Loop
        Else
            ' A non-empty Session("transNo") means the draft already exists. Its header is updated
            ' in place by draftNo, and no new number is generated.
            Dim cn As New MySqlConnection
            Dim cm As New MySqlCommand
            Dim da As New MySqlDataAdapter
            Dim ds2 As New DataSet

            cn = bp.GetConnection(Session("dbName"))
            cn.Open()
            Dim trans As MySqlTransaction
            ' The header update runs in its own ReadCommitted transaction on a new connection.
            trans = cn.BeginTransaction(IsolationLevel.ReadCommitted)
            With cm
                .Connection = cn
                .Transaction = trans
            End With
            Try
                If Not IsNumeric(txtExchangeRate.Text) Then
                    txtExchangeRate.Text = "1"
                End If

                ' Here UDFVal holds assignments such as "U_1 = @U_1," rather than placeholders, so
                ' no separate header list is needed. The same control lookup, numeric check and
                ' skip rules as the insert path apply.
                Dim UDFVal As String = ""
                Dim dt As New DataTable
                dt = CustomFields(g_TableName)
                For Each row In dt.Rows
                    If row("dataType") = "A" Then
                        Select Case row("validationType")
                            Case "N"
                                Dim tb As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If Trim(UDFVal) = "" Then
                                    UDFVal = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                Else
                                    UDFVal = UDFVal & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                End If
                                cm.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(tb.Text))
                            Case "V"
                                Dim dp As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If Trim(UDFVal) = "" Then
                                    UDFVal = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                Else
                                    UDFVal = UDFVal & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                End If
                                cm.Parameters.AddWithValue("@U_" & row("aliasID"), Trim(dp.SelectedValue))
                        End Select
                    ElseIf row("dataType") = "N" Then
                        Select Case row("validationType")
                            Case "N"
                                Dim tb As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If IsNumeric(tb.Text) Then
                                    If Trim(UDFVal) = "" Then
                                        UDFVal = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                    Else
                                        UDFVal = UDFVal & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ","
                                    End If
                                    cm.Parameters.AddWithValue("@U_" & row("aliasID"), CDbl(tb.Text))
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                End If
                            Case "V"
                                Dim dp As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If IsNumeric(dp.SelectedValue) Then
                                    If Trim(UDFVal) = "" Then
                                        UDFVal = "U_" & row("aliasID") & " = @U_" & row("aliasID") & ", "
                                    Else
                                        UDFVal = UDFVal & "U_" & row("aliasID") & " = @U_" & row("aliasID") & ", "
                                    End If
                                    cm.Parameters.AddWithValue("@U_" & row("aliasID"), CDbl(dp.SelectedValue))
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                End If
                        End Select
                    End If
                Next

                ' Assignments are spliced in after tax with trailing commas, so an empty UDFVal
                ' still gives valid SQL. The modified-by columns are set, and transno, draftNo and
                ' the added-by columns are left as stored.
                strSQL = "Update returnh Set " & _
                         "   brcode = @brcode, " & _
                         "   status = 'Draft', " & _
                         "   transDate = @transDate, " & _
                         "   deliveryDate = @deliveryDate, " & _
                         "   documentDate = @documentDate, " & _
                         "   customercode = @customerCode, " & _
                         "   doctype = @docType, " & _
                         "   customerRefNo = @customerRefNo, " & _
                         "   remarks = @remarks, " & _
                         "   totalBeforeDiscount = @totalBeforeDiscount, " & _
                         "   discount = @discount, " & _
                         "   freight = @freight, " & _
                         "   tax = @tax, " & UDFVal & _
                          "   totalPaymentDue = @totalPaymentDue, " & _
                         "   salesPerson = @salesPerson, " & _
                         "   paymentTerms = @paymentTerms, " & _
                         "   currencyCode = @currencyCode, " & _
                         "   exchangerate = @exchangeRate, " & _
                         "   dtLastModified  = now(), " & _
                         "   lastModifiedByUser = @userCd, " & _
                         "   returnType = @returnType " & _
                         " where draftNo = @draftNo "

                cm.Parameters.AddWithValue("@brcode", Convert.ToString(Session("brcode")))
                cm.Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                cm.Parameters.AddWithValue("@deliveryDate", Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd"))
                cm.Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                cm.Parameters.AddWithValue("@customerCode", Trim(txtCustomerCode.Text))
                cm.Parameters.AddWithValue("@docType", cboDocType.SelectedValue)
                cm.Parameters.AddWithValue("@customerRefNo", Trim(txtCustomerRefNo.Text))
                cm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                cm.Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalBeforeDiscount.Text))
                cm.Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                cm.Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                cm.Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                cm.Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                cm.Parameters.AddWithValue("@salesPerson", cbosalesPerson.SelectedValue)
                cm.Parameters.AddWithValue("@paymentTerms", cboPaymentTerms.SelectedValue)
                cm.Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                cm.Parameters.AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                cm.Parameters.AddWithValue("@userCd", Convert.ToString(Session("usercd")))
                cm.Parameters.AddWithValue("@returnType", cboReturnType.SelectedValue)
                ' The row is matched by the draft number held in the session, not by
                ' txtTransNo.Text.
                cm.Parameters.AddWithValue("@draftNo", Trim(Session("transNo")))

                cm.CommandText = strSQL
                cm.CommandType = CommandType.Text
                cm.ExecuteNonQuery()

                strSQL = "Update returnl set " & _
                         "   transno='" & Trim(txtTransNo.Text) & "', " & _
                         "   openqty=qty, " & _
                         "   lnstatus='POSTED' where transno='' " & _
                         "       and lnstatus='' " & _
                         "       and brcode='" & Session("brcode") & "'" & _
                         "       and usercd='" & Session("usercd") & "'"

                ' The commit keeps the header update; the form is then switched to read-only as on
                ' the insert path.
                trans.Commit()
                da.Dispose()
                cm.Dispose()
                cn.Close()
                Dim btnAddNew As Button

                EnableFields(False)
                txtTransNo.Enabled = False
                txtTransDate.Enabled = False

                ' lblStatus is not assigned in this branch, so the print check below reads
                ' whatever value the label holds after ViewData.
                InitializeSession()
                Session("stat") = "Draft"
                ViewData()
                GetPrintLayout()

                btnPost.Visible = False
                btnSaveAsDraft.Visible = False
                btnCancel.Visible = False
                ' Printing is enabled only for the Draft, Closed and Open statuses; any other
                ' label text disables it.
                If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                    btnPrints.Disabled = False
                Else
                    btnPrints.Disabled = True
                End If
                btnClose.Visible = False
                btnCopyFrom.Enabled = False
                btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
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
                ' EditMode is set to "False" only on this update path.
                Session("EditMode") = "False"
            Catch ex As Exception
                ' The rollback discards the header update; the Catch changes no controls and only
                ' shows the error popup.
                trans.Rollback()
                da.Dispose()
                cm.Dispose()
                cn.Close()

                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            End Try
        End If
    End Sub
End Class
