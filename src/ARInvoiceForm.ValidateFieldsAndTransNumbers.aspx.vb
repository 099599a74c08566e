Imports QCore.QControls
Imports System.Math
Imports QCore
Imports Newtonsoft
Imports System.Web.Services.Protocols
Imports CrystalDecisions.Web
Imports CrystalDecisions
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Data
Imports System.Web.UI

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Posting runs only after ValidateFields("Post") passes, then branches on the approval label.
    ''' A blank label or "For Edit" opens the approval popup when CheckIfNeedsApproval returns true
    ''' for this user and module, and otherwise posts at once. "Pending" and "Rejected" only show a
    ''' message, and "Approved" posts. Any other label text does nothing.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields("Post") Then
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.ARI, Session("dbName"), "") Then
                    txtApprovalRemarks.Focus()
                    ' The script runs in the browser once this postback's response loads, so
                    ' nothing is posted on this path. Posting waits on the approval popup instead.
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowForApproval();", True)
                Else
                    PostDocument(txtTransNo.Text)
                End If
            ElseIf lblApprovalStatus.Text = "Pending" Then
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")
            ElseIf lblApprovalStatus.Text = "Rejected" Then
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")
            ElseIf lblApprovalStatus.Text = "Approved" Then
                PostDocument(txtTransNo.Text)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Outside draft status a new draft number is generated for the notification. In draft status
    ''' the current transaction number is reused. The draft is saved before the notification is
    ''' sent.
    ''' </summary>
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        Dim docNo As String = ""
        If Session("stat") <> "Draft" Then
            ' The number comes from the highest draft number stored before SaveDraftDocument runs
            ' below.
            docNo = GenerateNewDraftNo()
        Else : docNo = txtTransNo.Text
        End If
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)
        SaveDraftDocument()
        ' Any nonzero return from SendNotification counts as failure. Only a zero return hides the
        ' edit button and sets the label to "Pending", which btnPost_Click then refuses to post.
        If QUserAccess.SendNotification(Session("usercd"), QCore.QAccess.UserAccess.QObjModules.ARI, docNo, txtApprovalRemarks.Text, Session("dbName")) <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        Else
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        End If
    End Sub
    ''' <summary>
    ''' Draft saves pass "Draft" to ValidateFields, which skips the per-item stock and serial checks
    ''' that posting applies.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(sender As Object, e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields("Draft") Then
            SaveDraftDocument()
        End If
    End Sub
    ''' <summary>
    ''' Checks run in a fixed order, and the first failure shows a popup and returns False, so the
    ''' user sees one message at a time. Header fields are checked first and then the invoice lines
    ''' are queried. Stock and serial checks apply only when fromButton is "Post", while the draft
    ''' approval check applies to both modes.
    ''' </summary>
    Public Function ValidateFields(fromButton As String) As Boolean
        'Functionality: This checks if all entries are ok before saving anything
        If btnApplyChanges.Enabled = True Then 'check if the finalize button is clicked
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If
        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        Else
            ' DateDiff from the entered date to today is negative only when the entered date is
            ' after today. Tomorrow gives -1 and fails, and today gives 0 and passes. The delivery
            ' date below has no such limit.
            If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
                ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
                Return False
            End If
        End If
        If Not IsDate(txtDeliveryDate.Text) Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        End If
        If Not IsDate(txtDocumentDate.Text) Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        Else
            If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
                ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
                Return False
            End If
        End If
        If Trim(txtCustomerCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No customer Selected")
            Return False
        End If
        If Trim(txtCustomerName.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No customer Selected")
            Return False
        End If
        ' The total is tested as numeric first so that CDbl on the next check cannot fail. A
        ' non-numeric total is reported as having no item.
        If Not IsNumeric(txtTotalPaymentDue.Text) Then
            ShowPopupMessage("Please enter an item.", "No Item")
            Return False
        End If
        If CDbl(txtTotalPaymentDue.Text) = 0 Then
            ShowPopupMessage("Total amount due cannot be zero.", "Amount due is zero.")
            Return False
        End If
        If cbosalesPerson.SelectedValue = "" Then
            ShowPopupMessage("Please select a sales employee.", "No sales employee Selected.")
            Return False
        End If
        If cboShipTo.SelectedValue = "" Then
            ShowPopupMessage("Please select a Ship To.", "No Ship To Selected.")
            Return False
        End If
        If txtCustomerRefNo.Text = "" Then
            ShowPopupMessage("Please enter Collection Receipt No.", "No Collection Receipt No.")
            Return False
        End If
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Dim bp As New BasePage
        ' With no transaction number in the session, the lines read are those with an empty
        ' transno for this branch and user. Otherwise they are that transaction's lines. Both
        ' queries group by item code, sum qty, and read on-hand stock for the line's warehouse and
        ' branch, with 0 when none is stored.
        If Session("transNo") = "" Then
            sqlStr = "select p.invlID, p.serNo," _
                & "        p.itemcd," _
                & "        i.itmnme as itemnm," _
                & "        ifnull(p.basedfrom,'') as basedfrom," _
                & "        sum(p.qty) as qty," _
                & "        ifnull(p.itemsperunit,1) as itemsperunit," _
                & "        ifnull(i.manageItemBy,'NONE') as manageItemBy," _
                & "        ifnull(i.bomID,'0') as bomID," _
                & "        ifnull(i.invntItem,'0') as invntItem," _
                & "        ifnull(p.bomClass,'') as bomClass," _
                & "        ifnull((Select onhand" _
                & "                From ItemBranch" _
                & "                where itemcode=p.itemcd" _
                & "                    and warehouse=p.wrhse" _
                & "                    and brcode =p.brcode),0) as remQty" _
                & " From invoicel  p" _
                & " Left Join Item I" _
                & " on p.itemcd = I.itmcode" _
                & " where transno=''" _
                & "        and brcode='" & Session("brcode") & "'" _
                & "       and usercd='" & Session("usercd") & "'" _
                & "Group by p.itemcd "
        Else
            sqlStr = "select p.invlID, p.serNo," _
                & "        p.itemcd," _
                & "        i.itmnme as itemnm," _
                & "        ifnull(p.basedfrom,'') as basedfrom," _
                & "        sum(p.qty) as qty," _
                & "        ifnull(p.itemsperunit,1) as itemsperunit," _
                & "        ifnull(i.manageItemBy,'NONE') as manageItemBy," _
                & "        ifnull(i.bomID,'0') as bomID," _
                & "        ifnull(i.invntItem,'0') as invntItem," _
                & "        ifnull(p.bomClass,'') as bomClass," _
                & "        ifnull((Select onhand" _
                & "                From ItemBranch" _
                & "                where itemcode=p.itemcd" _
                & "                    and warehouse=p.wrhse" _
                & "                    and brcode =p.brcode),0) as remQty" _
                & " From invoicel  p" _
                & " Left Join Item I" _
                & " on p.itemcd = I.itmcode" _
                & " where transno='" & Session("transNo") & "' " _
                & "Group by p.itemcd "
        End If
        dt = bp.GetSQLQuery(sqlStr, Session("dbName"))
        ' An invoice with no lines fails in both modes.
        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        Else
            For Each dr In dt.Rows
                If fromButton = "Post" Then 'check qty remaining for specific item
                    ' Stock check: qty 3 at 12 items per unit needs 36, so with remQty 30 the post
                    ' is refused. Only inventory items (invntItem 1) whose basedfrom is not "DEL"
                    ' are checked.
                    If ((dr.Item("qty") * dr.Item("itemsperunit")) > dr.Item("remQty")) And (dr.Item("invntItem") = 1 And If(IsDBNull(dr.Item("basedfrom")), "", dr.Item("basedfrom")) <> "DEL") Then
                        ShowPopupMessage("You cannot post this transaction because it will result to a negative inventory for item " & Replace(dr.Item("itemnm"), "'", "") & ". Remaining Qty is " & FormatQty(dr.Item("remQty")), "Remaining Qty insufficient!")
                        Return False
                    End If
                    ' Serial or batch checks apply to items whose manageItemBy is not "NONE" and
                    ' that either have bomID "0" or have a BOM with bomClass "RM".
                    If UCase(dr.Item("manageItemBy")) <> "NONE" And (dr.Item("bomID") = "0" Or (dr.Item("bomID") <> "0" And dr.Item("bomClass") = "RM")) Then
                        Dim dtCheckSerial As New DataTable
                        Dim dtIsSerialManaged As New DataTable
                        ' The count sums qty over active ARI serial rows tied to this item's
                        ' invoice lines. For unsaved lines, the branch and user filters select the
                        ' current user's lines.
                        sqlStr = "select ifnull(sum(qty),0) as serialCount From serialtrans p where p.transno='" & Session("transNo") & "' " _
                            & "       and p.isActive = '1' " _
                            & "       and p.fromModule = 'ARI' " _
                            & "       and p.LID in (select l.invlID from invoicel l where l.transno = p.transno and l.itemcd = p.itemcode" _
                            & If(Session("transNo") = "", " and l.brcode='" & Session("brcode") & "' and l.usercd='" & Session("usercd") & "'", "") & ") " _
                            & "       and p.itemcode ='" & Replace(dr.Item("itemcd"), "'", "''") & "' "
                        dtCheckSerial = bp.GetSQLQuery(sqlStr, Session("dbName"))
                        If dtCheckSerial.Rows.Count > 0 Then
                            For Each drCheckSerial In dtCheckSerial.Rows
                                ' The summed serial quantity must be nonzero and must equal qty
                                ' times items per unit, so 3 units of 12 need a serial quantity of
                                ' 36.
                                If drCheckSerial("serialCount") = 0 Then
                                    ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                                    Return False
                                End If
                                If drCheckSerial("serialCount") <> (dr.Item("qty") * dr.Item("itemsperUnit")) Then
                                    ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                                    Return False
                                End If
                            Next
                            ' Each serial number recorded for the item must also exist in OSRI
                            ' under the same item code. The first one not found there stops
                            ' validation.
                            sqlStr = "select itemCode, serialNo From serialtrans p where p.transno='" & Session("transNo") & "' " _
                                & "       and p.isActive = '1' " _
                                & "       and p.fromModule = 'ARI' " _
                                & "       and p.LID in (select l.invlID from invoicel l where l.transno = p.transno and l.itemcd = p.itemcode" _
                                & If(Session("transNo") = "", " and l.brcode='" & Session("brcode") & "' and l.usercd='" & Session("usercd") & "'", "") & ") " _
                                & "       and p.itemcode ='" & Replace(dr.Item("itemcd"), "'", "''") & "' "
                            dtIsSerialManaged = bp.GetSQLQuery(sqlStr, Session("dbName"))
                            For Each drIsSerialManaged In dtIsSerialManaged.Rows
                                Dim dtCheckexist As New DataTable
                                sqlStr = "select serialNo From OSRI where itemcode ='" & Replace(dr.Item("itemcd"), "'", "''") & "'" _
                                    & "        and serialNo ='" & Replace(drIsSerialManaged.Item("serialNo"), "'", "''") & "' "
                                dtCheckexist = bp.GetSQLQuery(sqlStr, Session("dbName"))
                                If dtCheckexist.Rows.Count = 0 Then
                                    ShowPopupMessage("Serial no " & drIsSerialManaged.Item("serialNo") & " does not exists for item " & dr.Item("itemnm") & ". Kindly double check if this is correct.", "Serial no does not exists")
                                    Return False
                                End If
                            Next
                        Else
                            ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                            Return False
                        End If
                    End If
                End If
            Next
            ' For a document in draft status, an approvalStat of 1 on the invoiceh row with that
            ' draft number blocks both posting and saving the draft.
            If Session("stat") = "Draft" Then 'check if document is not already approved
                sqlStr = "select ifnull(approvalStat,0) as approvalStat From invoiceh where draftno='" & Session("transNo") & "' "
                dt = bp.GetSQLQuery(sqlStr, Session("dbName"))
                For Each dr In dt.Rows
                    If dr.Item("approvalStat") = 1 Then
                        ShowPopupMessage("You cannot post this document, a pending approval request is currently ongoing.", "Cannot Post/Edit Document")
                        Return False
                    End If
                Next
            End If
            ' Reached only when at least one line exists and every check has passed.
            Return True
        End If
    End Function
    ''' <summary>
    ''' Numbers are counted per branch. The last six characters of each transNo in the branch are
    ''' read as an unsigned number, and the highest plus one is padded to six digits. With highest
    ''' 000041 in branch 01 the result is "AR-01-000042", and with no rows it is "AR-01-000001".
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Dim newTransNo As Long = 0
        Dim bp As New BasePage
        sqlStr = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM invoiceh where brcode='" & Session("brcode") & "' "
        dt = bp.GetSQLQuery(sqlStr, Session("dbName"))
        For Each dr In dt.Rows
            ' The aggregate query without grouping returns a single row, so only that row is read.
            newTransNo = dr.Item("MaxTrans")
            Exit For
        Next
        ' PadLeft only pads and never truncates, so a count past 999999 gives seven digits.
        Return "AR-" & Session("brcode") & "-" & (newTransNo + 1).ToString.PadLeft(6, "0")
    End Function
    ''' <summary>
    ''' Draft numbers have no branch filter and are counted across all invoiceh rows. They take the
    ''' form "DRAFT-AR-" plus six digits, so a highest draft of 000009 gives "DRAFT-AR-000010".
    ''' </summary>
    Public Function GenerateNewDraftNo() As String
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Dim newTransNo As Long = 0
        Dim bp As New BasePage
        sqlStr = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans FROM invoiceh"
        dt = bp.GetSQLQuery(sqlStr, Session("dbName"))
        For Each dr In dt.Rows
            newTransNo = dr.Item("MaxTrans")
            Exit For
        Next
        Return "DRAFT-AR-" & (newTransNo + 1).ToString.PadLeft(6, "0")
    End Function
    ''' <summary>
    ''' Down payment numbers count only 'Downpayment' rows in the branch, read the six-digit suffix
    ''' from transNo and use the "APDP-" prefix. A highest of 000007 in branch 01 gives
    ''' "APDP-01-000008".
    ''' </summary>
    Public Function GenerateDPTransNo() As String
        Dim dt As New DataTable
        Dim sqlStr As String = ""
        Dim newTransNo As Long = 0
        Dim bp As New BasePage
        sqlStr = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM invoiceh where brcode='" & Session("brcode") & "' " _
            & "   and invType ='Downpayment' "
        dt = bp.GetSQLQuery(sqlStr, Session("dbName"))
        For Each dr In dt.Rows
            newTransNo = dr.Item("MaxTrans")
            Exit For
        Next
        Return "APDP-" & Session("brcode") & "-" & (newTransNo + 1).ToString.PadLeft(6, "0")
    End Function

End Class
