Imports System.Data
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Web.UI
Imports AjaxControlToolkit
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Script.Serialization
Imports System.Web
Partial Public Class InventoryTransferForm
    Inherits System.Web.UI.Page

    Public Function ValidateFields() As Boolean
        Dim IsTrue As Boolean = False
        IsTrue = False

        ' DateDiff counts days from the entered date to today, so a result below zero means the
        ' entered date is after today; for example, an entered date of 03/05 with today 03/04
        ' gives -1 and is rejected. The time of day is dropped on both sides, so today's date
        ' passes.
        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return IsTrue
        Else
            If DateDiff(DateInterval.DayOfYear, CType(txtTransDate.Text, Date).Date, Now.Date) < 0 Then
                ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
                Return IsTrue
            End If
        End If

        If Not IsDate(txtDocumentDate.Text) Then
            ShowPopupMessage("Please enter a valid document date.", "Invalid Entry!")
            Return IsTrue
        Else
            If DateDiff(DateInterval.DayOfYear, CType(txtDocumentDate.Text, Date).Date, Now.Date) < 0 Then
                ShowPopupMessage("Document date cannot be a future date.", "Invalid Entry!")
                Return IsTrue
            End If
        End If

        ' An empty SelectedValue means no warehouse was picked. Each check stops at the first
        ' failure, so the user sees only one message per attempt.
        If cboFromWarehouse.SelectedValue = "" Then
            ShowPopupMessage("Please select from warehose.", "No Entry!")
            Return IsTrue
        End If

        If cboToWarehouse.SelectedValue = "" Then
            ShowPopupMessage("Please select to warehose.", "No Entry!")
            Return IsTrue
        End If

        ' A non-numeric box count is quietly set to 0 rather than rejected. Validation therefore
        ' never fails on this field.
        If Not IsNumeric(txtNoofBox.Text) Then
            txtNoofBox.Text = "0"
        End If

        Dim dt As DataTable = New DataTable
        Dim sqlstring As String = ""
        Dim UtilityB As BasePage = New BasePage

        ' An empty transNo means the transaction has not been saved yet. Its lines carry a blank
        ' transno and are told apart by branch and user. A saved transaction's lines are found by
        ' transNo alone.
        If Session("transNo") = "" Then
            sqlstring = "select p.troutln as lid, " &
                          "       p.serNo, " &
                          "       p.itemcd, " &
                          "       p.itemnm, " &
                          "       p.qty, " &
                          "       i.manageItemBy " &
                          "From InventoryTransferl p " &
                          "Left Join Item I on p.itemcd = I.itmcode " &
                          "where transno='' " &
                          "       and brcode='" & SqlValue(Session("brcode")) & "'" &
                          "       and usercd='" & SqlValue(Session("usercd")) & "'"
        Else
            sqlstring = "select p.troutln as lid, " &
                          "       p.serNo, " &
                          "       p.itemcd, " &
                          "       p.itemnm, " &
                          "       p.qty, " &
                          "       i.manageItemBy " &
                          "From InventoryTransferl p " &
                          "Left Join Item I on p.itemcd = I.itmcode " &
                          "where transno='" & SqlValue(Session("transNo")) & "' "
        End If

        dt = UtilityB.GetSQLQuery(sqlstring, Session("dbName"))

        ' A transaction with no lines cannot pass validation, whether it is new or saved.
        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return IsTrue
        End If

        For Each row In dt.Rows
            ' Only items whose manageItemBy is not NONE, compared without regard to case, need
            ' serial or batch checks. Other items pass through the loop untouched.
            If UCase(row("manageItemBy")) <> "NONE" Then
                Dim dte2 As DataTable = New DataTable
                Dim dte As DataTable = New DataTable

                ' The serial quantities are summed for this line only, matched by transaction,
                ' module IT, line id, item and the current user. ifnull turns an empty match into
                ' 0, so a line with no serials reaches the "enter a serial" message below.
                sqlstring = "select ifnull(sum(qty),0) as serialCount " &
                                      "From serialtrans p " &
                                      "where p.transno='" & SqlValue(Session("transNo")) & "' " &
                                      "       and p.isActive = '1' " &
                                      "       and p.fromModule = 'IT' " &
                                      "       and p.LID = '" & SqlValue(row("lid")) & "' " &
                                      "       and p.itemcode ='" & SqlValue(row("itemcd")) & "' " &
                                      "       and p.addedByUser='" & SqlValue(Session("usercd")) & "' "

                dte2 = UtilityB.GetSQLQuery(sqlstring, Session("dbName"))

                If dte2.Rows.Count > 0 Then
                    For Each row2 In dte2.Rows
                        If CDbl(row2("serialCount")) = 0 Then
                            ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                            Return IsTrue
                        Else
                            ' The serial quantity must match the line quantity exactly; for
                            ' example, qty 5 with serials totalling 3 is rejected. Both sides are
                            ' converted with CDbl, so 5 and 5.0 compare equal.
                            If CDbl(row2("serialCount")) <> CDbl(row("qty")) Then
                                ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                                Return IsTrue
                            End If
                        End If
                    Next
                    'recheck if serial does exists in OSRI
                    sqlstring = "select itemCode, serialNo " &
                                      "From serialtrans p " &
                                      "where p.transno='" & SqlValue(Session("transNo")) & "' " &
                                      "       and p.isActive = '1' " &
                                      "       and p.fromModule = 'IT' " &
                                      "       and p.LID = '" & SqlValue(row("lid")) & "' " &
                                      "       and p.itemcode ='" & SqlValue(row("itemcd")) & "' " &
                                      "       and p.addedByUser='" & SqlValue(Session("usercd")) & "' "

                    dte = UtilityB.GetSQLQuery(sqlstring, Session("dbName"))

                    For Each row_s In dte.Rows
                        Dim dt_OSRI As DataTable = New DataTable

                        sqlstring = "select serialNo " &
                                      "From OSRI" &
                                      " where itemcode ='" & SqlValue(row("itemcd")) & "' " &
                                      "       and serialNo ='" & SqlValue(row_s("serialNo")) & "' "

                        dt_OSRI = UtilityB.GetSQLQuery(sqlstring, Session("dbName"))

                        ' A serial counts as existing only if OSRI has the same serial number
                        ' under this line's item code. The first missing serial stops validation
                        ' and is named in the message.
                        If dt_OSRI.Rows.Count = 0 Then
                            ShowPopupMessage("Serial no " & row_s("serialNo") & " does not exists for item " & row("itemnm") & ". Kindly double check if this is correct.", "Serial no does not exists")
                            Return IsTrue
                        End If
                    Next
                Else
                    ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                    Return IsTrue
                End If

            End If
        Next

        ' True is reached only after every check above has passed for every line.
        IsTrue = True
        ValidateFields = IsTrue

    End Function

    Public Function GenerateNewTransNo() As String
        Dim dt As DataTable = New DataTable
        Dim sqlstring As String = ""
        Dim docNo As Long = 0
        Dim UtilityB As BasePage = New BasePage

        ' The number part is taken as the last six characters of transNo, read as an unsigned
        ' number, with the highest value for this branch kept. For example, if the highest is
        ' IT-01-000041, the result is 41 and the next number is IT-01-000042. A branch with no
        ' transfers gets 0, giving 000001.
        sqlstring = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " &
                    "FROM InventoryTransferh " &
                    "where brcode='" & SqlValue(Session("brcode")) & "'"

        dt = UtilityB.GetSQLQuery(sqlstring, Session("dbName"))

        ' The aggregate query returns a single row, so only the first row is read.
        For Each row In dt.Rows
            docNo = CLng(row("MaxTrans"))
            Exit For
        Next

        'generate new trans no
        Return "IT-" & Session("brcode") & "-" & (CLng(docNo + 1)).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' When the status is not Draft, unsaved lines are removed and the header session values are
    ''' blanked before leaving. A Draft keeps its session data.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        If lblStatus.Text <> "Draft" Then
            'delete all items that aren't save
            RemoveUnsavedLine()
            'prepare the session for blank values
            InitializeSession()
        End If

        Response.Redirect("InventoryTransferListForm.aspx")
    End Sub

    ''' <summary>
    ''' The LinkButton's CommandArgument holds the line id (troutln). The line and its IT serial
    ''' rows for the current transaction are deleted together, so no serials are left pointing at a
    ''' removed line.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim sqlstring As String = ""
        Dim UtilityB As BasePage = New BasePage

        Dim deleteButton As LinkButton = TryCast(sender, LinkButton)
        Dim id As String = deleteButton.CommandArgument

        sqlstring = "Delete From InventoryTransferl Where `troutln`='" & SqlValue(Trim(id)) & "' "

        UtilityB.RunSQL(sqlstring, Session("dbName"))

        sqlstring = "Delete From serialtrans Where `LID`='" & SqlValue(Trim(id)) & "'" &
                    "    and fromModule = 'IT'" &
                    "    and transno = '" & SqlValue(Session("transno")) & "' "

        UtilityB.RunSQL(sqlstring, Session("dbName"))

        ' The header fields are stored in session before the redirect, so GetSession can put them
        ' back after the page reloads.
        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Every value built into SQL in this file passes through here. MySqlHelper.EscapeString
    ''' escapes quotes and backslashes, and Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function SqlValue(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' The heading and message are JavaScript-encoded so that quotes or line breaks cannot
        ' break the script literal. All popups use the key "Alert", and ScriptManager ignores a
        ' second block registered under the same key in one request.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & HttpUtility.JavaScriptStringEncode(messageHeading) & "', '" & HttpUtility.JavaScriptStringEncode(message) & "');", True)
    End Sub

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
        ' A blank transNo marks the form as a new, unsaved transaction. New lines are then stored
        ' with a blank transno for this branch and user.
        Session("transNo") = ""

        'initialize to blank value the sessions used
        InitializeSession()
        PopulateItems()

        'clear the fields and prepare for input
        ClearFields()
        EnableFields(True)

        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        ' The number is only read from the current maximum. Nothing is written to the database at
        ' this point.
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"
        btnPost.Visible = True
        btnCancel.Visible = True

        ' The status was just set to New, so this check takes the Else branch and printing stays
        ' disabled.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        Dim btnAddNew As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then
            btnAddNew.Visible = False
        End If

        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
    End Sub

    ''' <summary>
    ''' Blanking transdate also makes GetSession skip restoring, because an empty string is not a
    ''' date.
    ''' </summary>
    Public Sub InitializeSession()
        Session("tobrcode") = ""
        Session("remarks") = ""
        Session("noofboxes") = ""
        Session("prfNo") = ""
        Session("documentDate") = ""
        Session("fromWarehouse") = ""
        Session("toWarehouse") = ""
        Session("transdate") = ""
    End Sub

    Public Sub GetSession()
        ' Values are restored only when a valid transaction date was saved earlier. This keeps
        ' blank session values from overwriting the form after InitializeSession.
        If IsDate(Session("transdate")) Then
            txtTransDate.Text = Session("transdate")
            txtDocumentDate.Text = Session("documentDate")
            cboFromWarehouse.SelectedValue = Session("fromWarehouse")
            cboToWarehouse.SelectedValue = Session("toWarehouse")
            txtRemarks.Text = Session("remarks")
            txtNoofBox.Text = Session("noofboxes")
            txtPrfNo.Text = Session("prfNo")
        End If
    End Sub

    ''' <summary>
    ''' The text fields are trimmed before they are stored, but the dates are stored exactly as
    ''' typed. tobrcode is not written here; only SaveSessionWeb sets it.
    ''' </summary>
    Public Sub SaveSession()
        Session("remarks") = Trim(txtRemarks.Text)
        Session("noofboxes") = Trim(txtNoofBox.Text)
        Session("prfNo") = Trim(txtPrfNo.Text)
        Session("documentDate") = txtDocumentDate.Text
        Session("fromWarehouse") = cboFromWarehouse.SelectedValue
        Session("toWarehouse") = cboToWarehouse.SelectedValue
        Session("transdate") = txtTransDate.Text
    End Sub


    ''' <summary>
    ''' This is a page method that client script can call without a postback. Because it is Shared
    ''' it cannot reach page controls, so it writes straight to the session, which EnableSession
    ''' makes available. noofboxes and prfNo are stored untrimmed.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(ByVal tobrcode As String, ByVal remarks As String, ByVal noofboxes As String, ByVal prfNo As String) As String
        HttpContext.Current.Session("tobrcode") = Trim(tobrcode)
        HttpContext.Current.Session("remarks") = Trim(remarks)
        HttpContext.Current.Session("noofboxes") = noofboxes
        HttpContext.Current.Session("prfNo") = prfNo

        Return "Saved"
    End Function

    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As DataTable = New DataTable
        Dim utilityB As BasePage = New BasePage
        Dim sqlstring As String = ""
        Dim sWHEntry As String = ""

        ' The warehouse filter applies only when both the Q_ and U_ session flags are "Y". It is
        ' added only when the user has no active warehouse-control line for item group 165 on the
        ' source warehouse. In that case, results are limited to the item groups on the user's
        ' active control lines for that warehouse.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            sqlstring = "select itemgroupCode " &
                                "FROM warehousecontroll l " &
                                " Left Join warehousecontrolh h on l.code=h.code " &
                                " Where h.isActive = 1 " &
                                "     and l.itemgroupCode = '" & "165" & "' " &
                                "    and h.username = '" & SqlValue(Session("usernm")) & "' " &
                                "     and l.whsecode = '" & SqlValue(cboFromWarehouse.SelectedValue) & "' "

            dt = utilityB.GetSQLQuery(sqlstring, Session("dbName"))
            If dt.Rows.Count() = 0 Then
                sWHEntry = "   and itmsgrpcod in (select itemgroupCode " &
                                                    "                      FROM warehousecontroll l " &
                                                    "                       Left Join warehousecontrolh h on l.code=h.code " &
                                                    "                       Where h.isActive = 1 " &
                                                    "                           and h.username = '" & SqlValue(Session("usernm")) & "' " &
                                                    "                           and l.whsecode = '" & SqlValue(cboFromWarehouse.SelectedValue) & "')  "
            End If
        End If

        ' Each backslash in the search text becomes four backslashes, and each quote is doubled.
        ' The MySQL string literal turns four backslashes into two, and LIKE then reads those two
        ' as one literal backslash. Only active inventory items with stock above zero in this
        ' branch's source warehouse are listed.
        sqlstring = "select itmnme, " &
                                    "       itmcode " &
                                    "From Item i " &
                                    "where (itmnme like '%" & Replace(Replace(Trim(txtSearchItem.Text), "\", "\\\\"), "'", "''") & "%' " &
                                    "       OR itmcode LIKE '%" & Replace(Replace(Trim(txtSearchItem.Text), "\", "\\\\"), "'", "''") & "%' " &
                                    ") " &
                                    "   And ( (i.invntItem = 1 And i.isActive=1)  ) " &
                                    "   And itmcode in (select itemCode " &
                                    "                   from itembranch" &
                                    "                   where brcode = '" & SqlValue(Session("brcode")) & "'" &
                                    "                       and warehouse = '" & SqlValue(cboFromWarehouse.SelectedValue) & "' " &
                                    "                       and onHand > 0) " &
                                    sWHEntry &
                                    "Order by itmnme "

        dt = utilityB.GetSQLQuery(sqlstring, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ' The postback closes the client popup, so it is reopened after the grid is bound.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Unlike the button search, this lists every active inventory item that matches the text, with
    ''' no branch, warehouse or stock filter. Backslashes are only doubled here.
    ''' </summary>
    Public Sub PopulateSearchItem(ByVal sSearch As String)
        Dim dt As DataTable = New DataTable
        Dim utilityB As BasePage = New BasePage
        Dim sqlstring As String = ""

        sqlstring = "select itmnme, " &
                                    "       itmcode " &
                                    "From Item i " &
                                    "where (itmnme like '%" & Replace(Replace(Trim(sSearch), "\", "\\"), "'", "''") & "%' " &
                                    "        OR itmcode LIKE '%" & Replace(Replace(Trim(sSearch), "\", "\\"), "'", "''") & "%' " &
                                    ") " &
                                    "   And ( (i.invntItem = 1 And i.isActive=1)  ) " &
                                    "Order by itmnme "

        dt = utilityB.GetSQLQuery(sqlstring, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()
    End Sub

    Protected Sub OnSelectedTransferItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        ' The cells are read by position: 1 is the item code, 2 the name and 7 the manage-by
        ' value. Reordering the columns of gvList would break these reads. The quantity textbox
        ' and the line id label live in the template of cell 0.
        Dim sItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim sItemName As String = gvList.SelectedRow.Cells(2).Text
        Dim sManageBy As String = UCase(gvList.SelectedRow.Cells(7).Text)
        Dim txtItemQty As TextBox = TryCast(gvList.SelectedRow.Cells(0).FindControl("txtItemQty"), TextBox)
        Dim txtLineNumber As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblLineID"), Label)
        Dim sLineNumber As String = txtLineNumber.Text

        If sManageBy = "NONE" Then
            ShowPopupMessage("There Is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        Else
            ' A numeric quantity is required because the serial popup uses it as the target count
            ' for serials.
            If Not IsNumeric(txtItemQty.Text) Then
                ShowPopupMessage("Kindly add a valid qty first before adding a serial/batch.", "Qty Not valid")
                Exit Sub
            End If
        End If


        txtItemCodePop.Text = sItemCode
        txtItemNamePop.Text = sItemName
        txtItemQtyPop.Text = txtItemQty.Text
        txtItemLineID.Text = sLineNumber
        ' ListBox1 is cleared before the popup is filled for the chosen line, so entries from an
        ' earlier item do not carry over.
        ListBox1.Items.Clear()
        PopulateSerialAndBatches(sItemCode, Session("transNo"), sManageBy, sLineNumber)

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)

    End Sub

    ''' <summary>
    ''' The page index is set first and then the search runs again. This rebinds gvItemList on the
    ''' new page and reopens the popup.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvItemList.PageIndex = e.NewPageIndex
        btnSearchItem_Click(sender, e)
    End Sub

    Public Sub PopulateSerial(ByVal mTransNo As String, ByVal mItemCode As String)
        Dim dt As DataTable = New DataTable
        Dim utilityB As BasePage = New BasePage
        Dim sqlstring As String = ""

        ' These are the active IT serial rows for this item and transaction, with the expiration
        ' date formatted as month/day/year. They are sorted by serial and then by the time they
        ' were added.
        sqlstring = "select serialNo, " &
                                "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " &
                            "From serialtrans " &
                            " where itemcode = '" & SqlValue(mItemCode) & "' " &
                            "   and isActive = '1' " &
                            "   and fromModule = 'IT' " &
                            "   and transNo = '" & SqlValue(Trim(mTransNo)) & "'" &
                            " Order by serialNo, dtAdded"

        dt = utilityB.GetSQLQuery(sqlstring, Session("dbName"))

        gvSerial.DataSource = dt
        gvSerial.DataBind()

        ' Column 2 shows only while the transaction is unsaved, with an empty transNo. Once saved,
        ' it is hidden.
        If Session("transNo") = "" Then
            gvSerial.Columns(2).Visible = True
        Else
            gvSerial.Columns(2).Visible = False
        End If

        ' VB converts the popup quantity text to a number for this comparison. Once the number of
        ' serial rows reaches the quantity (for example, 3 rows for qty 3), adding more is
        ' disabled.
        If dt.Rows.Count = txtItemQtyPop.Text Then
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If
    End Sub

End Class
