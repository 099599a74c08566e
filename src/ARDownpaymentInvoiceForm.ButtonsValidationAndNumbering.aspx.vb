' Handles the posting, approval request, draft saving, line editing, line deletion and back
' actions of a downpayment invoice page, and builds next document numbers from MySQL tables. Post
' and Save As Draft first run ValidateFields, which checks the header controls and then counts the
' ardownpaymentinvoicel lines for the document held in session. Post then sends the document for
' approval or posts it, depending on lblApprovalStatus and the user's approval setting. Line edits
' and deletes write straight to ardownpaymentinvoicel using the session keys transNo, brcode and
' usercd, then call SaveSession and redirect to the same URL so the page reloads from the
' database. Each number generator takes the largest trailing six-digit number already stored and
' adds one.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QCore.QGlobal
Imports QCore.QEnumCollection
Imports QCore.QAccess
Imports QCore.QMailer
Partial Public Class ARDownpaymentInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Its text is compared against the strings "", "For Edit", "Pending", "Rejected" and
    ''' "Approved", and btnPost_Click branches on that value; btnForApproval_Click sets it to
    ''' "Pending".
    ''' </summary>
    Protected WithEvents lblApprovalStatus As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' GetItem and GetItemBySerial fill the description, unit and quantity boxes; btnSaveEdit_Click
    ''' reads all five line-entry boxes and blanks them after writing.
    ''' </summary>
    Protected WithEvents txtItemCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtUoM As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPrice As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtQty As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The remarks typed in the approval popup are passed to SendNotification in
    ''' btnForApproval_Click.
    ''' </summary>
    Protected WithEvents txtApprovalRemarks As Global.System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' Nothing happens unless ValidateFields passes, and that function shows its own popup when it
    ''' fails.
    ''' </summary>
    Protected Sub btnPost_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPost.Click

        If ValidateFields() Then
            ' An empty or "For Edit" status means no approval has been sent yet. When approval is
            ' required, the client script ShowForApproval runs instead of posting, and the flow
            ' continues in btnForApproval_Click. A status outside the five compared values does
            ' nothing.
            If lblApprovalStatus.Text = "" Or lblApprovalStatus.Text = "For Edit" Then
                If QUserAccess.CheckIfNeedsApproval(Session("usercd"), UserAccess.QObjModules.ARDownpaymentInvoice, Session("dbName"), "") Then
                    txtApprovalRemarks.Focus()
                    ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowForApproval();", True)
                Else
                    ' The document posts at once under the number currently in txtTransNo.
                    PostDocument(txtTransNo.Text)
                End If
            ElseIf lblApprovalStatus.Text = "Pending" Then
                'For Approval
                ShowPopupMessage("You cannot post this transaction because there is an ongoing approval for this record.", "For Approval")
            ElseIf lblApprovalStatus.Text = "Rejected" Then
                'Rejected
                ShowPopupMessage("You cannot post this transaction because this record is rejected.", "Document Rejected")
            ElseIf lblApprovalStatus.Text = "Approved" Then
                'Approved, so can be posted
                PostDocument(txtTransNo.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs after the user confirms the approval popup: it saves the draft, then sends the
    ''' notification under a draft number.
    ''' </summary>
    Protected Sub btnForApproval_Click(sender As Object, e As EventArgs) Handles btnForApproval.Click
        Dim mTransNo As String = ""

        ' Any session status other than "Draft" gets a fresh DRAFT-ARD number. mTransNo is passed
        ' only to SendNotification; SaveDraftDocument is called without it.
        If Session("stat") <> "Draft" Then
            mTransNo = GenerateNewDraftNo()
        Else
            mTransNo = txtTransNo.Text
        End If

        ' The popup is hidden on the client before saving, so it closes whether or not sending
        ' succeeds.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideForApproval();", True)
        SaveDraftDocument()

        'Send Notification Email
        Dim iSendResult As Integer = QUserAccess.SendNotification(Session("usercd"), UserAccess.QObjModules.ARDownpaymentInvoice, mTransNo, txtApprovalRemarks.Text, Session("dbName"))

        ' A nonzero result is treated as failure. The draft has already been saved at this point,
        ' so only the Edit button and status label stay unchanged. On success the status becomes
        ' "Pending", which makes btnPost_Click refuse to post.
        If iSendResult <> 0 Then
            ShowPopupMessage("Sending of Approval failed.", "An issue occurred.")
        Else
            btnEdit.Visible = False
            lblApprovalStatus.Text = "Pending"
        End If

    End Sub

    ''' <summary>
    ''' A draft must pass the same validation as posting, including the check that at least one line
    ''' exists.
    ''' </summary>
    Protected Sub btnSaveAsDraft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveAsDraft.Click
        If ValidateFields() Then
            SaveDraftDocument()
        End If

    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, which shows one popup and returns
    ''' False. The header controls are checked first, then the line table is queried for at least
    ''' one row.
    ''' </summary>
    Public Function ValidateFields() As Boolean


        'Header 
        If btnApplyChanges.Enabled = True Then
            ' An enabled Apply Changes button blocks both posting and saving a draft.
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        ElseIf Not IsNumeric(txtDownPaymentPercent.Text) Then
            ShowPopupMessage("Kindly enter a valid numeric value for DPM %.", "Invalid Entry!")
            Return False
        End If

        ' A blank or non-numeric label is set to "0" so the CDbl below cannot throw. For example,
        ' 10 entered in txtDownPaymentPercent with an empty label fails, because 10 <> 0.
        If Not IsNumeric(lblDPM.Text) Then
            lblDPM.Text = "0" ' if no entry then set to zero.
        End If

        If CDbl(txtDownPaymentPercent.Text) <> CDbl(lblDPM.Text) Then
            ShowPopupMessage("Kindly click the Apply beside DPM %. before posting.", "DPM % not Applied!")
            Return False
        ElseIf Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        ElseIf DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
            Return False
        ElseIf Not IsDate(txtDeliveryDate.Text) Then
            ShowPopupMessage("Please enter a valid delivery date.", "Invalid Entry!")
            Return False
        ElseIf Not IsDate(txtDocumentDate.Text) Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return False
        ElseIf DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
            ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
            Return False
        ElseIf Trim(txtCustomerCode.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No customer Selected")
            Return False
        ElseIf Trim(txtCustomerName.Text) = "" Then
            ShowPopupMessage("Please select a customer.", "No customer Selected")
            Return False
        ElseIf Not IsNumeric(txtTotalPaymentDue.Text) Then

            ' A non-numeric total is reported as a missing item, because the total is expected to
            ' come from the lines.
            ShowPopupMessage("Please enter an item.", "No Item")
            Return False
        ElseIf CDbl(txtTotalPaymentDue.Text) = 0 Then
            ' Only exactly zero is rejected, so a negative total passes this check.
            ShowPopupMessage("Total amount due cannot be zero.", "Amount due is zero.")
            Return False
        End If

        'Line
        Dim oDataTable As New DataTable
        Dim QueryString As String = ""
        Dim DBSetting As New BasePage

        ' With no transNo in session, the lines counted are the unsaved ones (empty transno) of
        ' this branch and user. Otherwise every line of that transno is counted, whatever the
        ' user. Only the row count is used here.
        If Session("transNo") = "" Then
            QueryString = "select p.serNo," &
                         "        p.itemcd," &
                         "        p.itemnm," &
                         "        p.qty," &
                         "        i.manageItemBy From ardownpaymentinvoicel  p " &
                                        "Left Join Item I on p.itemcd = I.itmcode " &
                         "where transno=''" &
                         "        and brcode='" & SqlText(Session("brcode")) & "'" &
                         "       and usercd='" & SqlText(Session("usercd")) & "'"
        Else
            QueryString = "select p.serNo," &
                         "        p.itemcd," &
                         "        p.itemnm," &
                         "        p.qty," &
                         "        i.manageItemBy From ardownpaymentinvoicel  p " &
                                        "Left Join Item I on p.itemcd = I.itmcode " &
                         "where transno='" & SqlText(Session("transNo")) & "' "
        End If

        oDataTable = DBSetting.GetSQLQuery(QueryString, Session("dbName"))

        ' At least one line must exist even when the header total is non-zero.
        If oDataTable.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Looks the code up in osri joined to item and uses only the first row. Quantity defaults to 1
    ''' whether or not a match is found; with no match the description and unit are cleared. Focus
    ''' moves to quantity only on a match.
    ''' </summary>
    Public Sub GetItem(ByVal mItemCode As String)

        Dim oDataTable As New DataTable
        Dim QueryString As String = ""
        Dim DBSetting As New BasePage

        QueryString = "SELECT  o.itemcode, " &
                                    "        i.itmnme, " &
                                    "        i.onhold, " &
                                    "        i.salesUom, " &
                                    "        o.`status`, " &
                                    "        i.invntitem, " &
                                    "        i.itmsgrpcod, " &
                                    "        i.itmsgrpnam, " &
                                    "        i.firmname " &
                            "FROM osri o " &
                            "Left Join item i on i.itmcode=o.itemcode " &
                            "where o.itemcode='" & SqlText(Trim(mItemCode)) & "' "

        oDataTable = DBSetting.GetSQLQuery(QueryString, Session("dbName"))
        If oDataTable.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
            txtUoM.Text = ""
        Else
            For Each drw In oDataTable.Rows
                txtQty.Text = 1
                txtDescription.Text = drw("itmnme")
                txtUoM.Text = drw("salesUom")
                txtQty.Focus()
                Exit For
            Next
        End If

    End Sub


    ''' <summary>
    ''' Runs the same query on o.itemcode with the given value and fills the same boxes. It differs
    ''' from GetItem only in not moving focus.
    ''' </summary>
    Public Sub GetItemBySerial(ByVal serialNo As String)

        Dim oDataTable As New DataTable
        Dim QueryString As String = ""
        Dim DBSetting As New BasePage

        QueryString = "SELECT  o.itemcode, " &
                                    "        i.itmnme, " &
                                    "        i.onhold, " &
                                    "        i.salesUom, " &
                                    "        o.`status`, " &
                                    "        i.invntitem, " &
                                    "        i.itmsgrpcod, " &
                                    "        i.itmsgrpnam, " &
                                    "        i.firmname " &
                            "FROM osri o " &
                            "Left Join item i on i.itmcode=o.itemcode " &
                            "where o.itemcode='" & SqlText(Trim(serialNo)) & "' "

        oDataTable = DBSetting.GetSQLQuery(QueryString, Session("dbName"))
        If oDataTable.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
            txtUoM.Text = ""
        Else
            For Each drw In oDataTable.Rows
                txtQty.Text = 1
                txtDescription.Text = drw("itmnme")
                txtUoM.Text = drw("salesUom")

                Exit For
            Next
        End If

    End Sub

    ''' <summary>
    ''' Takes the last six characters of every transNo in the branch, casts them to unsigned and
    ''' keeps the maximum, or 0 when there are none. For example, if the highest is ARD-B1-000041,
    ''' the result is ARD-B1-000042.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim oDataTable As New DataTable
        Dim QueryString As String = ""
        Dim DBSetting As New BasePage
        Dim iNextDocNo As Long = 0

        QueryString = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " +
                      "FROM ardownpaymentinvoiceh " +
                      "where brcode='" & SqlText(Session("brcode")) & "' "

        oDataTable = DBSetting.GetSQLQuery(QueryString, Session("dbName"))

        For Each drw In oDataTable.Rows
            ' The aggregate query returns a single row, so the loop reads it once and exits.
            iNextDocNo = drw("MaxTrans")
            Exit For
        Next

        Return "ARD-" & Session("brcode") & "-" & (iNextDocNo + 1).ToString.PadLeft(6, "0"c)
    End Function


    ''' <summary>
    ''' With DRAFT-ARD-000007 as the highest stored draft number, this returns DRAFT-ARD-000008. No
    ''' branch appears in the number.
    ''' </summary>
    Public Function GenerateNewDraftNo() As String
        Dim oDataTable As New DataTable
        Dim QueryString As String = ""
        Dim DBSetting As New BasePage
        Dim iNextDocNo As Long = 0

        ' Counted across all branches from the last six characters of DraftNo.
        QueryString = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans " +
                      "FROM ardownpaymentinvoiceh "

        oDataTable = DBSetting.GetSQLQuery(QueryString, Session("dbName"))

        For Each drw In oDataTable.Rows
            iNextDocNo = drw("MaxTrans")
            Exit For
        Next

        Return "DRAFT-ARD-" & (iNextDocNo + 1).ToString.PadLeft(6, "0"c)
    End Function

    ''' <summary>
    ''' Counts only rows of this branch whose invType is 'Downpayment', but gives them the APDP
    ''' prefix. A maximum of 000003 returns APDP-&lt;brcode&gt;-000004.
    ''' </summary>
    Public Function GenerateDPTransNo() As String
        Dim oDataTable As New DataTable
        Dim QueryString As String = ""
        Dim DBSetting As New BasePage
        Dim iNextDocNo As Long = 0

        QueryString = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " +
                      "FROM ardownpaymentinvoiceh " +
                      "where brcode='" & SqlText(Session("brcode")) & "' " +
                      "   and invType ='Downpayment' "

        oDataTable = DBSetting.GetSQLQuery(QueryString, Session("dbName"))

        For Each drw In oDataTable.Rows
            iNextDocNo = drw("MaxTrans")
            Exit For
        Next

        Return "APDP-" & Session("brcode") & "-" & (iNextDocNo + 1).ToString.PadLeft(6, "0"c)
    End Function

    ''' <summary>
    ''' Uses the same max-plus-one rule on outgoingpaymenth, with the OutPay prefix and the session
    ''' branch.
    ''' </summary>
    Public Function GenerateOutgoingPaymentTransNo() As String
        Dim oDataTable As New DataTable
        Dim QueryString As String = ""
        Dim DBSetting As New BasePage
        Dim iNextDocNo As Long = 0

        QueryString = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " +
                      "FROM outgoingpaymenth " +
                      "where brcode='" & SqlText(Session("brcode")) & "' "


        oDataTable = DBSetting.GetSQLQuery(QueryString, Session("dbName"))

        For Each drw In oDataTable.Rows
            iNextDocNo = drw("MaxTrans")
            Exit For
        Next

        Return "OutPay-" & Session("brcode") & "-" & (iNextDocNo + 1).ToString.PadLeft(6, "0"c)
    End Function

    ''' <summary>
    ''' Adds the entered item as a line, or updates price and quantity when the item is already on
    ''' the document, then reloads the page.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveEdit.Click
        Dim sSqlQuery As String = ""
        Dim DBSetting As New BasePage
        Dim oDataTable As New DataTable

        ' The lookup covers the lines of the document in session (unsaved ones, with an empty
        ' transno, for a new document) of this branch and user. An item already on the list is
        ' updated instead of added a second time.
        sSqlQuery = "Select * " +
                    "from ardownpaymentinvoicel " +
                    "where transno='" & SqlText(Trim(Session("transNo"))) & "'" +
                    "        and brcode='" & SqlText(Session("brcode")) & "' " +
                    "       and usercd='" & SqlText(Session("usercd")) & "' " +
                    "       and itemcd='" & SqlText(Trim(txtItemCode.Text)) & "' "

        oDataTable = DBSetting.GetSQLQuery(sSqlQuery, Session("dbName"))

        If oDataTable.Rows.Count = 0 Then
            ' The new line is written with an empty transno, serno equal to the item code, openqty
            ' equal to qty, an empty lnstatus, the session warehouse and the current timestamp.
            ' Price and quantity must be numeric or CDbl throws.
            sSqlQuery = "Insert Into ardownpaymentinvoicel " +
                            "( transno, " +
                            "  brcode, " +
                            "  usercd, " +
                            "  serno, " +
                            "  itemcd, " +
                            "  itemnm, " +
                            "  uomcode, " +
                            "  unitprice, " +
                            "  qty, " +
                            "  openqty, " +
                            "  lnstatus, " +
                            "  wrhse, " +
                            "  dtAdded " +
                            " ) " +
                            "Values ( " +
                            " '', " +
                            " '" & SqlText(Session("brcode")) & "', " +
                            " '" & SqlText(Session("usercd")) & "', " +
                            " '" & SqlText(Trim(txtItemCode.Text)) & "', " +
                            " '" & SqlText(Trim(txtItemCode.Text)) & "', " +
                            " '" & SqlText(Trim(txtDescription.Text)) & "', " +
                            " '" & SqlText(Trim(txtUoM.Text)) & "', " +
                            " '" & CDbl(txtPrice.Text) & "', " +
                            " '" & CDbl(txtQty.Text) & "', " +
                            " '" & CDbl(txtQty.Text) & "', " +
                            " '', " +
                            " '" & SqlText(Session("fgWarehouseCode")) & "', " +
                            " now() " +
                            " ) "

            DBSetting.RunSQL(sSqlQuery, Session("dbName"))
        Else

            ' For an unsaved document the update matches the empty transno, item and user, but not
            ' the branch. For a saved one it matches transno and item only. Every matching row is
            ' updated.
            If Trim(Session("transNo")) = "" Then
                sSqlQuery = "Update ardownpaymentinvoicel " +
                                "Set    unitprice = '" & CDbl(txtPrice.Text) & "', " +
                                "   qty = '" & CDbl(txtQty.Text) & "'  " +
                                "Where transno = ''" +
                                "        and itemcd = '" & SqlText(Trim(txtItemCode.Text)) & "'" +
                                "        and usercd = '" & SqlText(Session("usercd")) & "' "
            Else
                sSqlQuery = "Update ardownpaymentinvoicel " +
                                "Set    unitprice = '" & CDbl(txtPrice.Text) & "', " +
                                "   qty = '" & CDbl(txtQty.Text) & "'  " +
                                "Where transno = '" & SqlText(Trim(Session("transNo"))) & "'" +
                                "        and itemcd = '" & SqlText(Trim(txtItemCode.Text)) & "' "
            End If
            DBSetting.RunSQL(sSqlQuery, Session("dbName"))

        End If

        ' The boxes are cleared and the session saved before the redirect, because
        ' Response.Redirect ends the current request and reloads the page with the updated line
        ' grid.
        txtItemCode.Text = ""
        txtQty.Text = ""
        txtDescription.Text = ""
        txtPrice.Text = ""
        txtUoM.Text = ""

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Leaving a non-draft document removes its unsaved lines and resets the session; a draft keeps
    ''' its session state.
    ''' </summary>
    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBack.Click
        If lblStatus.Text <> "Draft" Then
            RemoveUnSavedLine()
            InitializeSession()
        End If
        Response.Redirect("ARDownpaymentinvoicelistForm.aspx")
    End Sub

    ''' <summary>
    ''' The link's CommandArgument must hold at least three parts separated by semicolons: item
    ''' code, type and BOM ID. Fewer parts make the array indexing throw.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)

        Dim sSqlQuery As String = ""
        Dim DBSetting As New BasePage

        Dim strArgs As String() = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";"c)

        Dim sItemCode As String = strArgs(0)
        Dim sType As String = strArgs(1)
        Dim sBomID As String = strArgs(2)

        ' sBomID is compared numerically, and VB's And evaluates both sides. For example, type
        ' "FG" with BOM ID 12 deletes every line with bomID 12 for this transNo and user. Any
        ' other case deletes by item code.
        If sType = "FG" And sBomID > 0 Then
            sSqlQuery = "Delete From ardownpaymentinvoicel " +
                        "Where bomID='" & SqlText(Trim(sBomID)) & "' " +
                        "      and transno='" & SqlText(Session("transNo")) & "'" +
                        "      and usercd = '" & SqlText(Session("usercd")) & "' "
            DBSetting.RunSQL(sSqlQuery, Session("dbName"))
        Else
            sSqlQuery = "Delete From ardownpaymentinvoicel " +
                        "Where itemcd='" & SqlText(Trim(sItemCode)) & "' " +
                        "      and transno='" & SqlText(Session("transNo")) & "'" +
                        "      and usercd = '" & SqlText(Session("usercd")) & "' "
            DBSetting.RunSQL(sSqlQuery, Session("dbName"))
        End If

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)

    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into an empty string, and MySqlHelper.EscapeString
    ''' then escapes quotes and backslashes. Every session or text value placed inside quotes in
    ''' this page's SQL passes through here.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(Convert.ToString(value))
    End Function


End Class
