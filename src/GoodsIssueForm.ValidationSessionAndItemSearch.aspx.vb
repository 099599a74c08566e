Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Web.Services

Partial Public Class GoodsIssueForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs the header checks first, then the line and serial/batch checks, then the draft approval
    ''' check, and stops at the first failure after showing one popup. It returns True only when
    ''' every check passes. Each failure sets both the function name and Return to False.
    ''' </summary>
    Function ValidateFields() As Boolean

        If IsDate(txtTransDate.Text) = False Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            ValidateFields = False
            Return False
        Else
            ' DateDiff with DayOfYear counts whole days from the entered date to today, so a
            ' negative result means a date after today. For example, tomorrow gives -1 and is
            ' refused, while today gives 0 and passes.
            If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
                ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
                ValidateFields = False
                Return False
            End If
        End If

        If IsDate(txtDocumentDate.Text) = False Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            ValidateFields = False
            Return False
        Else
            ' The document date follows the same future-date rule. A past date of any age passes.
            If DateDiff(DateInterval.DayOfYear, CDate(txtDocumentDate.Text).Date, Now.Date) < 0 Then
                ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
                ValidateFields = False
                Return False
            End If
        End If

        If cboFromWarehouse.SelectedValue = "" Then
            ShowPopupMessage("Please select from warehose.", "No Entry!")
            ValidateFields = False
            Return False
        End If

        If cboType.SelectedValue = "" Then
            ShowPopupMessage("Please select a type.", "No Entry!")
            ValidateFields = False
            Return False
        End If

        If Trim(txtDocReference.Text) = "" Then
            ShowPopupMessage("Please enter a reference no.", "No Entry!")
            ValidateFields = False
            Return False
        Else
            ' The length is counted after trimming, so an 11-character reference with spaces
            ' around it still passes.
            If Len(Trim(txtDocReference.Text)) > 11 Then
                ShowPopupMessage("Reference no must not exceed 11 characters.", "Invalid Entry!")
                ValidateFields = False
                Return False
            End If
        End If

        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim bp As New BasePage

        ' An empty transNo in session means an unsaved issue. Its lines are found by branch and
        ' user with an empty transno, while a saved issue's lines are found by transno alone.
        If Session("transNo") = "" Then
            sSQL = "select p.serNo, " &
                "       p.itemcd, " &
                "       p.itemnm, " &
                "       p.qty, " &
                "       i.manageItemBy " &
                "From gissuel p Left Join Item I on p.itemcd = I.itmcode " &
                "where transno='' " &
                "       and brcode='" & Session("brcode") & "'" &
                "       and usercd='" & Session("usercd") & "'"
        Else
            sSQL = "select p.serNo, " &
               "       p.itemcd, " &
               "       p.itemnm, " &
               "       p.qty, " &
               "       i.manageItemBy " &
               "From gissuel  p Left Join Item I on p.itemcd = I.itmcode " &
               "where transno='" & Session("transNo") & "' "

        End If
        ' The left join keeps lines whose item code has no Item row, and manageItemBy is null for
        ' those lines.
        dt = bp.GetSQLQuery(sSQL, Session("dbName"))
        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            ValidateFields = False
            Return False
        Else
            'check the serials/batches of items managed by serial or batch
            For Each dr As DataRow In dt.Rows
                ' Only items whose management mode is anything other than NONE, with case ignored,
                ' must have serial or batch picks.
                If UCase(dr("manageItemBy")) <> "NONE" Then

                    Dim dtSerial As New DataTable
                    Dim dtSerialNo As New DataTable

                    ' Sums the picked qty rather than counting rows, so fractional batch picks add
                    ' up. ifnull turns a missing sum into 0. The filter uses the session transNo,
                    ' which matches the transNo written by the serial popup's insert, so it is
                    ' empty for an unsaved issue.
                    sSQL = "select ifnull(sum(qty),0) as serialCount " &
                        "From serialtrans p " &
                        "where p.transno='" & Session("transNo") & "' " &
                        "       and p.isActive = '1' " &
                        "       and p.fromModule = 'GI' " &
                        "       and p.itemcode ='" & MySqlHelper.EscapeString(dr("itemcd").ToString()) & "' " &
                        "       and p.addedByUser='" & Session("usercd") & "' "

                    dtSerial = bp.GetSQLQuery(sSQL, Session("dbName"))
                    If dtSerial.Rows.Count > 0 Then

                        ' An aggregate without GROUP BY yields one row, so this loop runs once. A
                        ' zero total is reported as no picks. Otherwise the total must equal the
                        ' line qty exactly, with no rounding. For example, a line qty of 5 with
                        ' picks of 2 and 2 totals 4 and is refused. The sum covers every pick of
                        ' this item by this user in the transaction, not only this line's picks.
                        For Each drStat As DataRow In dtSerial.Rows
                            If CDbl(drStat("serialCount")) = 0 Then
                                ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                                ValidateFields = False
                                Return False
                            End If

                            'compare number of serials above to the item qty
                            If CDbl(drStat("serialCount")) <> CDbl(dr("qty")) Then
                                ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                                ValidateFields = False
                                Return False
                            End If
                        Next

                        ' Lists each picked serial for the item so that each one can be looked up
                        ' in OSRI.
                        sSQL = "select itemCode, " &
                            "serialNo " &
                            "From serialtrans p " &
                            "where p.transno='" & Session("transNo") & "' " &
                            "       and p.isActive = '1' " &
                            "       and p.fromModule = 'GI' " &
                            "       and p.itemcode ='" & MySqlHelper.EscapeString(dr("itemcd").ToString()) & "' " &
                            "       and p.addedByUser='" & Session("usercd") & "' "

                        dtSerialNo = bp.GetSQLQuery(sSQL, Session("dbName"))
                        For Each drSerial As DataRow In dtSerialNo.Rows
                            Dim dtCheckSerial As New DataTable
                            ' Checks only that this item and serial pair exists in OSRI.
                            ' Warehouse, status and remaining qty are not checked here.
                            sSQL = "select serialNo " &
                                "From OSRI where itemcode ='" & MySqlHelper.EscapeString(dr("itemcd").ToString()) & "' " &
                                "       and serialNo ='" & MySqlHelper.EscapeString(drSerial("serialNo").ToString()) & "' "

                            dtCheckSerial = bp.GetSQLQuery(sSQL, Session("dbName"))
                            If dtCheckSerial.Rows.Count = 0 Then
                                ShowPopupMessage("Serial no " & drSerial("serialNo") & " does not exists for item " & dr("itemnm") & ". Kindly double check if this is correct.", "Serial no does not exists")
                                ValidateFields = False
                                Return False
                            End If

                        Next
                    Else
                        ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                        ValidateFields = False
                        Return False
                    End If
                End If
            Next
        End If

        ' When the session status is Draft, the draft is looked up with draftno equal to the
        ' session transNo. An approvalStat of 1 blocks posting, and a null value is read as 0 and
        ' passes.
        If Session("stat") = "Draft" Then
            sSQL = "select ifnull(approvalStat,0) as approvalStat " &
                "From gissueh " &
                "where draftno='" & Session("transNo") & "' "

            dt = bp.GetSQLQuery(sSQL, Session("dbName"))
            For Each dr As DataRow In dt.Rows
                If CDbl(dr("approvalStat")) = 1 Then
                    ShowPopupMessage("You cannot post this document, a pending approval request is currently ongoing.", "Cannot Post/Edit Document")
                    ValidateFields = False
                    Return False
                End If
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Takes the largest number held in the last six characters of this branch's transNos, adds one
    ''' and pads the result to six digits. For example, a largest value of GI-BR-000041 gives
    ''' GI-BR-000042. With no rows, ifnull gives 0 and the first number is GI-BR-000001.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim lastTransNo As Long = 0
        Dim bp As New BasePage

        sSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
               "FROM gissueh where brcode='" & Session("brcode") & "'"

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))
        For Each drow As DataRow In dt.Rows
            lastTransNo = drow("MaxTrans")
            Exit For
        Next

        Return "GI-" & Session("brcode") & "-" & (lastTransNo + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Draft numbers share one sequence across all branches, because this query has no branch
    ''' filter and the prefix carries no branch code. For example, a largest draft of 000009 gives
    ''' DRAFT-GI-000010.
    ''' </summary>
    Function GenerateNewDraftNo() As String
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim lastTransNo As Long = 0
        Dim bp As New BasePage

        sSQL = "SELECT  ifnull(max(cast(right(DraftNo,6) as unsigned)),0) as MaxTrans " & _
               "FROM gissueh"

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))
        For Each drow As DataRow In dt.Rows
            lastTransNo = drow("MaxTrans")
            Exit For
        Next

        Return "DRAFT-GI-" & (lastTransNo + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Any cleanup must run before the redirect, because Response.Redirect with one argument ends
    ''' the request and nothing after it runs.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        'delete unsaved lines if status is not draft
        If lblStatus.Text <> "Draft" Then
            RemoveUnsaveLines()
        End If

        Response.Redirect("GoodsIssueListForm.aspx")
    End Sub

    ''' <summary>
    ''' The link's CommandArgument carries the line ID. The line is deleted first, and then only its
    ''' GI picks for the same LID and session transno, so picks on other lines stay. SaveSession
    ''' stores the header entries before the reload, and GetSession can read them back afterwards.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim sSQL As String = ""
        Dim bp As New BasePage
        Dim lineID As String = TryCast(sender, LinkButton).CommandArgument

        sSQL = "Delete From gissuel " &
            "Where gissuelID ='" & MySqlHelper.EscapeString(lineID) & "' "

        bp.RunSQL(sSQL, Session("dbName"))

        'delete serials
        sSQL = "Delete From serialtrans Where `LID`='" & MySqlHelper.EscapeString(Trim(lineID)) & "' " &
            "   and fromModule = 'GI' " &
            "   and transno = '" & Session("transno") & "' "

        bp.RunSQL(sSQL, Session("dbName"))

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Both strings are JavaScript-encoded, so quotes or line breaks in a message cannot end the
    ''' script literal. Every call uses the key Alert, and a script block with a type and key
    ''' already registered is not added again, so only the first message in a request is shown.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & HttpUtility.JavaScriptStringEncode(messageHeading) & "', '" & HttpUtility.JavaScriptStringEncode(message) & "');", True)
    End Sub

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
        Session("transNo") = "" 'reset existing 
        InitializeSession() 'clear header session
        PopulateItems() 'reset existing session
        ClearFields() 'clear header fields
        EnableFields(True)

        txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        ' GenerateNewTransNo only reads the current maximum, so the number shown is the next one
        ' at this moment. Nothing is written to the database here.
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"

        btnPost.Visible = True
        btnCancel.Visible = True

        ' The status was set to New just above, so this check always disables the print button in
        ' this handler.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        ' btnAddNew is looked up inside ActionPanel and hidden only if it is found, so a layout
        ' without it raises no error.
        Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If

        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
    End Sub

    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        Session("EditMode") = "True"
        EnableFields(True)
        btnPost.Visible = True
        btnSaveAsDraft.Visible = True
        btnCancel.Visible = True

        ' The print button follows the status label as it already stands, so a New issue being
        ' edited keeps printing disabled.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        Dim btn As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btn) Then
            btn.Visible = False
        End If

        btnEdit.Visible = False
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False

        EnableDisableGvList(True)
    End Sub

    ''' <summary>
    ''' Blanks the same six keys as ClearSession. A blank transdate makes GetSession restore nothing
    ''' afterwards.
    ''' </summary>
    Sub InitializeSession()

        Session("issuetype") = ""
        Session("remarks") = ""
        Session("docreference") = ""
        Session("documentDate") = ""
        Session("fromWarehouse") = ""
        Session("transdate") = ""
    End Sub

    ''' <summary>
    ''' Restores the fields only when the stored transdate is a date. Setting SelectedValue to a
    ''' value that is not in the list raises an error, so the stored warehouse and type must still
    ''' be among the list items.
    ''' </summary>
    Sub GetSession()
        If IsDate(Session("transdate")) Then
            txtTransDate.Text = Session("transdate")
            txtDocumentDate.Text = Session("documentDate")
            cboFromWarehouse.SelectedValue = Session("fromWarehouse")
            cboType.SelectedValue = Session("issuetype")
            txtRemarks.Text = Session("remarks")
            txtDocReference.Text = Session("docreference")
        End If
    End Sub

    Sub ClearSession()
        Session("transdate") = ""
        Session("documentDate") = ""
        Session("fromWarehouse") = ""
        Session("issuetype") = ""
        Session("remarks") = ""
        Session("docreference") = ""
    End Sub

    ''' <summary>
    ''' Only the remarks and the reference are trimmed. The dates are stored as typed, so
    ''' GetSession's IsDate check decides later whether anything is restored.
    ''' </summary>
    Sub SaveSession()
        Session("issuetype") = cboType.SelectedValue
        Session("remarks") = Trim(txtRemarks.Text)
        Session("docreference") = Trim(txtDocReference.Text)
        Session("documentDate") = txtDocumentDate.Text
        Session("fromWarehouse") = cboFromWarehouse.SelectedValue
        Session("transdate") = txtTransDate.Text
    End Sub

    ''' <summary>
    ''' A page method that client script can call with session access. It updates only three keys,
    ''' trims two of them but not docreference, and always returns "Saved".
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(issuetype As String, remarks As String, docreference As String) As String

        HttpContext.Current.Session("issuetype") = Trim(issuetype)
        HttpContext.Current.Session("remarks") = Trim(remarks)
        HttpContext.Current.Session("docreference") = docreference

        Return "Saved"
    End Function

    ''' <summary>
    ''' When both the Q_ and U_ warehouse filter flags are Y, items are limited to the item groups
    ''' granted to this user for the chosen warehouse. The exception is a user who holds group 165
    ''' there, for whom no group filter is added.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""
        Dim stringCon As String = ""

        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            sSQL = "select itemgroupCode " &
                    "FROM warehousecontroll l " &
                    " Left Join warehousecontrolh h on l.code=h.code " &
                    " Where h.isActive = 1 " &
                    "     and l.itemgroupCode = '165' " & _
                    "    and h.username = '" & MySqlHelper.EscapeString(Convert.ToString(Session("usernm"))) & "' " &
                    "     and l.whsecode = '" & MySqlHelper.EscapeString(cboFromWarehouse.SelectedValue) & "' "

            dt = bp.GetSQLQuery(sSQL, Session("dbName"))
            If dt.Rows.Count = 0 Then
                stringCon = "   and itmsgrpcod in (select itemgroupCode " &
                    "                      FROM warehousecontroll l " &
                    "                       Left Join warehousecontrolh h on l.code=h.code " &
                    "                       Where h.isActive = 1 " &
                    "                           and h.username = '" & MySqlHelper.EscapeString(Convert.ToString(Session("usernm"))) & "' " &
                    "                           and l.whsecode = '" & MySqlHelper.EscapeString(cboFromWarehouse.SelectedValue) & "')  "
            End If
        End If

        ' Returns at most 20 active inventory items that have stock above zero in this branch and
        ' warehouse and match the text in name or code. A backslash is doubled before EscapeString
        ' doubles it again, so LIKE receives an escaped backslash and matches it literally. % and
        ' _ are not escaped and still act as wildcards.
        sSQL = "select itmnme, " & _
                "       itmcode " & _
                "From Item i where ( (i.invntItem = 1 and i.isActive=1) " & _
                 " ) " & _
                "   and itmcode in (select itemCode " &
                "                   from itembranch " &
                "                   where brcode = '" & Session("brcode") & "'" & _
                "                       and warehouse = '" & MySqlHelper.EscapeString(cboFromWarehouse.SelectedValue) & "' " &
                "                       and onHand > 0) " &
                "   AND (itmnme like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' OR itmcode LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%') " & stringCon &
                "Order by itmnme " &
                "LIMIT 20"

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Matches on name only, with no branch, warehouse, stock, group or row limit. Paging through
    ''' OnPageIndexChanging therefore shows a broader list than the search button does.
    ''' </summary>
    Sub PopulateSearchItem(sSearch As String)

        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim sSQL As String = ""

        sSQL = "select itmnme, " & _
                "       itmcode " & _
                "From Item i where itmnme Like '%" & MySqlHelper.EscapeString(Trim(sSearch).Replace("\", "\\")) & "%'" & _
                "    and ( (i.invntItem = 1 and i.isActive=1) " & _
                " ) Order by itmnme "

        dt = bp.GetSQLQuery(sSQL, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()
    End Sub

    ''' <summary>
    ''' Reads the selected row by fixed cell index: 1 is the code, 2 the name and 9 the management
    ''' mode, so a column change shifts these values. The popup fields filled here are the ones
    ''' btnAddSerialNoPop_Click later reads for its delete, insert and total check.
    ''' </summary>
    Protected Sub OnSelectedTransferItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim itemcode As String = gvList.SelectedRow.Cells(1).Text
        Dim itemname As String = gvList.SelectedRow.Cells(2).Text
        Dim manage As String = UCase(gvList.SelectedRow.Cells(9).Text)
        Dim txtItemQty As TextBox = TryCast(gvList.SelectedRow.Cells(0).FindControl("txtItemQty"), TextBox)
        Dim lblSerID As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblLineID"), Label)
        Dim sSerID As String = lblSerID.Text

        ' The mode text is upper-cased above, so NONE is matched in any case. Any other mode opens
        ' the popup once the qty is numeric.
        If manage = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
        Else
            If Not IsNumeric(txtItemQty.Text) Then
                ShowPopupMessage("Kindly add a valid qty first before adding a serial/batch.", "Qty not valid")
            Else
                txtItemCodePop.Text = itemcode
                txtItemNamePop.Text = itemname
                txtItemQtyPop.Text = txtItemQty.Text
                txtItemLineID.Text = sSerID

                PopulateSerialAndBatches(itemcode, Session("transNo"), manage, sSerID)

                ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            End If
        End If

    End Sub

End Class
