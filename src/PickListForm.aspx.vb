Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports BeldeTix.QCore
Imports System.Web
Imports System.Web.UI.WebControls.Expressions

Public Class PickListForm
    Inherits System.Web.UI.Page

    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' Formats a quantity with the pattern stored in Session("Q_FormatQty"). Text that is not
    ''' numeric comes back as an empty string. If the pattern were "{0:N2}", an input of "1234.5"
    ''' would come back as "1,234.50". ViewSeialBatch passes both a Double and raw text through this
    ''' function into the serial popup.
    ''' </summary>
    Function DisplayQty(iValue As String) As String

        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function
    ''' <summary>
    ''' Formats a value with the price pattern in Session("Q_FormatPrice"). The parameter is already
    ''' a Double, so the result is the formatted number unless the session pattern is missing or
    ''' invalid.
    ''' </summary>
    Function DisplayPrice(iValue As Double) As String

        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
    End Function
    ''' <summary>
    ''' Formats a value with the percent pattern kept in Session("Q_FormatPercent"). It follows the
    ''' same route as DisplayPrice.
    ''' </summary>
    Function DisplayPercent(iValue As Double) As String

        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Runs on every request, including postbacks. InitiatePageDisplay sends users with no session
    ''' to the login page before Load runs, and it fills the master page header.
    ''' </summary>
    Private Sub PickListForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Pick List Details")
    End Sub

    ''' <summary>
    ''' Combos and data load on the first request only. On postbacks, view state keeps the grid, the
    ''' combos and the user's edits. PopulateUsers must run before LoadData, because ViewData
    ''' selects values in cboUser and cboPicker, and those values need to exist as items first.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateUsers()
            LoadData()
        End If
    End Sub
    ''' <summary>
    ''' Fills the two user combos from the same list of active users, sorted by name. Each item
    ''' shows usernm and carries usercd as its value. The "Please Select" placeholder goes in first
    ''' with an empty value, so an unchosen combo posts back an empty code.
    ''' </summary>
    Sub PopulateUsers()
        Dim mDt As New DataTable
        Dim lbase As New BasePage
        Dim lSQL As String = ""

        lSQL = "select usercd, usernm from users " &
               "where inactive='0' " &
               "Order by usernm "

        mDt = lbase.GetSQLQuery(lSQL, Session("dbName"))
        cboUser.Items.Clear()
        cboPicker.Items.Clear()
        ' Clearing both lists before adding items keeps a second call from doubling the entries.
        cboUser.Items.Add(New ListItem("Please Select", ""))
        cboPicker.Items.Add(New ListItem("Please Select", ""))
        For Each row In mDt.Rows
            cboUser.Items.Add(New ListItem(row.Item("usernm"), row.Item("usercd")))
            cboPicker.Items.Add(New ListItem(row.Item("usernm"), row.Item("usercd")))
        Next
    End Sub

    ''' <summary>
    ''' Loads the pick-list header whose id is in Session("ID") into the header controls. It then
    ''' binds the lines through PopulateItems and sets which fields and buttons are enabled for the
    ''' header's status. The loop handles the first returned row and then exits. With no matching
    ''' header, nothing is filled and the controls keep their current state.
    ''' </summary>
    Sub ViewData()
        Dim lbase As New BasePage
        Dim mDt As New DataTable
        Dim lSQL As String = ""

        ' Null picker and remarks come back as empty strings, so the Trim test and the text
        ' assignment below never see DBNull.
        lSQL = "select id, pickDate, usercode, ifnull(picker,'') as picker, stat, ifnull(remarks,'') as remarks From picklisth p Where p.id='" & Session("ID") & "'"
        mDt = lbase.GetSQLQuery(lSQL, Session("dbName"))
        For Each row In mDt.Rows
            lblID.Text = row.Item("ID")
            lblStatus.Text = row.Item("stat")
            txtPickDate.Text = Format(CDate(row.Item("pickDate")), "MM/dd/yyyy")
            txtRemarks.Text = row.Item("remarks")
            ' A saved user code can be missing from the active-user list, for example an inactive
            ' user. It is added with the code as both text and value, so that setting
            ' SelectedValue to it does not throw.
            If cboUser.Items.FindByValue(row.Item("usercode").ToString) Is Nothing Then cboUser.Items.Add(New ListItem(row.Item("usercode").ToString, row.Item("usercode").ToString))
            cboUser.SelectedValue = row.Item("usercode")
            ' A blank picker defaults to the signed-in user's code. Otherwise the saved picker is
            ' selected, and it is added to the list first when it is not among the active users.
            If Trim(row.Item("picker")) = "" Then
                cboPicker.SelectedValue = Session("usercd")
            Else
                If cboPicker.Items.FindByValue(row.Item("picker").ToString) Is Nothing Then cboPicker.Items.Add(New ListItem(row.Item("picker").ToString, row.Item("picker").ToString))
                cboPicker.SelectedValue = row.Item("picker")
            End If
            ' The grid has to be bound before EnableFields runs, because EnableFields walks gvSO's
            ' rows to toggle each picked-qty textbox.
            Call PopulateItems()
            ' The status is compared in upper case, so "Closed" in any casing locks the whole
            ' form. A closed pick list can no longer be edited, saved, released or bulk-edited.
            If UCase(lblStatus.Text) = "CLOSED" Then
                Call EnableFields(False)
                btnRelease.Enabled = False
                btnDone.Enabled = False
                btnCancel.Enabled = False
                btnClearAll.Enabled = False
                btnPickAll.Enabled = False
                Exit For
            Else
                Call EnableFields(True)
                ' For open pick lists, Release stays disabled after every reload. Only a
                ' successful Done turns it back on, which forces the picked quantities to be saved
                ' before a delivery is generated from them.
                btnRelease.Enabled = False
                Exit For
            End If

        Next


    End Sub

    ''' <summary>
    ''' Saves the header and every line's picked quantity, then derives the header status from the
    ''' totals. All rows are checked first, and the first invalid row stops the save before anything
    ''' is written. Cells are read by position: 6 is the description, 7 the line text later stored
    ''' as uoMCode, 9 the released qty, 10 the available qty and 11 the picked-qty textbox.
    ''' </summary>
    Protected Sub btnDone_Click(sender As Object, e As EventArgs) Handles btnDone.Click

        Dim lbase As New BasePage
        Dim lSQL As String = ""

        ' The pick date has to parse as a date, because it is later reformatted to yyyy-MM-dd for
        ' the header update.
        If Not IsDate(txtPickDate.Text) Then
            ShowPopupMessage("Kindly enter a valid pick date.", "Invalid Entry")
            Exit Sub
        End If

        ' This is the validation pass. A row fails when its picked qty is not numeric or exceeds
        ' the released qty. An inventory item (invType "1") also fails when the picked qty exceeds
        ' the available qty. Non-inventory lines may exceed availability.
        For Each row As GridViewRow In gvSO.Rows
            If row.RowType = DataControlRowType.DataRow Then
                ' Apostrophes are stripped from the description before it goes into a popup
                ' message.
                Dim lDescription As String = row.Cells(6).Text
                Dim lReleasedQtyCtrl As Label = TryCast(row.Cells(9).FindControl("lblReleasedQty"), Label)
                Dim lAvailableQtyCtrl As Label = TryCast(row.Cells(10).FindControl("lblAvailableQty"), Label)
                Dim lReleasedQty As String = lReleasedQtyCtrl.Text
                Dim lAvailableQty As String = lAvailableQtyCtrl.Text
                Dim lInvType As Label = TryCast(row.Cells(9).FindControl("lblInvType"), Label)
                Dim lQty As TextBox = TryCast(row.Cells(11).FindControl("txtReleaseQty"), TextBox)
                Dim lline As TextBox = TryCast(row.Cells(11).FindControl("lblLID"), TextBox)
                If Not IsNumeric(lQty.Text) Then
                    Call ShowPopupMessage("You have entered an invalid qty for item " & Replace(lDescription, "'", ""), "Invalid entry")
                    Exit Sub
                ElseIf CDbl(lReleasedQty) < CDbl(lQty.Text) Then
                    Call ShowPopupMessage("Picked quantity for item " & Replace(lDescription, "'", "") & ", is greater than the released qty.", "Invalid entry")
                    Exit Sub
                ElseIf CDbl(lAvailableQty) < CDbl(lQty.Text) And lInvType.Text = "1" Then
                    Call ShowPopupMessage("You cannot enter value causing inventory amount to fall below defined minimum level. Check Picked Qty for item " & Replace(lDescription, "'", ""), "Invalid entry")
                    Exit Sub
                End If
            End If
        Next

        Dim QtyReleased As Double = 0
        Dim QtyPicked As Double = 0

        Dim Stat As String = ""

        ' This is the write pass. It runs only after every row has passed validation. It adds up
        ' the released and picked totals and updates each picklistl row by its lid.
        For Each row As GridViewRow In gvSO.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim lUOMcode As String = HttpUtility.HtmlDecode(row.Cells(6).Text)
                Dim lLineStat As String = HttpUtility.HtmlDecode(row.Cells(7).Text)
                Dim lItemsPerUnitCtrl As Label = TryCast(row.Cells(10).FindControl("lblItemsperunit"), Label)
                Dim lItemsPerUnit As String = lItemsPerUnitCtrl.Text
                Dim lReleasedQtyCtrl As Label = TryCast(row.Cells(9).FindControl("lblReleasedQty"), Label)
                Dim lAvailableQtyCtrl As Label = TryCast(row.Cells(10).FindControl("lblAvailableQty"), Label)
                Dim lReleasedQty As String = lReleasedQtyCtrl.Text
                Dim lAvailableQty As String = lAvailableQtyCtrl.Text
                Dim lQtyCtrl As TextBox = TryCast(row.Cells(11).FindControl("txtReleaseQty"), TextBox)
                Dim lline As Label = TryCast(row.Cells(11).FindControl("lblLID"), Label)

                ' These running totals decide the header status below. Each row's released label
                ' and picked textbox must parse as numbers, which the validation pass has already
                ' confirmed for the picked value.
                QtyReleased = QtyReleased + CDbl(lReleasedQty)
                QtyPicked = QtyPicked + CDbl(lQtyCtrl.Text)

                ' After HTML decoding, any leftover entity text for a non-breaking space is
                ' removed, so that an empty grid cell is saved as an empty string.
                lLineStat = Replace(lLineStat, "&nbsp;", "")

                lLineStat = Replace(lLineStat, "&#160;", "")

                ' The line is updated by lid. uoMCode receives the cell text cleaned above,
                ' itemsperUnit is reparsed from its label, and pickedQty takes the validated
                ' textbox value.
                lSQL = "Update picklistl set " &
                "    uoMCode  = '" & lLineStat & "', " &
                "    itemsperUnit  = '" & CDbl(lItemsPerUnit) & "', " &
                "    pickedQty  = '" & CDbl(lQtyCtrl.Text) & "' " &
                "Where lid='" & lline.Text & "'"
                lbase.RunSQL(lSQL, Session("dbName"))

            End If
        Next

        ' Example: two lines released 10 and 5 give QtyReleased 15. Picking 0 keeps the status
        ' "Released", picking 10 gives "Partially Picked", and picking 15 gives "Picked".
        ' Validation caps each line at its released qty, so the total cannot exceed 15.
        If QtyPicked = 0 Then
            Stat = "Released"
        ElseIf QtyPicked < QtyReleased Then
            Stat = "Partially Picked"
        ElseIf QtyPicked >= QtyReleased Then
            Stat = "Picked"
        End If

        ' Quotes are doubled in every text field. Remarks also have backslashes doubled, so they
        ' survive as literal characters inside the SQL string.
        lSQL = "Update picklisth set " &
                "    pickDate  = '" & Format(CDate(txtPickDate.Text), "yyyy-MM-dd") & "', " &
                "    usercode = '" & Replace(cboUser.SelectedValue, "'", "''") & "', " &
                "    picker = '" & Replace(cboPicker.SelectedValue, "'", "''") & "', " &
                "    remarks = '" & Replace(Replace(txtRemarks.Text, "\", "\\"), "'", "''") & "', " &
                "    stat = '" & Replace(Stat, "'", "''") & "' " &
                "Where ID='" & Session("ID") & "'"
        lbase.RunSQL(lSQL, Session("dbName"))

        Call ShowPopupMessage("Picklist Successfully Updated! ", "Successfull")
        ' The form reloads from the database, so the grid shows what was saved. ViewData disables
        ' Release, which is why Release is re-enabled only after the reload.
        ViewData()
        btnRelease.Enabled = True
        Exit Sub

    End Sub

    ''' <summary>
    ''' Leaves the form without saving. Edits made since the last Done are discarded.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("PicklistListForm.aspx")
    End Sub

    ''' <summary>
    ''' Sets every picked-qty textbox to 0 on the page only. Nothing is written until Done is
    ''' clicked.
    ''' </summary>
    Protected Sub btnClearAll_Click(sender As Object, e As EventArgs) Handles btnClearAll.Click
        Dim QtyPickedCtrl As TextBox
        For Each row As GridViewRow In gvSO.Rows
            If row.RowType = DataControlRowType.DataRow Then
                QtyPickedCtrl = TryCast(row.Cells(11).FindControl("txtReleaseQty"), TextBox)
                QtyPickedCtrl.Text = "0"
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills each picked-qty textbox with the line's released qty, or with 0 when the available qty
    ''' is zero or less. Nothing is saved here. A line whose availability is positive but lower than
    ''' its release still gets the full released qty, and Done will then reject it if it is an
    ''' inventory item.
    ''' </summary>
    Protected Sub btnPickAll_Click(sender As Object, e As EventArgs) Handles btnPickAll.Click
        Dim QtyReleasedCtrl As Label
        Dim QtyAvailableCtrl As Label
        Dim QtyPickedCtrl As TextBox
        For Each row As GridViewRow In gvSO.Rows
            If row.RowType = DataControlRowType.DataRow Then
                QtyReleasedCtrl = TryCast(row.Cells(9).FindControl("lblReleasedQty"), Label)
                QtyAvailableCtrl = TryCast(row.Cells(10).FindControl("lblAvailableQty"), Label)
                Dim lReleasedQty As String = QtyReleasedCtrl.Text
                Dim lAvailableQty As String = QtyAvailableCtrl.Text
                QtyPickedCtrl = TryCast(row.Cells(11).FindControl("txtReleaseQty"), TextBox)
                ' The available value is parsed from the label text that PopulateItems bound, so a
                ' non-numeric label would throw here.
                If CDbl(QtyAvailableCtrl.Text) <= 0 Then
                    QtyPickedCtrl.Text = "0"
                Else
                    QtyPickedCtrl.Text = lReleasedQty
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns the saved picks into draft delivery documents. Every run of Release does the
    ''' following, in order. It checks that lines exist and that serial/batch allocations are
    ''' complete. It gives the unpicked remainder back to the source documents, the pick lines and
    ''' the branch stock. It creates one draft delivery per source document. It copies the pick
    ''' list's serial rows onto the new delivery lines. Finally it closes the pick list. Validation
    ''' exits before any write, but once writing starts, each statement runs on its own.
    ''' </summary>
    Protected Sub btnRelease_Click(sender As Object, e As EventArgs) Handles btnRelease.Click
        Dim lbase As New BasePage
        Dim lSQL As String = ""
        Dim mDt As New DataTable

        Dim lSOCode As String = ""
        Dim lCardCode As String = ""
        Dim mTransDate As String = ""
        Dim unAvailItem As String = ""

        ' With no pick-list id in session, mDt stays an empty table, and the empty-lines message
        ' below is shown.
        If Session("ID") <> "" Then
            lSQL = "select l.lid, " &
                   "       l.bpcode as customercode, " &
                   "       c.customername as customerName, " &
                   "       l.transNo, " &
                   "       l.lineID as lineID, " &
                   "       l.itemcode as itemcode, " &
                   "       i.itmnme as itemname, " &
                   "       l.uomcode, " &
                   "       ifnull(l.itemsPerUnit,1), " &
                   "       h.stat, " &
                   "       ifnull(i.manageItemBy,'') as manageItemBy, " &
                   "       format(ifnull(l.itemsPerUnit,1),0) as itemsperUnit, " &
                   "       format(ifnull(l.releasedQty,0),0) as releasedQty, " &
                   "       format(ifnull(l.pickedQty,0),0) as pickedQty, " &
                   "       format(ifnull(w.onhand,0)  * (1/ifnull(l.itemsPerUnit,1)) ,2) as availableQty, " &
                   "       ifnull(l.wrhse,'') as wrhse, " &
                   "       l.transType as transType, " &
                   "       IFNULL(I.invntItem, 0) AS invntItem, " &
                   "       IFNULL(l.releasedQty, 0) - IFNULL(l.pickedQty, 0) AS remainingQty " &
                   "From picklistl l " &
                   "Left Join picklisth h on l.parentID=h.id " &
                   "Left Join Customer c on c.code=l.bpcode " &
                   "Left Join item I on l.itemcode=i.itmcode " &
                   "Left Join itembranch w on l.wrhse=w.warehouse And l.itemcode=w.itemcode And w.brcode='" & Session("brcode") & "' " &
                   "where l.parentID='" & Session("ID") & "' " &
                   "Order by l.lid  "
            mDt = lbase.GetSQLQuery(lSQL, Session("dbName"))
        End If

        ' Releasing needs at least one line on the pick list.
        If mDt.Rows.Count = 0 Then
            Call ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Exit Sub
        End If

        ' First pass: only validation and collecting messages, with no writes. An inventory item
        ' with no stock available is recorded by item code for the closing warning. It does not
        ' block the release.
        For Each row In mDt.Rows
            If row.Item("availableQty") <= 0 And row.Item("invntItem") <> 0 Then
                unAvailItem += " (" & row.Item("itemcode") & ") "
            End If

            ' manageItemBy is compared in upper case. Any value other than "NONE", including the
            ' empty string produced for a null, goes through the serial/batch checks.
            Dim itemType As String = UCase(row.Item("manageItemBy"))
            If itemType <> "NONE" Then
                Dim dtSerialCount As New DataTable
                Dim dtSerialCodeValid As New DataTable
                lSQL = "select ifnull(sum(qty),0) as serialCount " &
                       "From serialtrans p " &
                       "where p.transno='" & Session("ID") & "' " &
                       "       and p.isActive = '1' " &
                       "       and p.fromModule = 'PL' " &
                       "       and p.LID = '" & row.Item("lid") & "' " &
                       "       and p.itemcode ='" & Replace(row.Item("itemcode"), "'", "''") & "' " &
                       "       /*and p.addedByUser='" & Session("usercd") & "' */ "
                dtSerialCount = lbase.GetSQLQuery(lSQL, Session("dbName"))
                If dtSerialCount.Rows.Count > 0 Then
                    For Each row2 In dtSerialCount.Rows
                        ' An inventory line with a positive picked qty needs at least one active
                        ' serial/batch row from the pick list (fromModule 'PL') on its lid.
                        If row2.Item("serialCount") = 0 And row.Item("invntItem") <> 0 And row.Item("pickedQty") > 0 Then
                            Call ShowPopupMessage("Please enter a serial/batch no for item " & Trim(Replace(row.Item("itemname"), "'", "")) & ". Line ID " & row.Item("lineid") & "", "No serial/batch no found!")
                            Exit Sub
                        ElseIf row2.Item("serialCount") <> row.Item("pickedQty") * row.Item("itemsperUnit") And row.Item("invntItem") <> 0 And row.Item("pickedQty") > 0 Then
                            Call ShowPopupMessage("The serial/batch no entered is not equal to the qty for item " & Trim(Replace(row.Item("itemname"), "'", "")) & ". Line ID " & row.Item("lineid") & "", "Serial/batch no not equal to item qty")
                            Exit Sub
                        End If
                    Next

                    lSQL = "select itemCode, serialNo " &
                           "From serialtrans p " &
                           "where p.transno='" & Session("ID") & "' " &
                           "       and p.isActive = '1' " &
                           "       and p.fromModule = 'PL' " &
                           "       and p.LID = '" & row.Item("lid") & "' " &
                           "       and p.itemcode ='" & Replace(row.Item("itemcode"), "'", "''") & "' " &
                           "       /*and p.addedByUser='" & Session("usercd") & "'*/ "
                    dtSerialCodeValid = lbase.GetSQLQuery(lSQL, Session("dbName"))
                    ' Each serial or batch number allocated to the line must exist in OSRI for the
                    ' same item code. The first one that does not stops the release.
                    For Each row3 In dtSerialCodeValid.Rows
                        Dim dtSerialItemValid As New DataTable
                        lSQL = "select serialNo " &
                               "From OSRI where itemcode ='" & Replace(row.Item("itemcode"), "'", "''") & "' " &
                               "       and serialNo ='" & row3.Item("serialNo") & "' "
                        dtSerialItemValid = lbase.GetSQLQuery(lSQL, Session("dbName"))
                        If dtSerialItemValid.Rows.Count = 0 Then
                            Call ShowPopupMessage("Serial no " & row3.Item("serialNo") & " does not exists for item " & row.Item("itemname") & ". Line ID " & row.Item("lineid") & ". Kindly double check if this is correct.", "Serial no does not exists")
                            Exit Sub
                        End If
                    Next
                Else
                    Call ShowPopupMessage("Please enter a serial/batch no for item " & Trim(row.Item("itemname")) & ". Line ID " & row.Item("lineid") & "", "No serial/batch no found!")
                    Exit Sub
                End If
            End If
        Next

        ' Second pass: the part of each line released but not picked (remainingQty) goes back to
        ' its source. For example, released 10 and picked 7 gives 3. The source line's pickedQty
        ' drops by 3, the pick line's releasedQty becomes 7, and the branch warehouse's forPick
        ' drops by 3.
        For Each row In mDt.Rows
            If row.Item("transType") = "SO" Then
                ' Lines based on a sales order reduce pickedQty on the matching salesorderl row,
                ' found by item and line id.
                lSQL = "UPDATE salesorderl 
                                 SET pickedQty = pickedQty - " & CDbl(row.Item("remainingQty")) & " 
                                 WHERE itemcd = '" & row.Item("itemcode") & "'
                                 AND solID = '" & row.Item("lineID") & "' "
                lbase.RunSQL(lSQL, Session("dbName"))

            ElseIf row.Item("transType") = "A/R Reserve Invoice" Then
                lSQL = "UPDATE invoicel 
                                 SET pickedQty = pickedQty - " & CDbl(row.Item("remainingQty")) & " 
                                 WHERE itemcd = '" & row.Item("itemcode") & "'
                                 AND invlID = '" & row.Item("lineID") & "' "
                lbase.RunSQL(lSQL, Session("dbName"))
            ElseIf row.Item("transType") = "A/R Invoice" Then
                lSQL = "UPDATE invoicel 
                                 SET pickedQty = pickedQty - " & CDbl(row.Item("remainingQty")) & " 
                                 WHERE itemcd = '" & row.Item("itemcode") & "'
                                 AND invlID = '" & row.Item("lineID") & "' "
                lbase.RunSQL(lSQL, Session("dbName"))
            End If

            ' After this update, a line released 10 and picked 7 holds releasedQty 7. A line with
            ' nothing picked drops to 0, and PopulateItems hides such lines once the pick list is
            ' closed.
            lSQL = "UPDATE picklistl 
                             SET releasedQty = releasedQty - " & CDbl(row.Item("remainingQty")) & " 
                             WHERE itemcode = '" & row.Item("itemcode") & "'
                             AND lineID = '" & row.Item("lineID") & "' AND parentID = '" & Session("ID") & "' "
            lbase.RunSQL(lSQL, Session("dbName"))
            ' forPick is scoped to the line's warehouse and the session branch, matching how the
            ' available qty was read.
            lSQL = "UPDATE itembranch 
                             SET forPick = forPick - " & CDbl(row.Item("remainingQty")) & "
                             WHERE itemcode = '" & row.Item("itemcode") & "'
                             AND warehouse = '" & row.Item("wrhse") & "'
                             AND brcode = '" & Session("brcode") & "'"
            lbase.RunSQL(lSQL, Session("dbName"))
        Next

        ' Builds one row per source document that has at least one picked line. The grouping is by
        ' transNo and transType. Only 'SO' lines, joined to SalesOrderh, and 'A/R Reserve Invoice'
        ' lines, joined to Invoiceh, take part. The header columns of that source document become
        ' the delivery header.
        lSQL = "(SELECT l.transNo,
    s.brcode,
    s.deliveryDate,
    l.bpCode,
    l.transType,
    s.paymentTerms,
    s.currencyCode,
    s.exchangeRate,
    s.docType,
    s.customerRefNo,
    concat('Based From:',l.transNo, '; Picklist No-',l.parentID) as remarks,
    s.salesperson,
    s.shipToAddress,
    s.billToAddress,
    s.U_SINo,
    s.U_PORefNo,
    s.childBP
FROM picklistl l
Left Join SalesOrderh s on l.transNo=s.transNo
Where l.pickedqty > 0
    And transType = 'SO'
    and l.parentID = '" & Session("ID") & "'" &
    "Group By l.transNo,l.transType) " &
    " Union " &
                   "(SELECT l.transNo, " &
                   "   s.brcode, " &
                   "   s.deliveryDate, " &
                   "   l.bpCode, " &
                   "   l.transType, " &
                   "   s.paymentTerms, " &
                   "   s.currencyCode, " &
                   "   s.exchangeRate, " &
                   "   s.docType, " &
                   "   s.customerRefNo, " &
                   "   concat('Based From:',l.transNo, '; Picklist No-',l.parentID) as remarks, " &
                   "   s.salesperson, " &
                   "   s.shipToAddress, " &
                   "   s.billToAddress, " &
                   "   s.U_SINo, " &
                   "   s.U_PORefNo, " &
                   "   s.childBP " &
                   "FROM picklistl l " &
                   "Left Join Invoiceh s on l.transNo=s.transNo " &
                   "Where l.pickedqty > 0 " &
                   "   And transType = 'A/R Reserve Invoice' " &
                   "   and l.parentID = '" & Session("ID") & "'" &
                   "Group By l.transNo,l.transType) "
        mDt = lbase.GetSQLQuery(lSQL, Session("dbName"))
        Dim lDeliveryToPost As String = ""
        ' Each source document gets its own draft delivery number. lDeliveryToPost keeps the last
        ' one generated, and that is the number reported in the closing message.
        For Each row In mDt.Rows
            lDeliveryToPost = GenerateNewTransNo()
            ' The delivery header is created as 'Draft' with an empty transno, all totals at zero
            ' and today as the transaction and document dates. It carries the delivery date and
            ' commercial fields copied from the source document, and pickID links it back to this
            ' pick list.
            lSQL = "Insert Into deliveryh ( " &
                                            " draftNo, " &
                                            " transno, " &
                                            " brcode, " &
                                            " status, " &
                                            " transDate, " &
                                            " deliveryDate, " &
                                            " documentDate, " &
                                            " customercode, " &
                                            " paymentTerms, " &
                                            " currencyCode, " &
                                            " exchangerate, " &
                                            " docType, " &
                                            " customerRefNo, " &
                                            " remarks, " &
                                            " totalBeforeDiscount, " &
                                            " discount, " &
                                            " freight, " &
                                            " tax, " &
                                            " totalPaymentDue, " &
                                            " salesPerson, " &
                                            " dtAdded, " &
                                            " addedByuser, " &
                                            " shipToAddress, " &
                                            " billToAddress, " &
                                            " U_SINo, " &
                                            " U_PORefNo, " &
                                            " pickID, " &
                                            " childBP " &
                 " ) Values ( " &
                                " '" & Trim(lDeliveryToPost) & "', " &
                                " '', " &
                                " '" & Session("brcode") & "', " &
                                " 'Draft', " &
                                " now(), " &
                                " '" & Format(CDate(row.Item("deliveryDate")), "yyyy-MM-dd") & "', " &
                                " now(), " &
                                " '" & Replace(Trim(row.Item("bpCode")), "'", "''") & "', " &
                                " '" & row.Item("paymentTerms") & "', " &
                                " '" & row.Item("currencyCode") & "', " &
                                " '" & CDbl(row.Item("exchangeRate")) & "', " &
                                " '" & row.Item("docType") & "', " &
                                " '" & Replace(Trim(row.Item("customerRefNo")), "'", "''") & "', " &
                                " '" & Replace(Trim(row.Item("remarks")), "'", "''") & "', " &
                                " '0', " &
                                " '0', " &
                                " '0', " &
                                " '0', " &
                                " '0', " &
                                " '" & Replace(row.Item("salesperson"), "'", "''") & "', " &
                                " now(), " &
                                " '" & Session("usercd") & "', " &
                                " '" & row.Item("shipToAddress") & "', " &
                                " '" & row.Item("billToAddress") & "', " &
                                " '" & row.Item("U_SINo") & "', " &
                                " '" & row.Item("U_PORefNo") & "', " &
                                " '" & lblID.Text & "', " &
                                " '" & row.Item("childBP") & "' " &
                          " ) "
            lbase.RunSQL(lSQL, Session("dbName"))

            Dim lPL As New DataTable
            Dim lTransType As String = ""
            ' lTransType becomes the basedFrom value on the delivery lines: "SO" for sales orders
            ' and "A/R Reserve" for reserve invoices. The line query joins the matching source
            ' line to take its prices, tax and cost-centre codes.
            If row.Item("transType") = "SO" Then
                lTransType = "SO"
                ' Only picked lines of inventory items whose warehouse has stock on hand are
                ' copied. The itembranch join here does not filter by branch. Quantities and
                ' prices are read from the source line, and items per unit from the pick line.
                lSQL = "Select p.solid as basedlineID, " &
                       "       p.serNo, " &
                       "       p.itemcd, " &
                       "       p.itemnm, " &
                       "       p.openqty, " &
                       "       p.uomCode, " &
                       "       p.unitprice, " &
                       "       p.currencyCode, " &
                       "       p.exchangeRate, " &
                       "       p.qty, " &
                       "       p.lnstatus, " &
                       "       p.wrhse, " &
                       "       p.UoMCode, " &
                       "       p.discount, " &
                       "       p.discountamount, " &
                       "       p.vatinc, " &
                       "       p.WarrntTmpl, " &
                       "       p.inventoryUOM, " &
                       "       l.ItemsPerUnit, " &
                       "       p.taxCode, " &
                       "       p.taxAmount, " &
                       "       p.lineTotalLocal, " &
                       "       p.lineCurrency, " &
                       "       p.lineTotalForeign, " &
                       "       ifnull(i.isSalesBom,0) as isSalesBom, " &
                       "       ifnull(p.bomID,0) as bomID, " &
                       "       ifnull(p.bomClass,'') as bomClass, " &
                       "       l.pickedQty, " &
                       "       l.lid, " &
                       "       l.transType, " &
                       "       ifnull(p.ocrCode,'') as ocrCode, " &
                       "       ifnull(p.ocrCode2,'') as ocrCode2, " &
                       "       ifnull(p.ocrCode3,'') as ocrCode3, " &
                       "       ifnull(p.ocrCode4,'') as ocrCode4, " &
                       "       ifnull(p.ocrCode5,'') as ocrCode5 " &
                       "from picklistl l " &
                       "Left Join SalesOrderl p on p.transNo=l.transNo And p.solID=l.lineID " &
                       "Left Join Item i on i.itmcode = l.itemcode " &
                       "LEFT JOIN itembranch A ON i.itmcode = A.itemcode AND l.wrhse = A.warehouse " &
                       "Where l.pickedqty > 0 " &
                       "   AND (A.onHand > 0 And i.invntItem <> 0) " &
                       "   And l.parentID = '" & Session("ID") & "' " &
                       "   and l.transNo = '" & row.Item("transNo") & "' " &
                       "   /*AND A.qty IS NULL*/"
            ElseIf row.Item("transType") = "A/R Reserve Invoice" Then
                lTransType = "A/R Reserve"
                lSQL = "Select p.invlID as basedlineID, " &
                       "       p.serNo, " &
                       "       p.itemcd, " &
                       "       p.itemnm, " &
                       "       p.openqty, " &
                       "       p.uomCode, " &
                       "       p.unitprice, " &
                       "       p.currencyCode, " &
                       "       p.exchangeRate, " &
                       "       p.qty, " &
                       "       p.lnstatus, " &
                       "       p.wrhse, " &
                       "       p.UoMCode, " &
                       "       p.discount, " &
                       "       p.discountamount, " &
                       "       p.vatinc, " &
                       "       p.WarrntTmpl, " &
                       "       p.inventoryUOM, " &
                       "       l.ItemsPerUnit, " &
                       "       p.taxCode, " &
                       "       p.taxAmount, " &
                       "       p.lineTotalLocal, " &
                       "       p.lineCurrency, " &
                       "       p.lineTotalForeign, " &
                       "       ifnull(i.isSalesBom,0) as isSalesBom, " &
                       "       ifnull(p.bomID,0) as bomID, " &
                       "       ifnull(p.bomClass,'') as bomClass, " &
                       "       l.pickedQty, " &
                       "       l.lid, " &
                       "       l.transType, " &
                       "       ifnull(p.ocrCode,'') as ocrCode, " &
                       "       ifnull(p.ocrCode2,'') as ocrCode2, " &
                       "       ifnull(p.ocrCode3,'') as ocrCode3, " &
                       "       ifnull(p.ocrCode4,'') as ocrCode4, " &
                       "       ifnull(p.ocrCode5,'') as ocrCode5 " &
                       "from picklistl l " &
                       "Left Join invoicel p on p.transNo=l.transNo and p.invlID=l.lineID " &
                       "Left Join Item i on i.itmcode = l.itemcode " &
                       "LEFT JOIN itembranch A ON i.itmcode = A.itemcode AND l.wrhse = A.warehouse " &
                       "Where l.pickedqty > 0 " &
                       "   AND (A.onHand > 0 And i.invntItem <> 0) " &
                       "   And l.parentID = '" & Session("ID") & "' " &
                       "   and l.transNo = '" & row.Item("transNo") & "' " &
                       "   /*AND A.qty IS NULL*/"
            End If

            lPL = lbase.GetSQLQuery(lSQL, Session("dbName"))
            For Each row2 In lPL.Rows
                If row2.Item("bomID") <> 0 Then

                    Dim lComponents As New DataTable
                    If row.Item("transType") = "SO" Then
                        lSQL = "Select l.solid as basedlineID, " &
                            "l.* from salesorderl l " &
                            " Left Join Item i on i.itmcode = l.itemcd " &
                            "Where i.bomID = '" & row2.Item("bomID") & "' " &
                            "   and i.invntItem = '0' " &
                            "   and l.transNo = '" & row.Item("transNo") & "' " &
                            "   and l.openqty > 0 "
                    ElseIf row.Item("transType") = "A/R Reserve Invoice" Then
                        lSQL = "Select l.invlID as basedlineID, " &
                            "l.* from invoicel l " &
                            " Left Join Item i on i.itmcode = l.itemcd " &
                            "Where i.bomID = '" & row2.Item("bomID") & "' " &
                            "   and i.invntItem = '0' " &
                            "   and l.transNo = '" & row.Item("transNo") & "' " &
                            "   and l.openqty > 0 "
                    End If
                    lComponents = lbase.GetSQLQuery(lSQL, Session("dbName"))
                    For Each row3 In lComponents.Rows
                        Dim lBomItemsToPost As New DataTable
                        lSQL = "Select dellID From Deliveryl " &
                           "Where itemcd = '" & Replace(row3.Item("itemcd"), "'", "''") & "' " &
                           "   and transno = '" & lDeliveryToPost & "' "
                        lBomItemsToPost = lbase.GetSQLQuery(lSQL, Session("dbName"))
                        If lBomItemsToPost.Rows.Count = 0 Then

                        End If
                        Exit For
                    Next
                End If

                ' The delivery line takes the picked qty as both qty and openqty and is marked
                ' 'POSTED'. The item code fills both serno and itemcd. basedTransNo and
                ' basedLineID point back to the source document line.
                lSQL = "Insert Into deliveryl ( " &
                                                " transno, " &
                        " brcode, " &
                        " usercd, " &
                        " serno, " &
                        " itemcd, " &
                        " itemnm, " &
                        " unitprice, " &
                        " currencyCode, " &
                        " exchangeRate, " &
                        " qty, " &
                        " openqty, " &
                        " lnstatus, " &
                        " wrhse, " &
                        " UoMCode, " &
                        " discount, " &
                        " discountamount, " &
                        " WarrntTmpl, " &
                        " vatinc, " &
                        " inventoryUOM, " &
                        " ItemsPerUnit, " &
                        " taxCode, " &
                        " taxAmount, " &
                        " lineTotalLocal, " &
                        " lineCurrency, " &
                        " lineTotalForeign, " &
                        " basedFrom, " &
                        " basedTransNo, " &
                        " basedLineID, " &
                        " bomID, " &
                        " bomClass, " &
                        " ocrCode, " &
                        " ocrCode2, " &
                        " ocrCode3, " &
                        " ocrCode4, " &
                        " ocrCode5 " &
                         " ) Values ( " &
                        " '" & lDeliveryToPost & "', " &
                        " '" & Session("brcode") & "', " &
                        " '" & Session("usercd") & "', " &
                        " '" & Replace(Trim(row2.Item("itemcd")), "'", "''") & "', " &
                        " '" & Replace(Trim(row2.Item("itemcd")), "'", "''") & "', " &
                        " '" & Replace(Trim(row2.Item("itemnm")), "'", "''") & "', " &
                        " '" & CDbl(row2.Item("unitprice")) & "', " &
                        " '" & row2.Item("currencyCode") & "', " &
                        " '" & CDbl(row2.Item("exchangeRate")) & "', " &
                        " '" & CDbl(row2.Item("pickedQty")) & "', " &
                        " '" & CDbl(row2.Item("pickedQty")) & "', " &
                        " 'POSTED', " &
                        " '" & row2.Item("wrhse") & "', " &
                        " '" & row2.Item("UoMCode") & "', " &
                        " '" & row2.Item("discount") & "', " &
                        " '" & row2.Item("discountamount") & "', " &
                        " '" & row2.Item("WarrntTmpl") & "', " &
                        " '" & row2.Item("vatinc") & "', " &
                        " '" & row2.Item("inventoryUOM") & "', " &
                        " '" & row2.Item("ItemsPerUnit") & "', " &
                        " '" & row2.Item("taxCode") & "', " &
                        " '" & row2.Item("taxAmount") & "', " &
                        " '" & row2.Item("lineTotalLocal") & "', " &
                        " '" & row2.Item("lineCurrency") & "', " &
                        " '" & row2.Item("lineTotalForeign") & "', " &
                        " '" & lTransType & "', " &
                        " '" & row.Item("transNo") & "', " &
                        " '" & row2.Item("basedlineID") & "', " &
                        " '" & row2.Item("bomID") & "', " &
                        " '" & row2.Item("bomClass") & "', " &
                        " '" & row2.Item("ocrCode") & "', " &
                        " '" & row2.Item("ocrCode2") & "', " &
                        " '" & row2.Item("ocrCode3") & "', " &
                        " '" & row2.Item("ocrCode4") & "', " &
                        " '" & row2.Item("ocrCode5") & "' " &
                      " ) "
                lbase.RunSQL(lSQL, Session("dbName"))
                Dim mDtDelIDPosted As New DataTable
                Dim latestDellId As Long = 0
                ' The largest dellID under this draft number is taken as the line just inserted.
                ' The serial rows copied below are attached to it through their lid column.
                lSQL = "SELECT dellID from deliveryl where transNo = '" & lDeliveryToPost & "' order by dellID desc limit 1 "
                mDtDelIDPosted = lbase.GetSQLQuery(lSQL, Session("dbName"))
                For Each row4 In mDtDelIDPosted.Rows
                    latestDellId = row4.Item("dellID")
                    Exit For
                Next
                Dim mdt3 As New DataTable
                ' Reads the pick list's active serial rows for this pick line (lid) so they can be
                ' copied to the delivery. The expiration date comes back as month/day/year text,
                ' so it can be parsed again below.
                lSQL = "select (select dellID from deliveryl where transno='" & lDeliveryToPost & "' order by dellID desc limit 1) as dellID, " &
                       "       serialNo, " &
                       "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
                       "       ifNull(remqty, 0) as remqty, " &
                       "       ifNull(qty, 0) as qty " &
                       "From serialtrans  " &
                       "where LID = '" & Replace(row2.Item("lid"), "'", "''") & "' " &
                       "   and isActive = '1' " &
                       "   and fromModule = 'PL' " &
                       "   and transNo = '" & Trim(Session("ID")) & "' " &
                       "Order by serialNo, dtAdded"

                mdt3 = lbase.GetSQLQuery(lSQL, Session("dbName"))
                For Each row5 In mdt3.Rows
                    ' A missing or unparsable expiration date becomes a null Date?, which is
                    ' written as SQL null instead of a quoted date.
                    Dim lExpirationDate As Date? = If(IsDate(row5.Item("expirationdate")), CDate(row5.Item("expirationdate")), New Date?())
                    lSQL = "Insert Into serialtrans (" &
                            "   fromModule," &
                            "   transNo," &
                            "   itemCode," &
                            "   serialNo," &
                            "   qty," &
                            "   lid," &
                            "   remQty," &
                            "   expirationdate," &
                            "   isActive," &
                            "   addedByUser," &
                            "   dtAdded" &
                            " ) Values ( " &
                            "    'DEL'," &
                            "   '" & Trim(lDeliveryToPost) & "'," &
                            "   '" & Replace(row2.Item("itemcd"), "'", "''") & "'," &
                            "   '" & Replace(Trim(row5.Item("serialNo")), "'", "''") & "'," &
                            "   '" & CDbl(row5.Item("qty")) & "'," &
                            "   '" & latestDellId & "'," &
                            "   '" & CDbl(row5.Item("remqty")) & "'," &
                            "    " & IIf(IsNothing(lExpirationDate) = False, "'" & Format(lExpirationDate, "yyyy-MM-dd") & "'", "null") & ", " &
                            "   '1'," &
                            "   '" & Trim(Session("usercd")) & "', " &
                            "   now() " &
                            ")"
                    lbase.RunSQL(lSQL, Session("dbName"))
                Next
            Next
        Next

        ' The pick list is closed after every source document has been processed. ViewData then
        ' locks the form on reload.
        lSQL = "Update pickListh set " &
                "    stat='Closed' " &
                "where ID = '" & Session("ID") & "'"
        lbase.RunSQL(lSQL, Session("dbName"))


        ' Items collected in the first pass because they were out of stock turn the success popup
        ' into a warning that lists their codes.
        If unAvailItem <> "" Then
            Call ShowPopupMessage("Draft Delivery Document Successfully Created! " & lDeliveryToPost & " | The following items will return to Pick and Pack due to unavailable stock:" & unAvailItem, "Warning")
        Else
            Call ShowPopupMessage("Draft Delivery Document Successfully Created! " & lDeliveryToPost, "Successfull")
        End If
        ViewData()

    End Sub

    ''' <summary>
    ''' Sends users with no session login to the login page. Response.Redirect with a single
    ''' argument ends the current response, so the master-page labels below are filled only for
    ''' signed-in users.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        ' Each FindControl lookup assumes the master page has a Label with that id. A missing
        ' label would make the Text assignment fail.
        Dim lblCtrl As New Label
        lblCtrl = CType(Page.Master.FindControl("lblName"), Label)
        lblCtrl.Text = Session("usernm")
        lblCtrl = CType(Page.Master.FindControl("lblBranch"), Label)
        lblCtrl.Text = Session("brnme")
        lblCtrl = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblCtrl.Text = Session("departmentName")
        lblCtrl = CType(Page.Master.FindControl("lblModule"), Label)
        lblCtrl.Text = mTitle

    End Sub
    ''' <summary>
    ''' Loads the header and lines first, then builds the print menu. GetPrintLayout uses
    ''' lblID.Text, which ViewData has just set.
    ''' </summary>
    Sub LoadData()
        Call ViewData()
        Call GetPrintLayout()
        btnPrints.Disabled = False
    End Sub
    ''' <summary>
    ''' Turns editing on or off for the header inputs and for every row's picked-qty textbox.
    ''' Because the grid rows are read, it has to run after gvSO is bound.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtPickDate.Enabled = mEnable
        cboUser.Enabled = mEnable
        cboPicker.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        Dim PickedQtyCtrl As TextBox
        For Each row As GridViewRow In gvSO.Rows
            If row.RowType = DataControlRowType.DataRow Then
                PickedQtyCtrl = TryCast(row.Cells(11).FindControl("txtReleaseQty"), TextBox)
                PickedQtyCtrl.Enabled = mEnable
            End If
        Next
    End Sub

    ''' <summary>
    ''' Works out the next draft delivery number for the session branch. It takes the numeric value
    ''' of the last six characters of existing draftNo values, adds one and pads the result to six
    ''' digits.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim mDt As New DataTable
        Dim lSQL As String = ""
        Dim lTRNo As Long = 0

        Dim lbase As New BasePage

        ' With no earlier drafts in the branch, ifnull returns 0, so numbering starts at 000001.
        lSQL = "SELECT  ifnull(max(cast(right(draftNo,6) as unsigned)),0) as MaxTrans " &
               "FROM deliveryh " &
               "where brcode='" & Session("brcode") & "'"
        mDt = lbase.GetSQLQuery(lSQL, Session("dbName"))
        For Each row In mDt.Rows
            lTRNo = row.Item("MaxTrans")
            Exit For
        Next

        ' Example: if branch "B1" already has DRAFT-DEL-B1-000041, the maximum is 41 and the next
        ' number is DRAFT-DEL-B1-000042. The number is only computed here. Nothing reserves it
        ' before the insert.
        Return "DRAFT-DEL-" & Session("brcode") & "-" & (lTRNo + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Makes a value fit inside a single-quoted SQL literal. Backslashes are doubled first, then
    ''' quotes, so the quote step is unaffected. Example: O'Neil\A becomes O''Neil\\A.
    ''' </summary>
    Private Function SqlText(ByVal mValue As Object) As String
        Return Replace(Replace(CStr(mValue), "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Message and heading are HTML-encoded and then encoded as JavaScript strings, so they reach
    ''' the client-side AlertMessage call as plain text. Every call uses the same script key, so
    ''' only the first popup registered in a request is emitted.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(message)) & "', '" & HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(messageHeading)) & "');", True)
    End Sub
    ''' <summary>
    ''' Binds the pick-list lines for the header whose status ViewData has put in lblStatus. Closed
    ''' lists hide lines whose releasedQty is 0. Open lists show every line, grouped by parent and
    ''' line id. Both queries return the same columns for the grid.
    ''' </summary>
    Sub PopulateItems()
        Dim mDt As New DataTable
        Dim lbase As New BasePage
        Dim lSQL As String = ""

        ' This comparison is case-sensitive, unlike the one in ViewData. Only a status of exactly
        ' "Closed" selects the closed query.
        If lblStatus.Text = "Closed" Then
            lSQL = "select l.lid, " &
                   "       l.bpcode as customercode, " &
                   "       c.customername as customerName, " &
                   "       l.transNo, " &
                   "       l.lineID as lineID, " &
                   "       l.itemcode as itemcode, " &
                   "       i.itmnme as itemname, " &
                   "       l.uomcode, " &
                   "       h.stat, " &
                   "       ifnull(i.manageItemBy,'') as manageItemBy, " &
                   "       format(ifnull(l.itemsPerUnit,1),0) as itemsperUnit, " &
                   "       format(ifnull(l.releasedQty,0),0) as releasedQty, " &
                   "       format(ifnull(l.pickedQty,0),0) as pickedQty, " &
                   "       CASE WHEN i.invntItem = '1' THEN format(ifnull(w.onhand,0)  * (1/ifnull(l.itemsPerUnit,1)) ,2) ELSE 0 END as availableQty, " &
                   "       ifnull(l.wrhse,'') as wrhse, " &
                   "       l.transType as transType, " &
                   "       date_format((Case l.transType " &
                   "           when 'SO' then (SELECT transDate from SalesOrderh where transno = l.transno) " &
                   "           else (SELECT transDate from invoiceh where transno = l.transno)" &
                   "         End),'%m/%d/%Y') as soDate, " &
                   "       i.invntItem AS invType " &
                   "From picklistl l " &
                   "Left Join picklisth h on l.parentID=h.id " &
                   "Left Join Customer c on c.code=l.bpcode " &
                   "Left Join item I on l.itemcode=i.itmcode " &
                   "Left Join itembranch w on l.wrhse=w.warehouse And l.itemcode=w.itemcode And w.brcode='" & Session("brcode") & "' " &
                   "where l.parentID='" & Session("ID") & "' " &
                   "AND l.releasedQty <> 0 " &
                   "Order by l.lid  "
        Else
            ' For inventory items, availableQty is on-hand stock divided by items per unit,
            ' rounded to two decimals. For example, 25 on hand at 12 per unit shows 2.08, and
            ' non-inventory items show 0. soDate comes from the sales-order header for 'SO' lines
            ' and from the invoice header for every other type.
            lSQL = "select l.lid, " &
                   "       l.bpcode as customercode, " &
                   "       c.customername as customerName, " &
                   "       l.transNo, " &
                   "       l.lineID as lineID, " &
                   "       l.itemcode as itemcode, " &
                   "       i.itmnme as itemname, " &
                   "       l.uomcode, " &
                   "       h.stat, " &
                   "       ifnull(i.manageItemBy,'') as manageItemBy, " &
                   "       format(ifnull(l.itemsPerUnit,1),0) as itemsperUnit, " &
                   "       format(ifnull(l.releasedQty,0) /*- ifnull(A.qty, 0)*/,0) as releasedQty, " &
                   "       format(ifnull(l.pickedQty,0),0) as pickedQty, " &
                   "       CASE WHEN i.invntItem = '1' THEN format(ifnull(w.onhand,0)  * (1/ifnull(l.itemsPerUnit,1)) ,2) ELSE 0 END as availableQty, " &
                   "       ifnull(l.wrhse,'') as wrhse, " &
                   "       l.transType as transType, " &
                   "       date_format((Case l.transType " &
                   "           when 'SO' then (SELECT transDate from SalesOrderh where transno = l.transno) " &
                   "           else (SELECT transDate from invoiceh where transno = l.transno)" &
                   "         End),'%m/%d/%Y') as soDate, " &
                   "       i.invntItem AS invType " &
                   "From picklistl l " &
                   "Left Join picklisth h on l.parentID=h.id " &
                   "Left Join Customer c on c.code=l.bpcode " &
                   "Left Join item I on l.itemcode=i.itmcode " &
                   "Left Join itembranch w on l.wrhse=w.warehouse And l.itemcode=w.itemcode And w.brcode='" & Session("brcode") & "' " &
                   "LEFT JOIN deliveryl A ON l.lineID = A.basedLineID " &
                   "where l.parentID='" & Session("ID") & "' " &
                   "/*AND IFNULL(A.qty, 0) <> l.releasedQty*/ " &
                   "GROUP BY l.parentID, l.lineID " &
                   "Order by l.lid  "
        End If


        mDt = lbase.GetSQLQuery(lSQL, Session("dbName"))
        gvSO.DataSource = mDt
        gvSO.DataBind()

        ' ListBox1 holds serial numbers remembered across searches in the serial popup. It is
        ' cleared here so a fresh grid starts with no remembered selection.
        ListBox1.Items.Clear()
    End Sub
    ''' <summary>
    ''' Opens the serial/batch popup for one grid line. The LinkButton's CommandArgument carries
    ''' nine semicolon-separated, HTML-encoded fields in this order: item code, name, qty, manage-by
    ''' mode, line id, status, items per unit, UoM and warehouse.
    ''' </summary>
    Protected Sub ViewSeialBatch(ByVal sender As Object, ByVal e As EventArgs)
        Dim lSQL As String = ""
        Dim lbase As New BasePage
        Dim arg As String = (TryCast(sender, LinkButton)).CommandArgument.ToString
        ' A value containing a semicolon would shift the fields that follow it, and fewer than
        ' nine parts would make the indexed reads throw.
        Dim aSplit() As String = arg.Split(";")

        Dim lItemCode As String = System.Web.HttpUtility.HtmlDecode(aSplit(0))
        Dim lItemName As String = System.Web.HttpUtility.HtmlDecode(aSplit(1))
        Dim lQty As String = System.Web.HttpUtility.HtmlDecode(aSplit(2))
        Dim lManageItemBy As String = System.Web.HttpUtility.HtmlDecode(aSplit(3))
        Dim lLineID As String = System.Web.HttpUtility.HtmlDecode(aSplit(4))
        Dim lStat As String = System.Web.HttpUtility.HtmlDecode(aSplit(5))
        Dim lItemsPerUnit As String = System.Web.HttpUtility.HtmlDecode(aSplit(6))
        Dim lUOMCode As String = System.Web.HttpUtility.HtmlDecode(aSplit(7))
        Dim lWarehouse As String = System.Web.HttpUtility.HtmlDecode(aSplit(8))


        If UCase(lManageItemBy) = "NONE" Then
            Call ShowPopupMessage("There Is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If

        ' The popup fields must be filled before PopulateSerialAndBatches runs. Its queries read
        ' txtItemsPerUnitPop and lblWarehouseCodePop, and later validation compares against
        ' txtItemQtyPop.
        txtItemCodePop.Text = lItemCode
        txtItemNamePop.Text = lItemName
        txtItemQtyPop.Text = DisplayQty(CDbl(lQty))
        txtItemLineID.Text = lLineID
        txtItemsPerUnitPop.Text = DisplayQty(lItemsPerUnit)
        lblUOMPop.Text = lUOMCode
        lblUoMSelected.Text = lUOMCode
        lblWarehouseCodePop.Text = lWarehouse
        lblSerialPopStat.Text = ""

        ' Status and manage-by mode are kept in session, because searchSerialv re-queries the
        ' popup on later postbacks without the CommandArgument.
        Session("serialStat") = lStat
        Session("serialManageBy") = lManageItemBy
        ListBox1.Items.Clear()
        Call PopulateSerialAndBatches(lItemCode, Session("ID"), lManageItemBy, lLineID, lStat)

        ' This is a startup script, so ShowSerialPop runs after the page has loaded and the popup
        ' opens with the freshly bound serial grid.
        ScriptManager.RegisterStartupScript(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

    ''' <summary>
    ''' Binds the serial/batch grid for one pick line. It then pre-checks rows that already carry a
    ''' selected qty, re-checks serials remembered in ListBox1, and shows the selected total.
    ''' Quantities are shown in selling units by dividing base-unit values by txtItemsPerUnitPop.
    ''' </summary>
    Sub PopulateSerialAndBatches(ByVal mItemCode, ByVal mTransNo, ByVal mManageItemBy, ByVal lineID, ByVal mStat)
        Dim mDt As New DataTable
        Dim lbase As New BasePage
        Dim lSQL As String = ""
        Dim searchwhere As String = " "

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        ' Hides serials that are already used up (remQty of 0 or less) elsewhere. That means
        ' either on another line of this pick list, or on another document from the GR, GRPO or
        ' RETURN modules. Serials allocated to the current line stay visible.
        searchwhere = "And serialNo " &
            "Not IN (SELECT serialNo " &
                    "FROM serialTrans " &
                    "WHERE (transNo = '" & mTransNo & "' " &
                           "AND itemCode = '" & SqlText(mItemCode) & "' " &
                           "AND LID <> '" & SqlText(lineID) & "' " &
                           "AND remQty <= 0 " &
                           "AND fromModule = 'PL') " &
                    "OR (transNo <> '" & mTransNo & "' " &
                        "AND itemCode = '" & SqlText(mItemCode) & "' " &
                        "AND LID <> '" & SqlText(lineID) & "' " &
                        "AND remQty <= 0 " &
                        "AND (fromModule = 'GR' OR fromModule = 'GRPO' OR fromModule = 'RETURN')))  "

        ' The search text is matched anywhere in the serial number. Backslashes are quadrupled so
        ' that, after the SQL string literal and then LIKE each remove one level of escaping, one
        ' literal backslash is matched.
        If txtSearch.Text <> "" Then
            searchwhere = searchwhere & "AND serialNo LIKE '%" & Replace(Replace(Trim(txtSearch.Text), "\", "\\\\"), "'", "''") & "%' "
        Else
            searchwhere = searchwhere & ""
        End If

        ' An open line lists OSRI stock in the popup's warehouse with status '0' and remaining qty
        ' above 0. The remaining qty is reduced by active serial rows with an empty transNo. The
        ' qty column shows what this line already holds. Example: remqty 48 at 12 per unit shows
        ' 4.
        If Trim(mStat) <> "Closed" Then
            lSQL = "select serialNo, " &
                   "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
                   "       (ifNull(remqty, 0) - ifnull((Select sum(qty) " &
                   "               From serialtrans  " &
                   "                where itemCode = O.itemCode " &
                   "                  and serialNo = O.serialNo " &
                   "                  and isActive = '1' " &
                   "                  and transNo = '' " &
                   "              ),0)) * (1/" & CDbl(txtItemsPerUnitPop.Text) & ") " & " as remqty, " &
                   "       ifNull((Select sum(qty) " &
                   "               From serialtrans  " &
                   "                where lid = '" & SqlText(lineID) & "' " &
                   "                  and itemCode = O.itemCode " &
                   "                  and serialNo = O.serialNo " &
                   "                  and isActive = '1' " &
                   "                  and fromModule = 'PL' " &
                   "                  and transNo = '" & mTransNo & "' " &
                   "              ), 0) * (1/" & CDbl(txtItemsPerUnitPop.Text) & ")" & " as qty " &
                   "From OSRI O " &
                   "where itemcode = '" & SqlText(mItemCode) & "' " &
                   "   and `status` = '0' " &
                   "   and ifNull(remqty, 0) > 0 " &
                   "   and warehousecode = '" & Trim(Replace(lblWarehouseCodePop.Text, "'", "''")) & "' " &
                   searchwhere &
                   "GROUP BY serialNo " &
                   "Order by expirationdate, dtAdded"
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else
            ' A closed line shows the saved allocation read-only, straight from its serialtrans
            ' rows. The Add button is hidden and the grid is disabled.
            lSQL = "select serialNo, " &
                   "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
                   "       ifNull(remqty, 0) * (1/" & CDbl(txtItemsPerUnitPop.Text) & ") " & " as remqty, " &
                   "       ifNull(qty, 0) * (1/" & CDbl(txtItemsPerUnitPop.Text) & ") " & " as qty " &
                   "From serialtrans  " &
                   "where LID = '" & SqlText(lineID) & "' " &
                   "   and isActive = '1' " &
                   "   and fromModule = 'PL' " &
                   "   and transNo = '" & Trim(mTransNo) & "' " &
                   "GROUP BY serialNo " &
                   "Order by serialNo, dtAdded"
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If
        mDt = lbase.GetSQLQuery(lSQL, Session("dbName"))
        gvSerial.DataSource = mDt
        gvSerial.DataBind()

        ' Rows with a selected qty above zero are checked, and their quantities are summed into
        ' lblTotalSelected.
        Dim ttltotalSelected As Double = 0

        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim TTLtxtSeleted As String = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox).Text

                ' The selected-qty textbox must parse as a number here. A blank value would make
                ' CDbl throw.
                If CDbl(TTLtxtSeleted) > 0 Then

                    Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                    chkRow.Checked = True

                    ttltotalSelected = ttltotalSelected + TTLtxtSeleted
                End If

                Dim txtAddSeleted As TextBox = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox)

                ' In serial mode each number counts as exactly one unit, so the box is fixed at 1
                ' and locked. This happens after the total is read, so a serial pre-checked with
                ' another stored qty adds that stored qty to this render's total. Batch mode
                ' leaves the qty editable.
                If UCase(mManageItemBy) = "SERIAL" Then
                    txtAddSeleted.Enabled = False
                    txtAddSeleted.Text = 1
                ElseIf UCase(mManageItemBy) = "BATCH" Then
                    txtAddSeleted.Enabled = True
                End If

                'For verify selected batch/serial on top after answered POPUP------------------------------------------

                If ListBox1.Items.Count <> 0 Then
                    ' Serials remembered before a search are checked again when they appear in the
                    ' new grid, matched on the serial cell's text.
                    Dim count = ListBox1.Items.Count - 1
                    For A As Integer = 0 To count
                        Dim selectedValue As String = ListBox1.Items(A).ToString
                        If selectedValue = row.Cells(1).Text Then
                            Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                            chkRow.Checked = True
                        End If
                    Next
                End If
                'For verify selected batch/serial on top after answered POPUP------------------------------------------

            End If
        Next

        ' FormatNumber with 6 keeps six decimals, so fractional batch quantities are not rounded
        ' in the displayed total.
        lblTotalSelected.Text = FormatNumber(ttltotalSelected, 6)
    End Sub

    ''' <summary>
    ''' Saves the popup's checked serials/batches for the current pick line. Every checked row is
    ''' validated first, then the line's existing 'PL' serial rows are deleted and replaced. Any
    ''' failure shows its message in the popup and keeps the popup open, and nothing is written.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddSerialNoPop.Click
        Dim lDT As New DataTable
        Dim lbase As New BasePage
        Dim lSQL As String = ""

        lblSerialPopStat.Text = ""
        ' Checked rows from an earlier search are folded back in before validation, so the totals
        ' below include them.
        If ListBox1.Items.Count > 0 Then
            ' Serials chosen under an earlier search are checked again in the full list.
            txtSearch.Text = ""
            searchSerialv()
        End If

        Dim ttl As Double = 0
        ' Validation pass: any check that fails stops the save before the delete, so the line's
        ' existing allocation stays untouched.
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                If chkRow.Checked = True Then
                    Dim lserialNo As String = row.Cells(1).Text
                    Dim lremQtyControl As Label = TryCast(row.Cells(3).FindControl("lblRemQty"), Label)
                    Dim lremQty As String = lremQtyControl.Text
                    Dim lSelectedQty As String = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox).Text

                    ' A serial already on a draft delivery, meaning a 'DEL' serial row whose
                    ' transNo contains "DRAFT", is rejected, and the popup names that delivery.
                    lSQL = "SELECT transNo FROM serialTRans WHERE serialNo = '" & SqlText(HttpUtility.HtmlDecode(lserialNo)) & "' AND fromModule = 'DEL' AND transNo LIKE '%DRAFT%'"
                    lDT = lbase.GetSQLQuery(lSQL, Session("dbName"))
                    If lDT.Rows.Count > 0 Then
                        lblSerialPopStat.Text = "Serial Number already allocated at delivery " & lDT.Rows(0)("transNo").ToString
                        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    If Not IsNumeric(lSelectedQty) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & lserialNo
                        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If
                    If CDbl(lSelectedQty) > CDbl(lremQty) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & lserialNo & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If

                    ttl = ttl + CDbl(lSelectedQty)

                End If
            End If
        Next
        lblTotalSelected.Text = FormatNumber(ttl, 6)

        ' The total selected must exactly equal the line's qty in txtItemQtyPop. The "greater
        ' than" check only gives a clearer message before the general "not equal" check.
        If ttl = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If
        If ttl > CDbl(txtItemQtyPop.Text) Then
            lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If
        If ttl <> CDbl(txtItemQtyPop.Text) Then
            lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        ' The line's current active 'PL' serial rows are removed so the insert below replaces the
        ' allocation instead of adding to it.
        lSQL = "Delete From serialtrans  " &
               "Where itemcode = '" & SqlText(txtItemCodePop.Text) & "' " &
               "   /*and addedByUser = '" & Session("usercd") & "'*/ " &
               "   and LID = '" & SqlText(txtItemLineID.Text) & "' " &
               "   and isActive = '1' " &
               "   and fromModule = 'PL' " &
               "   and transNo = '" & Session("ID") & "' "
        lbase.RunSQL(lSQL, Session("dbName"))

        ' Checked rows are written back in base units, and remQty records what is left of the
        ' serial after this selection. Example: remaining 4, selected 3, 12 per unit gives qty 36
        ' and remQty 12. btnRelease_Click later checks that these qty values add up to picked qty
        ' times items per unit.
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                If chkRow.Checked = True Then
                    Dim lserialNo As String = row.Cells(1).Text
                    Dim lremQtyControl As Label = TryCast(row.Cells(3).FindControl("lblRemQty"), Label)
                    Dim lremQty As String = lremQtyControl.Text
                    Dim lSelectedQty As String = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox).Text
                    Dim lExpirationDate As Date? = If(IsDate(row.Cells(2).Text) = True, CDate(row.Cells(2).Text), New Date?())
                    lremQty = CDbl(lremQty) - CDbl(lSelectedQty)
                    lSQL = "Insert Into serialtrans (" &
                            "   fromModule," &
                            "   transNo," &
                            "   itemCode," &
                            "   serialNo," &
                            "   qty," &
                            "   lid," &
                            "   remQty," &
                            "   expirationdate," &
                            "   isActive," &
                            "   addedByUser," &
                            "   dtAdded" &
                            " ) Values ( " &
                            "    'PL'," &
                            "   '" & Trim(Session("ID")) & "'," &
                            "   '" & SqlText(Trim(txtItemCodePop.Text)) & "'," &
                            "   '" & SqlText(HttpUtility.HtmlDecode(Trim(lserialNo))) & "'," &
                            "   '" & CDbl(lSelectedQty) * CDbl(txtItemsPerUnitPop.Text) & "'," &
                            "   '" & SqlText(txtItemLineID.Text) & "'," &
                            "   '" & CDbl(lremQty) * CDbl(txtItemsPerUnitPop.Text) & "'," &
                            "    " & IIf(IsNothing(lExpirationDate) = False, "'" & Format(lExpirationDate, "yyyy-MM-dd") & "'", "null") & ", " &
                            "   '1'," &
                            "   '" & Trim(Session("usercd")) & "', " &
                            "   now() " &
                            ")"
                    lbase.RunSQL(lSQL, Session("dbName"))

                End If
            End If
        Next

        ' The remembered selection is discarded once it has been saved.
        ListBox1.Items.Clear()

        ' A successful save closes the popup on the client. The grid lines are not rebound here.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "HideSerialPop();", True)
    End Sub
    ''' <summary>
    ''' Rebuilds the print dropdown from the active layouts for the shown module id and doc type
    ''' 'I'. Each entry opens the report form in a new window with the layout id and this pick
    ''' list's id. The list is cleared first so repeated calls do not duplicate entries.
    ''' </summary>
    Sub GetPrintLayout()
        Dim lbase As New BasePage
        Dim mDt As New DataTable
        Dim lSQL As String = ""
        Dim liHTML As String = ""

        ulPrint.Controls.Clear()

        lSQL = "SELECT layoutID, " &
                "        layoutName " &
                "FROM RPTLOUT " &
                "Where isActive=1 " &
                "     and moduleID = '" & 63 & "' " &
                "     and docType = 'I' "
        mDt = lbase.GetSQLQuery(lSQL, Session("dbName"))
        For Each row In mDt.Rows
            ' The layout name is placed into the HTML as stored, and the id goes into the report
            ' link's query string.
            liHTML = "<li style='padding-6'>" &
                    "        <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & 63 & "&l=" & row.Item("layoutID") & "&t=" & Trim(lblID.Text) & """); return false;'>  " &
                    "         <div class='dropdown-message small'>" & row.Item("layoutName") & "</div> " &
                    "       </a> " &
                    "       <div class='dropdown-divider'></div>  " &
                    " </li> "
            ulPrint.Controls.Add(New LiteralControl(liHTML))
        Next
    End Sub

    '----------------------------------SERIAL/BATCH CONTROL

    Protected Sub btnSearch_Click(sender As System.Object, e As System.EventArgs) Handles btnSearch.Click
        ' A search keeps the current checked selections through searchSerialv before the grid is
        ' rebound with the new filter.
        searchSerialv()
    End Sub
    ''' <summary>
    ''' Syncs ListBox1 with the checkboxes of the rows currently shown, then re-queries the popup
    ''' using the item, line, mode and status saved when it was opened. Unchecked rows are removed
    ''' from the remembered list, and checked rows are added once. Because of this, selections
    ''' survive searches that hide them.
    ''' </summary>
    Sub searchSerialv()

        Dim mItemCode As String = txtItemCodePop.Text

        Dim lineID As String = txtItemLineID.Text
        Dim mManageItemBy As String = Session("serialManageBy")
        Dim mStat As String = Session("serialStat")

        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)

                If chkRow.Checked = False Then
                    If ListBox1.Items.Count <> 0 Then
                        ' A one-item list that matches the unchecked row is simply cleared.
                        If ListBox1.Items.Count = 1 And ListBox1.Items(0).ToString = row.Cells(1).Text Then
                            ListBox1.Items.Clear()
                        Else
                            Dim count = ListBox1.Items.Count - 1
                            For A As Integer = 0 To count
                                If ListBox1.Items(A).ToString = row.Cells(1).Text Then
                                    ' The loop exits right after the removal. Removing an item
                                    ' shifts the indexes, so continuing to count up to the
                                    ' original count could index past the end.
                                    ListBox1.Items.RemoveAt(A)
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                ElseIf chkRow.Checked = True Then
                    ' Checked serials are added only when not already remembered, so repeated
                    ' searches never store the same serial twice.
                    If ListBox1.Items.Count = 0 Then
                        ListBox1.Items.Add(row.Cells(1).Text)
                    Else
                        Dim isExist As Boolean = False
                        Dim count = ListBox1.Items.Count - 1
                        For A As Integer = 0 To count
                            If ListBox1.Items(A).ToString = row.Cells(1).Text Then
                                isExist = True
                            End If
                        Next
                        If isExist = False Then
                            ListBox1.Items.Add(row.Cells(1).Text)
                        End If
                    End If
                End If
            End If
        Next

        ' The popup is rebound with the current search text. PopulateSerialAndBatches then
        ' re-checks every remembered serial that the new results contain.
        Call PopulateSerialAndBatches(mItemCode, Session("ID"), mManageItemBy, lineID, mStat)

        ' Lists the remembered serials after a fixed prefix, each preceded by a comma. For
        ' example, A and B give "Selected Serial Code/s:,A,B".
        lblSerialPopStat.Text = "Selected Serial Code/s:"
        Dim count1 = ListBox1.Items.Count - 1
        For A As Integer = 0 To count1
            lblSerialPopStat.Text = lblSerialPopStat.Text & "," & ListBox1.Items(A).ToString
        Next
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)

    End Sub

End Class
