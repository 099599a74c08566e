' Posts a purchase quotation. The code checks the page, then writes a header row with its
' user-defined field values. In the same MySQL transaction it attaches the user's pending line
' rows, and afterwards it switches the page to a read-only posted view. btnPost_Click runs
' ValidateFields first and calls GenerateNewTransNo whenever the typed transaction number already
' exists in the header table. GetItem and GetItemBySerial look up an item and fill the line-entry
' boxes. Pending lines are rows with an empty transno and lnstatus for the session's branch and
' user code, and both validation and posting select lines with that same filter.
Imports System.Drawing
Imports BeldeTix.clsCore
Imports BeldeTix.clsCoreUIUtils
Imports VB = Microsoft.VisualBasic
Imports MySql.Data.MySqlClient
Imports System.Web.Services
Imports System.Web.Script.Services
Imports BeldeTix.clsCorev2
Imports System.IO.Compression
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Drawing.Imaging

Partial Public Class PurchaseQuotationForm
    Inherits System.Web.UI.Page

#Region "Methods"
    ''' <summary>
    ''' Validation runs first and writes nothing to the database. The header insert and the line
    ''' update then run as one transaction, and the page is refreshed only after the commit
    ''' succeeds.
    ''' </summary>
    Protected Sub btnPost_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPost.Click
        Dim mSQL As String
        Dim dtTrans As New DataTable
        Dim mModel As New BasePage
        Dim exitfor As Boolean = False

        If ValidateFields() = False Then
            Exit Sub
        End If

        'MODIFY RECORD THAT IS FOR POSTING####
        mSQL = ""
        dtTrans = New DataTable

        exitfor = True
        ' The loop repeats only while the current number is already used by a header row. Each
        ' repeat replaces txtTransNo with a freshly generated number and checks it again.
        While exitfor = True
            mSQL = "Select * From PurchaseQuotationh where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
            dtTrans = mModel.GetSQLQuery(mSQL, Session("dbName"))
            If dtTrans.Rows.Count > 0 Then
                exitfor = True
                ' If this branch already has a header ending in 000041, the textbox becomes the
                ' next number, ending in 000042, and the next pass checks that number.
                txtTransNo.Text = GenerateNewTransNo()
            Else
                ' Once the number is free, the insert is attempted exactly once and the loop ends
                ' afterwards, whether the attempt succeeded or failed.
                exitfor = False

                Dim mConn As New MySqlConnection
                Dim mCmd As New MySqlCommand
                Dim mDA As New MySqlDataAdapter
                Dim mTrans As MySqlTransaction
                Dim mSQLForAddON As String
                Dim mCols As String
                Dim mColsV As String
                Dim g_dtUDF As New DataTable

                mConn = mModel.GetConnection(Session("dbName"))
                mConn.Open()
                ' Both the header insert and the line update share this transaction, so a failure
                ' in either leaves neither change in place.
                mTrans = mConn.BeginTransaction(IsolationLevel.ReadCommitted)

                With mCmd
                    .Connection = mConn
                    .Transaction = mTrans
                End With
                Dim mDS As New DataSet

                Try
                    'Add Fields Here
                    mSQLForAddON = ""
                    mCols = ""
                    mColsV = ""
                    g_dtUDF = New DataTable
                    ' Each custom-field row gives aliasID, dataType, validationType and descr,
                    ' which drive the extra U_ columns and the values read from the controls in
                    ' pnlUDF.
                    g_dtUDF = CustomFields(g_TableName)

                    For Each r In g_dtUDF.Rows
                        ' Every entry ends with a comma. For example, aliases Color and Grade give
                        ' "U_Color,U_Grade,", which fits directly before totalPaymentDue in the
                        ' column list.
                        If Trim(mCols) = "" Then
                            mCols = "U_" & r("aliasID") & ","
                        Else
                            mCols = mCols & "U_" & r("aliasID") & ","
                        End If

                        ' For text fields (A), the value is escaped and quoted. Validation type N
                        ' reads the textbox named txtU_ plus the alias, and V reads the selected
                        ' value of the dropdown named cboU_ plus the alias.
                        If r("dataType") = "A" Then
                            Select Case r("validationType")
                                Case "N"
                                    Dim tb As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                    If Trim(mColsV) = "" Then
                                        mColsV = "'" & Trim(MySqlHelper.EscapeString(tb.Text)) & "',"
                                    Else
                                        mColsV = mColsV & "'" & Trim(MySqlHelper.EscapeString(tb.Text)) & "',"
                                    End If
                                Case "V"
                                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                    If Trim(mColsV) = "" Then
                                        mColsV = "'" & Trim(MySqlHelper.EscapeString(cbo.SelectedValue)) & "',"
                                    Else
                                        mColsV = mColsV & "'" & Trim(MySqlHelper.EscapeString(cbo.SelectedValue)) & "',"
                                    End If
                                Case Else
                            End Select
                        ElseIf r("dataType") = "N" Then
                            Select Case r("validationType")
                                Case "N"
                                    Dim tb As TextBox = TryCast(pnlUDF.FindControl("txtU_" & r("aliasID")), TextBox)
                                    ' Numeric fields must parse before they are added. Otherwise
                                    ' the thrown message reaches the Catch below, so the
                                    ' transaction is rolled back and the user sees the field's
                                    ' description.
                                    If IsNumeric(tb.Text) Then
                                        If Trim(mColsV) = "" Then
                                            mColsV = "'" & CDbl(tb.Text) & "',"
                                        Else
                                            mColsV = mColsV & "'" & CDbl(tb.Text) & "',"
                                        End If
                                    Else
                                        Throw New Exception("Please enter a valid numeric value for " & Replace(r("descr"), "'", ""))
                                    End If
                                Case "V"
                                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & r("aliasID")), DropDownList)
                                    ' A numeric dropdown's selected value passes the same numeric
                                    ' check as a numeric textbox.
                                    If IsNumeric(cbo.SelectedValue) Then
                                        If Trim(mColsV) = "" Then
                                            mColsV = "'" & CDbl(cbo.SelectedValue) & "', "
                                        Else
                                            mColsV = mColsV & "'" & CDbl(cbo.SelectedValue) & "', "
                                        End If
                                    Else
                                        Throw New Exception("Please enter a valid numeric value for " & Replace(r("descr"), "'", ""))
                                    End If
                                Case Else
                            End Select
                        Else

                        End If

                    Next

                    ' Dates are parsed from the textboxes and reformatted as yyyy-MM-dd for MySQL.
                    ' CDbl or CDate on bad input throws into the Catch. Every new header starts
                    ' with status Open and the server time from now().
                    mSQL = "Insert Into PurchaseQuotationh ( transno,  brcode,  status,  transDate,  deliveryDate,  documentDate,  vendorcode,  doctype,  vendorRefNo,  remarks,  totalBeforeDiscount,  discount,  freight,  tax, " & mCols & " totalPaymentDue,  buyer,  paymentTerms,  currencyCode,  exchangerate,  dtAdded,  addedByuser  ) Values (  '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "',  '" & Session("brcode") & "', " &
                            " 'Open', " &
                            " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " &
                            " '" & Format(CDate(txtDeliveryDate.Text), "yyyy-MM-dd") & "', " &
                            " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " &
                            " '" & MySqlHelper.EscapeString(Trim(txtvendorCode.Text)) & "', " &
                            " '" & MySqlHelper.EscapeString(cboDocType.SelectedValue) & "', " &
                            " '" & MySqlHelper.EscapeString(Trim(txtvendorRefNo.Text)) & "', " &
                            " '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', " &
                            " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                            " '" & CDbl(txtDiscount.Text) & "', " &
                            " '" & CDbl(txtFreight.Text) & "', " &
                            " '" & CDbl(txtTax.Text) & "', " & mColsV &
                            " '" & CDbl(txtTotalPaymentDue.Text) & "', " &
                            " '" & Trim(MySqlHelper.EscapeString(txtBuyer.Text)) & "', " &
                            " '" & MySqlHelper.EscapeString(cboPaymentTerms.SelectedValue) & "', " &
                            " '" & MySqlHelper.EscapeString(cboCurrency.SelectedValue) & "', " &
                            " '" & CDbl(txtExchangeRate.Text) & "', " &
                            " now(), " &
                            " '" & Session("usercd") & "' " &
                            " ) "
                    mCmd.CommandText = mSQL
                    mCmd.CommandType = CommandType.Text
                    mCmd.ExecuteNonQuery()

                    ' This claims every pending line for this branch and user. It stamps each line
                    ' with the header number, sets openQty equal to qty and marks it POSTED. Lines
                    ' from other users or branches are left untouched.
                    mSQL = "Update PurchaseQuotationl set " &
                                "   transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " &
                                "   openQty=qty, " &
                                "   lnstatus='POSTED' where transno='' " &
                                "       and lnstatus='' " &
                                "       and brcode='" & Session("brcode") & "'" &
                                "       and usercd='" & Session("usercd") & "' "
                    mCmd.CommandText = mSQL
                    mCmd.CommandType = CommandType.Text
                    mCmd.ExecuteNonQuery()

                    ' The commit happens only after both statements succeed. The connection is
                    ' closed on this path and on the Catch path.
                    mTrans.Commit()
                    mDA.Dispose()
                    mCmd.Dispose()
                    mConn.Close()

                    ' Session transNo is set before InitializeSession and ViewData run, so the
                    ' reload works from the posted number instead of pending lines.
                    Session("transNo") = txtTransNo.Text
                    EnableFields(False)

                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False
                    lblStatus.Text = "Posted"

                    InitializeSession()
                    ViewData()

                    ' Posting and cancelling are hidden and printing and new-entry actions are
                    ' shown, so a posted quotation cannot be posted again from this page.
                    btnPost.Visible = False
                    btnCancel.Visible = False
                    btnPrint.Visible = True
                    btnClose.Visible = True
                    btnAddNew.Visible = True
                    lnkSearchvendor.Style.Item("display") = "none"
                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False
                    PopulateItems()
                    EnableDisableGvList(False)
                    ShowPopupMessage("Record Successfully Saved!", "Saved!")

                Catch ex As Exception
                    ' Apostrophes are removed from the exception text before it is passed to the
                    ' popup.
                    mTrans.Rollback()
                    mDA.Dispose()
                    mCmd.Dispose()
                    mConn.Close()
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try
            End If

        End While
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order, and the first one that fails shows its popup and returns
    ''' False. A True result means the list has been applied, the dates are valid and not in the
    ''' future, a vendor is filled in and at least one line exists.
    ''' </summary>
    Function ValidateFields() As Boolean
        ' While Apply Changes is still enabled, the grid holds edits that have not been finalized,
        ' so posting is refused.
        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If

        If IsDate(txtTransDate.Text) = False Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        End If

        ' DateDiff counts days from the entered date to today, so a later date gives a negative
        ' number. A transaction date of tomorrow gives -1 and is rejected, while today gives 0 and
        ' passes.
        If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            Return False
        End If

        If IsDate(txtDeliveryDate.Text) = False Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        End If

        If IsDate(txtDocumentDate.Text) = False Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        End If

        If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        End If

        If Trim(txtvendorCode.Text) = "" Then
            ShowPopupMessage("Please select a vendor.", "No vendor Selected")
            Return False
        End If

        If Trim(txtvendorName.Text) = "" Then
            ShowPopupMessage("Please select a vendor.", "No vendor Selected")
            Return False
        End If

        Dim mDt As New DataTable
        Dim mSQL As String = ""
        Dim mModel As New BasePage
        ' When no number is posted yet, lines are counted with the same pending filter the post
        ' update uses. Otherwise they are counted by the posted transaction number.
        If Session("transNo") = "" Then
            mSQL = "select serNo,        itemcd,        itemnm,        qty From PurchaseQuotationl where transno=''        and brcode='" & Session("brcode") & "'" &
                        "       and usercd='" & Session("usercd") & "'"
        Else
            mSQL = "select serNo,        itemcd,        itemnm,        qty From PurchaseQuotationl where transno='" & MySqlHelper.EscapeString(Session("transNo")) & "' "
        End If
        mDt = mModel.GetSQLQuery(mSQL, Session("dbName"))
        If mDt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If


        Return True
    End Function

    ''' <summary>
    ''' Looks up the code in osri, left-joined to item for its name and purchasing unit. The result
    ''' prefills the line-entry boxes with a quantity of 1.
    ''' </summary>
    Sub GetItem(mItemCode As String)
        Dim mDt As New DataTable
        Dim mSQL As String = ""
        Dim mModel As New BasePage
        mSQL = "SELECT  o.itemcode, " &
                "        i.itmnme, " &
                "        i.onhold, " &
                "        o.`status`, " &
                "        i.invntitem, " &
                "        i.itmsgrpcod, " &
                "        i.itmsgrpnam, " &
                "        i.purchasingUoM, " &
                "        i.firmname " &
                "FROM osri o" &
                " Left Join item i on i.itmcode=o.itemcode " &
                "where o.itemcode='" & MySqlHelper.EscapeString(Trim(mItemCode)) & "' "
        mDt = mModel.GetSQLQuery(mSQL, Session("dbName"))
        ' With no match, the description and unit are cleared but the quantity still defaults to
        ' 1.
        If mDt.Rows.Count = 0 Then
            txtUoM.Text = ""
            txtQty.Text = 1
            txtDescription.Text = ""
        Else
            ' Only the first returned row is used, and focus moves to the quantity box so the user
            ' can type it next.
            For Each dRow In mDt.Rows
                txtQty.Text = 1
                txtDescription.Text = dRow("itmnme")
                txtUoM.Text = dRow("purchasingUoM")
                txtQty.Focus()
                Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Works like GetItem but selects no purchasing unit, so only the quantity and description are
    ''' set and txtUoM is left as it was.
    ''' </summary>
    Sub GetItemBySerial(serialNo As String)
        Dim mDt As New DataTable
        Dim mSQL As String = ""
        Dim mModel As New BasePage
        mSQL = "SELECT  o.itemcode, " &
                "        i.itmnme, " &
                "        i.onhold, " &
                "        o.`status`, " &
                "        i.invntitem, " &
                "        i.itmsgrpcod, " &
                "        i.itmsgrpnam, " &
                "        i.firmname " &
                "FROM osri o" &
                " Left Join item i on i.itmcode=o.itemcode " &
                "where o.itemcode='" & MySqlHelper.EscapeString(Trim(serialNo)) & "' "
        mDt = mModel.GetSQLQuery(mSQL, Session("dbName"))
        If mDt.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
        Else
            For Each dRow In mDt.Rows
                txtQty.Text = 1
                txtDescription.Text = dRow("itmnme")
                Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the next header number for the session's branch from the largest numeric suffix
    ''' already stored.
    ''' </summary>
    Function GenerateNewTransNo() As String 'IGNORE transaction list number (TLN), only generate document number
        Dim mDt As New DataTable
        Dim mSQL As String = ""
        Dim mModel As New BasePage
        Dim mLastTransNo As Long = 0
        ' The last six characters of each transNo are cast to a number. With no headers for the
        ' branch, ifnull gives 0.
        mSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM PurchaseQuotationh where brcode='" & Session("brcode") & "'"
        mDt = mModel.GetSQLQuery(mSQL, Session("dbName"))

        For Each dRow In mDt.Rows
            mLastTransNo = dRow("MaxTrans")
            Exit For
        Next

        ' The value is padded to six digits. For branch 01 with a highest suffix of 41, the result
        ' is PQ-01-000042, and with no headers it is PQ-01-000001.
        Return "PQ-" & Session("brcode") & "-" & (mLastTransNo + 1).ToString.PadLeft(6, "0")
    End Function

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)
    End Sub


#End Region
End Class
