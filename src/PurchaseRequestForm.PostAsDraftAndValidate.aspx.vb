' Validates a purchase request form and saves it as a draft. PostThisAsDraft runs ValidateFields
' and takes a number from GenerateNewDraftNo. Inside one MySQL transaction it then inserts the
' header with the page's custom fields, attaches the user's pending lines to it and lowers open
' quantities on source procurement lines. ValidateFields and the number generators read through
' GetQueryTable, which opens its own connection outside that transaction. The session values
' dbName, brcode, usercd and transNo pick the database, branch, user and current document for
' these methods.
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports VBDBHelper
Imports Newtonsoft.Json
Imports System.Web.Services


Partial Public Class PurchaseRequestForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Writes the header, its lines and the procurement quantity changes together, or none of them,
    ''' then locks the form and shows the saved record.
    ''' </summary>
    Sub PostThisAsDraft()
        Dim bp As New BasePage
        Dim strSQL As String = ""
        Dim ds As New DataTable
        Dim isnew As Boolean = True

        ' ValidateFields shows its own popup on failure, so nothing more is reported here when it
        ' returns False.
        If ValidateFields() Then
            strSQL = ""
            ds = New DataTable
            ' Both branches clear isnew, so the loop body runs exactly once per call.
            Do While isnew = True
                ' Backslashes and single quotes are doubled so the typed number stays inside the
                ' MySQL string literal.
                strSQL = "Select * From purchaseRequesth where transNo = '" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "'"
                ds = bp.GetSQLQuery(strSQL, Session("dbName"))
                ' A header with the typed number already exists, so only a popup is shown and
                ' nothing is written.
                If ds.Rows.Count > 0 Then
                    isnew = False
                    ShowPopupMessage("You Dont have any File Attachment", "NOTE!")
                    Exit Do
                Else
                    isnew = False
                    Dim cn As New MySqlConnection
                    Dim cm As New MySqlCommand
                    Dim da As New MySqlDataAdapter
                    Dim ds2 As New DataSet

                    ' The typed number is replaced before anything is written, so the header, the
                    ' lines and Session("transNo") all carry the generated draft number.
                    txtTransNo.Text = GenerateNewDraftNo()

                    cn = bp.GetConnection(Session("dbName"))
                    cn.Open()
                    Dim tr As MySqlTransaction
                    ' Every command below runs on tr. The Catch rolls back, so any failure leaves
                    ' the header, the lines and the procurement quantities as they were.
                    tr = cn.BeginTransaction(IsolationLevel.ReadCommitted)

                    With cm
                        .Connection = cn
                        .Transaction = tr
                    End With

                    Try
                        Dim strF As String = "", strV As String = ""
                        Dim cf1 As New DataTable
                        ' Builds a column list (strF) and a matching parameter list (strV) from
                        ' the custom field definitions. For example, aliasIDs 3 and 7 give
                        ' "U_3,U_7," and "@U_3,@U_7,". The trailing comma is absorbed by the
                        ' totalPaymentDue column that follows in the insert.
                        cf1 = CustomFields(g_TableName)
                        ' strF gains a column for every row, but strV only for dataType A or N
                        ' with validationType N or V. The two lists line up only when every custom
                        ' field falls into one of those cases.
                        For Each item As Object In cf1.Rows
                            If Trim(strF) = "" Then
                                strF = "U_" & item("aliasID") & ","
                            Else
                                strF = strF & "U_" & item("aliasID") & ","
                            End If

                            If item("dataType") = "A" Then
                                Select Case item("validationType")
                                    Case "N"
                                        Dim txt = TryCast(pnlUDF.FindControl("txtU_" & item("aliasID")), TextBox)
                                        If Trim(strV) = "" Then
                                            strV = "@U_" & item("aliasID") & ","
                                        Else
                                            strV = strV & "@U_" & item("aliasID") & ","
                                        End If
                                        ' These parameters are not cleared before the insert. They
                                        ' stay on cm alongside the header parameters added later
                                        ' and are cleared only after the insert runs.
                                        cm.Parameters.AddWithValue("@U_" & item("aliasID"), Trim(txt.Text))

                                    Case "V"
                                        Dim cb = TryCast(pnlUDF.FindControl("cboU_" & item("aliasID")), DropDownList)
                                        If Trim(strV) = "" Then
                                            strV = "@U_" & item("aliasID") & ","
                                        Else
                                            strV = strV & "@U_" & item("aliasID") & ","
                                        End If
                                        cm.Parameters.AddWithValue("@U_" & item("aliasID"), Trim(cb.SelectedValue))

                                End Select
                            ElseIf item("dataType") = "N" Then
                                Select Case item("validationType")
                                    Case "N"
                                        Dim txt = TryCast(pnlUDF.FindControl("txtU_" & item("aliasID")), TextBox)
                                        ' A non-numeric entry throws. The Catch then rolls back
                                        ' and shows the field's descr with single quotes removed.
                                        If IsNumeric(txt.Text) Then
                                            If Trim(strV) = "" Then
                                                strV = "@U_" & item("aliasID") & ","
                                            Else
                                                strV = strV & "@U_" & item("aliasID") & ","
                                            End If
                                            cm.Parameters.AddWithValue("@U_" & item("aliasID"), CDbl(txt.Text))
                                        Else
                                            Throw New Exception("Please enter a valid numeric value for " & Replace(item("descr"), "'", ""))
                                        End If
                                    Case "V"
                                        Dim cb = TryCast(pnlUDF.FindControl("cboU_" & item("aliasID")), DropDownList)
                                        If IsNumeric(cb.SelectedValue) Then
                                            If Trim(strV) = "" Then
                                                strV = "@U_" & item("aliasID") & ", "
                                            Else
                                                strV = strV & "@U_" & item("aliasID") & ", "
                                            End If
                                            cm.Parameters.AddWithValue("@U_" & item("aliasID"), CDbl(cb.SelectedValue))
                                        Else
                                            Throw New Exception("Please enter a valid numeric value for " & Replace(item("descr"), "'", ""))
                                        End If
                                End Select
                            End If
                        Next

                        ' The custom columns and values are spliced in after tax. Status is fixed
                        ' to the literal 'Draft' and dtAdded is set by the server's now().
                        strSQL = "Insert Into purchaseRequesth " &
                                "( transno, " &
                                " brcode, " &
                                " status, " &
                                " transDate, " &
                                " validuntildate, " &
                                " documentDate, " &
                                " usercode, " &
                                " doctype, " &
                                " refNo, " &
                                " remarks, " &
                                " totalBeforeDiscount, " &
                                " discount, " &
                                " freight, " &
                                " tax, " & strF &
                                " totalPaymentDue, " &
                                " buyer, " &
                                " department, " &
                                " currencyCode, " &
                                " exchangerate, " &
                                " dtAdded, " &
                                " addedByuser " &
                                " ) Values ( " &
                                " @transno, " &
                                " @brcode, " &
                                " 'Draft', " &
                                " @transDate, " &
                                " @validUntilDate, " &
                                " @documentDate, " &
                                " @usercode, " &
                                " @doctype, " &
                                " @refNo, " &
                                " @remarks, " &
                                " @totalBeforeDiscount, " &
                                " @discount, " &
                                " @freight, " &
                                " @tax, " & strV &
                                " @totalPaymentDue, " &
                                " @buyer, " &
                                " @department, " &
                                " @currencyCode, " &
                                " @exchangeRate, " &
                                " now(), " &
                                " @addedByUser " &
                                " ) "

                        With cm
                            .CommandText = strSQL
                            .CommandType = CommandType.Text
                            .Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                            .Parameters.AddWithValue("@brcode", Session("brcode"))
                            ' CDate and CDbl throw on unparsable text, and that exception also
                            ' lands in the Catch. ValidateFields checks the three dates but not
                            ' the numeric boxes.
                            .Parameters.AddWithValue("@transDate", Format(CDate(txtTransDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@validUntilDate", Format(CDate(txtValidUntil.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@documentDate", Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd"))
                            .Parameters.AddWithValue("@usercode", Trim(txtUserCode.Text))
                            .Parameters.AddWithValue("@doctype", cboDocType.SelectedValue)
                            .Parameters.AddWithValue("@refNo", Trim(txtRefNo.Text))
                            .Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                            .Parameters.AddWithValue("@totalBeforeDiscount", CDbl(txtTotalPaymentDue.Text))
                            .Parameters.AddWithValue("@discount", CDbl(txtDiscount.Text))
                            .Parameters.AddWithValue("@freight", CDbl(txtFreight.Text))
                            .Parameters.AddWithValue("@tax", CDbl(txtTax.Text))
                            .Parameters.AddWithValue("@totalPaymentDue", CDbl(txtTotalPaymentDue.Text))
                            .Parameters.AddWithValue("@buyer", Trim(txtBuyer.Text))
                            .Parameters.AddWithValue("@department", cboDepartment.SelectedValue)
                            .Parameters.AddWithValue("@currencyCode", cboCurrency.SelectedValue)
                            .Parameters.AddWithValue("@exchangeRate", CDbl(txtExchangeRate.Text))
                            .Parameters.AddWithValue("@addedByUser", Session("usercd"))
                            .ExecuteNonQuery()
                            .Parameters.Clear()
                        End With

                        ' Claims the pending lines, those with a blank transno and lnstatus for
                        ' this branch and user. This is the same set ValidateFields counted while
                        ' Session("transNo") was empty. openQty is reset to the full qty.
                        strSQL = "Update purchaseRequestl set" &
                                "    transno=@transno," &
                                "    openQty=qty," &
                                "    lnstatus='POSTED' where transno='' " &
                                "       and lnstatus='' " &
                                "       and brcode=@brcode" &
                                "       and usercd=@usercd"

                        With cm
                            .CommandText = strSQL
                            .CommandType = CommandType.Text
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                            .Parameters.AddWithValue("@brcode", Session("brcode"))
                            .Parameters.AddWithValue("@usercd", Session("usercd"))
                            .ExecuteNonQuery()
                            .Parameters.Clear()
                        End With


                        'UPDATE STATUS OF APPROVAL REQUEST IF THIS POSTED DOCUMENT 
                        'IS BASED ON A SOURCE DOCUMENT

                        Dim tmpDs As New DataTable
                        ' Runs on the same connection and transaction, so it sees the lines just
                        ' claimed by the update above.
                        strSQL = " Select basedfrom, " &
                                "        basedTransno, " &
                                "        lineID, " &
                                "        qty " &
                                " From purchaseRequestl t " &
                                " where transno=@transno "

                        With cm
                            .CommandText = strSQL
                            .CommandTimeout = 360
                            .Parameters.Clear()
                            .Parameters.AddWithValue("@transno", Trim(txtTransNo.Text))
                            ' da is replaced here. The instance created at the top still exists
                            ' when an earlier step fails, so the Dispose calls in both paths have
                            ' an object to act on.
                            da = New MySqlDataAdapter(cm)
                            da.Fill(ds2)
                            tmpDs = ds2.Tables(0)
                            .Parameters.Clear()
                        End With

                        For Each itm In tmpDs.Rows
                            ' Only lines based on "APPP" touch aprocurementl, and basedTransNo is
                            ' used as that table's lineID. For example, openQty 10 on the source
                            ' line and qty 4 here leave 6.
                            If itm("basedFrom") = "APPP" Then
                                strSQL = "Update aprocurementl set    openQty = (openQty - @qty) Where lineID = @lineID "
                                With cm
                                    .CommandText = strSQL
                                    .CommandType = CommandType.Text
                                    .Parameters.Clear()
                                    .Parameters.AddWithValue("@qty", CDbl(itm("qty")))
                                    .Parameters.AddWithValue("@lineID", itm("basedTransNo"))
                                    .ExecuteNonQuery()
                                    .Parameters.Clear()
                                End With
                            End If
                        Next


                        ' The commit comes before any form changes, so the form is locked and
                        ' refreshed only after the data is stored.
                        tr.Commit()
                        da.Dispose()
                        cm.Dispose()
                        cn.Close()


                        ' Once Session("transNo") is set, later ValidateFields calls look up lines
                        ' by this number instead of by blank transno, branch and user.
                        Session("transNo") = txtTransNo.Text
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Posted"
                        InitializeSession()
                        ViewData()

                        lnkSearchUser.Style("display") = "none"
                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False

                        PopulateItems(Nothing)
                        EnableDisableGvList(False)

                        ShowPopupMessage("You Dont have any File Attachment this Record was Save as Draft!", "NOTE!")
                    Catch ex As Exception
                        ' Undoes every statement run on tr. The error text has single quotes
                        ' removed before it goes into the popup.
                        tr.Rollback()
                        da.Dispose()
                        cm.Dispose()
                        cn.Close()
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure. That failure shows one popup and
    ''' returns False; True is returned only when every check passes.
    ''' </summary>
    Function ValidateFields() As Boolean

        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            ValidateFields = False
            Exit Function
        End If

        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            ValidateFields = False
            Exit Function
        End If

        ' The difference is negative only when the date lies after today. For example, tomorrow
        ' gives -1 and is rejected, while today gives 0 and passes.
        If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now().Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            ValidateFields = False
            Exit Function
        End If

        If Not IsDate(txtValidUntil.Text) Then
            ShowPopupMessage("Please enter a valid until date.", "Invalid Entry!")
            ValidateFields = False
            Exit Function
        End If

        If Not IsDate(txtDocumentDate.Text) Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            ValidateFields = False
            Exit Function
        End If

        If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now().Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            ValidateFields = False
            Exit Function
        End If

        If Trim(txtUserCode.Text) = "" Then
            ShowPopupMessage("Please select a user.", "No User Selected")
            ValidateFields = False
            Exit Function
        End If

        If Trim(txtUserName.Text) = "" Then
            ShowPopupMessage("Please select a user.", "No Uendor Selected")
            ValidateFields = False
            Exit Function
        End If

        Dim ds1 As New DataTable
        Dim strSQL As String = ""
        Dim bp As New BasePage
        ' With no current document, the pending lines are those not yet numbered for this branch
        ' and user. Otherwise they are the lines already carrying Session("transNo").
        If Session("transNo") = "" Then
            strSQL = "select serNo, " &
                    "       itemcd, " &
                    "       itemnm, " &
                    "       qty From purchaseRequestl where transno='' " &
                    "       and brcode=@brcode" &
                    "       and usercd=@usercd"
            ds1 = GetQueryTable(strSQL, New MySqlParameter("@brcode", Session("brcode")), New MySqlParameter("@usercd", Session("usercd")))
        Else
            strSQL = "select serNo, " &
                    "       itemcd, " &
                    "       itemnm, " &
                    "       qty From purchaseRequestl where transno=@transno "
            ds1 = GetQueryTable(strSQL, New MySqlParameter("@transno", Session("transNo")))
        End If

        ' At least one line must exist. Otherwise the draft would be posted with nothing to
        ' attach.
        If ds1.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            ValidateFields = False
            Exit Function
        End If


        ValidateFields = True


    End Function

    ''' <summary>
    ''' Takes the largest trailing six digits among this branch's header numbers and adds one. For
    ''' example, with a maximum of 41 and brcode MN it returns "PR-MN-000042".
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim ds As New DataTable
        Dim lastNum As Long = 0
        Dim strSQL As String = ""

        Dim bp As New BasePage
        ' right(transNo,6) reads only the last six characters, and ifnull gives 0 when the branch
        ' has no headers, so the first number ends in 000001. Draft and regular numbers share this
        ' table, so each sequence counts the other.
        strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM purchaseRequesth where brcode=@brcode"
        ds = GetQueryTable(strSQL, New MySqlParameter("@brcode", Session("brcode")))
        For Each row In ds.Rows
            lastNum = row("MaxTrans")
            Exit For
        Next

        Return "PR-" & Session("brcode") & "-" & (lastNum + 1).ToString.PadLeft(6, "0")

    End Function

    Function GenerateNewDraftNo() As String
        Dim ds As New DataTable
        Dim lastNum As Long = 0
        Dim strSQL As String = ""

        Dim bp As New BasePage
        strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM purchaseRequesth where brcode=@brcode"
        ds = GetQueryTable(strSQL, New MySqlParameter("@brcode", Session("brcode")))
        For Each row In ds.Rows
            lastNum = row("MaxTrans")
            Exit For
        Next

        ' Same counting as GenerateNewTransNo with a "Draft-" prefix. For example, a maximum of 41
        ' for branch MN gives "Draft-PR-MN-000042".
        Return "Draft-PR-" & Session("brcode") & "-" & (lastNum + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Runs a parameterized query on a fresh connection for Session("dbName") and returns the rows.
    ''' The adapter opens and closes the connection itself, and the Using blocks dispose it, so
    ''' these reads never join PostThisAsDraft's transaction.
    ''' </summary>
    Private Function GetQueryTable(ByVal strSQL As String, ByVal ParamArray params() As MySqlParameter) As DataTable
        Dim bp As New BasePage
        Dim dt As New DataTable
        Using cn As MySqlConnection = bp.GetConnection(Session("dbName"))
            Using cmd As New MySqlCommand(strSQL, cn)
                cmd.Parameters.AddRange(params)
                Using adp As New MySqlDataAdapter(cmd)
                    adp.Fill(dt)
                End Using
            End Using
        End Using
        Return dt
    End Function

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Returns the user to the purchase request list page.
    ''' </summary>
    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBack.Click
        Response.Redirect("purchaseRequestListForm.aspx")
    End Sub

End Class
