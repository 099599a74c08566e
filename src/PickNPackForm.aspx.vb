Imports System.Data.OleDb
Imports MySql.Data.MySqlClient
Imports System.Web.HttpUtility
Imports System.Web
''' <summary>
''' Serves a pick-and-pack page: the user picks warehouses and filters, lists open sales-order and
''' reserve-invoice lines, then releases chosen quantities into a new picklist. Every query goes
''' through a new BasePage instance against the database named in Session("dbName").
''' </summary>
Public Class PickNPackForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Formats a quantity with the pattern held in Session("Q_FormatQty"). Input that IsNumeric
    ''' rejects returns an empty string instead of throwing in CDbl.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""

        If IsNumeric(iValue) Then
            ' String.Format applies the session pattern to the value as a Double, so the pattern
            ' decides decimals and grouping.
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Formats a price with the pattern in Session("Q_FormatPrice"), in the same way DisplayQty
    ''' does for quantities.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""

        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
    End Function


    ''' <summary>
    ''' Formats a percentage with the pattern in Session("Q_FormatPercent"), in the same way
    ''' DisplayQty does for quantities.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""

        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Runs at Init, before Page_Load, so the login check and master-page labels are in place
    ''' before any data is loaded.
    ''' </summary>
    Private Sub PickNPackForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Pick and Pack Manager")
    End Sub


    ''' <summary>
    ''' Dropdowns, the warehouse grid and cleared filters are built only on the first request. On
    ''' postbacks their state comes back from view state, so checked warehouses and typed filters
    ''' survive between clicks.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateCustomerGroup()
            PopulateWarehouse()
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Fills the customer-group dropdown with active groups ordered by name. A first blank-valued
    ''' prompt item means the group filter in PopulateItems is skipped until a real group is chosen.
    ''' </summary>
    Public Sub PopulateCustomerGroup()
        Dim dt As New DataTable
        Dim dBase As New BasePage
        Dim sqlstring As String = ""

        sqlstring = "select groupCode, groupname from customergroup where isactive=1 Order by groupname "

        dt = dBase.GetSQLQuery(sqlstring, Session("dbName"))

        ' Clearing first keeps a repeated call from adding the items twice.
        cboCustomerGroup.Items.Clear()
        cboCustomerGroup.Items.Add(New ListItem("Select Customer Group", ""))
        For Each dr In dt.Rows
            cboCustomerGroup.Items.Add(New ListItem(dr("groupname"), dr("groupcode")))
        Next
    End Sub
    ''' <summary>
    ''' Binds the warehouse checklist grid (gvList) to active warehouses. The "variance" name filter
    ''' leaves those warehouses off the list, and the main warehouse sorts first.
    ''' </summary>
    Public Sub PopulateWarehouse()
        Dim dt As New DataTable
        Dim dBase As New BasePage
        Dim sqlstring As String = ""
        Dim dtCombo As New DataTable
        Dim sqlcombo As String = ""

        ' Both the query-level flag Q_FilterWHSE and the user-level flag U_FilterWHSE must be "Y".
        ' Only then is the list narrowed to warehouses mapped to the logged-in user name under an
        ' active control header.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            sqlcombo = "   and warehousecode in (" &
                    "SELECT l.whsecode " &
                    "FROM warehousecontroll l " &
                    " Left Join warehousecontrolh h on l.code=h.code " &
                    " Where h.isActive = 1 " &
                    " and h.username = '" & Replace(Session("usernm"), "'", "''") & "') "
        End If

        '---------------------- Multiple Warehouse Con-----------
        sqlstring = "select warehouseCode,warehouseName from Warehouse where isactive=1    and (not warehousename like '%variance%' ) " & sqlcombo & "Order by isMain desc, warehouseName "
        ' Binding here fires OnRowDataBound for each row, which sets the initial checkbox state.
        dt = dBase.GetSQLQuery(sqlstring, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()

    End Sub
    ''' <summary>
    ''' RowDataBound handler for gvList. Each data row's warehouse checkbox starts checked only when
    ''' Session("Q_PickAndPackSelectAllWrhse") is "Y", and unchecked otherwise. Header and footer
    ''' rows are skipped.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        If (e.Row.RowType = DataControlRowType.DataRow) Then
            Dim chkWrhse As CheckBox = CType(e.Row.FindControl("chkWrhse"), CheckBox)
            If Session("Q_PickAndPackSelectAllWrhse") = "Y" Then
                chkWrhse.Checked = True
            Else
                chkWrhse.Checked = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' A redirect to the same page starts a fresh request rather than a postback, so Page_Load
    ''' rebuilds every list and clears all filters and selections.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("PickNPackForm.aspx")
    End Sub

    ''' <summary>
    ''' Empties the result grid, clears the filter fields and shows the filter panel again. This
    ''' differs from btnReturn_Click only in calling ClearFields.
    ''' </summary>
    Protected Sub btnDone_Click(sender As Object, e As EventArgs) Handles btnDone.Click
        gvSO.DataSource = Nothing
        gvSO.DataBind()
        ClearFields()
        tblFilter.Style("display") = "table-row"
        tblResult.Style("display") = "none"
    End Sub

    ''' <summary>
    ''' Goes back to the filter panel but keeps the entered filters, so the user can adjust them and
    ''' search again.
    ''' </summary>
    Protected Sub btnReturn_Click(sender As Object, e As EventArgs) Handles btnReturn.Click
        gvSO.DataSource = Nothing
        gvSO.DataBind()
        tblFilter.Style("display") = "table-row"
        tblResult.Style("display") = "none"
    End Sub

    ''' <summary>
    ''' Creates a picklist from the checked result rows in two passes. The first pass validates
    ''' every checked row and stops at the first bad one before anything is written. The second pass
    ''' inserts the picklist header, then for each checked row re-checks the live order figures. It
    ''' writes the picklist line, raises the source line's pickedQty and adds to the item-branch
    ''' forPick total.
    ''' </summary>
    Protected Sub btnRelease_Click(sender As Object, e As EventArgs) Handles btnRelease.Click
        Dim dBase As New BasePage
        Dim sqlstring As String = ""
        Dim isSelected As Boolean = False

        ' First pass, validation only. Each checked row needs a non-negative numeric release
        ' quantity no larger than the ordered quantity. For inventory items (lblInvType "1") it
        ' also can't exceed the available quantity. For example, ordered 5, available 3 and
        ' release 4 on an inventory item fails the third test.
        For Each row As GridViewRow In gvSO.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim itemcode As String = row.Cells(7).Text
                Dim lblOrderedQty As Label = TryCast(row.Cells(10).FindControl("lblOrderedQty"), Label)
                Dim lblAvailableQty As Label = TryCast(row.Cells(11).FindControl("lblAvailableQty"), Label)
                Dim orderedQty As String = lblOrderedQty.Text
                Dim availableQty As String = lblAvailableQty.Text

                Dim txtReleaseQty As TextBox = TryCast(row.Cells(12).FindControl("txtReleaseQty"), TextBox)
                Dim lblInvType As Label = TryCast(row.Cells(10).FindControl("lblInvType"), Label)
                Dim chkItem As CheckBox = TryCast(row.Cells(0).FindControl("chkItem"), CheckBox)

                If chkItem.Checked Then
                    isSelected = True
                    If Not IsNumeric(txtReleaseQty.Text) OrElse CDbl(txtReleaseQty.Text) < 0 Then
                        ' Apostrophes are stripped from the item code because ShowPopupMessage
                        ' embeds the message inside a single-quoted JavaScript string.
                        ShowPopupMessage("You have entered an invalid qty for item " & Replace(itemcode, "'", ""), "Invalid entry")
                        Exit Sub
                    End If
                    If CDbl(orderedQty) < CDbl(txtReleaseQty.Text) Then
                        ShowPopupMessage("Released quantity for item " & Replace(itemcode, "'", "") & ", is greater than the ordered qty.", "Invalid entry")
                        Exit Sub
                    End If
                    If CDbl(availableQty) < CDbl(txtReleaseQty.Text) And lblInvType.Text = "1" Then
                        ShowPopupMessage("You cannot enter value causing inventory amount to fall below defined minimum level. Check Release Qty for item " & Replace(itemcode, "'", ""), "Invalid entry")
                        Exit Sub
                    End If
                End If
            End If
        Next

        ' If no row was checked, nothing is written at all, not even an empty header.
        If Not isSelected Then
            ShowPopupMessage("Please select a record to release.", "No record selected")
            Exit Sub
        End If
        Dim pickNpackID As Long = 0

        '------------------ ph h save--- start here -----------------
        Dim dtHeader As New DataTable

        ' The header row gets the current time for both pickdate and dtAdded, plus the session
        ' user code and the 'Released' status.
        sqlstring = "Insert Into picklisth ( " &
                "  pickdate, " &
                "   userCode, " &
                "   stat, " &
                "   isActive, " &
                "   dtAdded, " &
                "   addedByUser " &
                ") " &
                "Values ( " &
                "  now(), " &
                "   '" & Session("usercd") & "', " &
                "   'Released', " &
                "   1, " &
                "   now(), " &
                "   '" & Session("usercd") & "' " &
                ")"

        dBase.RunSQL(sqlstring, Session("dbName"))

        ' The new header id is found as the most recently added header by this user code. LIMIT 1
        ' plus the loop leave pickNpackID at 0 if no row comes back.
        sqlstring = "Select id From picklisth where addedbyUser = '" & Session("usercd") & "' " &
                    "Order by dtAdded desc " &
                    "Limit 1 "
        dtHeader = dBase.GetSQLQuery(sqlstring, Session("dbName"))
        For Each rowheader In dtHeader.Rows
            pickNpackID = rowheader("id")
        Next

        '------------------ ph h save--- end here ------------------

        '------------------ ph l save--- start here -----------------
        For Each row As GridViewRow In gvSO.Rows
            If row.RowType = DataControlRowType.DataRow Then

                Dim bpcode As String = HtmlDecode(row.Cells(1).Text)
                Dim refNo As String = HtmlDecode(row.Cells(3).Text)
                Dim transNo As String = HtmlDecode(row.Cells(4).Text)
                Dim lineID As String = HtmlDecode(row.Cells(6).Text)
                Dim itemcode As String = HtmlDecode(row.Cells(7).Text)
                Dim itemname As String = HtmlDecode(row.Cells(8).Text)
                Dim uom As String = HtmlDecode(row.Cells(9).Text)
                Dim ipu As String = HtmlDecode(row.Cells(10).Text)
                Dim lblOrderedQty As Label = TryCast(row.Cells(11).FindControl("lblOrderedQty"), Label)
                Dim orderedQty As String = lblOrderedQty.Text
                Dim lblAvailableQty As Label = TryCast(row.Cells(12).FindControl("lblAvailableQty"), Label)
                Dim availableQty As String = lblAvailableQty.Text
                Dim txtReleaseQty As TextBox = TryCast(row.Cells(13).FindControl("txtReleaseQty"), TextBox)
                Dim wrhse As String = HtmlDecode(row.Cells(14).Text)
                Dim transtype As String = HtmlDecode(row.Cells(15).Text)
                ' Strips any non-breaking-space placeholder text left from an empty
                ' unit-of-measure cell.
                uom = Replace(uom, "&nbsp;", "")
                uom = Replace(uom, "&#160;", "")

                Dim chkItem As CheckBox = TryCast(row.Cells(0).FindControl("chkItem"), CheckBox)

                ' Unchecked rows are ignored in this pass too, so only rows that passed the first
                ' pass are written.
                If chkItem.Checked Then
                    Dim dtvalidate As New DataTable
                    Dim isValid As Boolean = False
                    ' The line is re-read from its source table, salesorderl for "SO" and invoicel
                    ' for reserve invoices, using transNo and the line id. Validation then uses
                    ' current database figures rather than the values shown in the grid.
                    If transtype = "SO" Then
                        sqlstring = "Select ifnull(openQty,0) as openQty, " &
                                        "        ifnull(pickedqty,0) as pickedqty " &
                                        " From salesorderl " &
                                        " Where transNo = '" & SqlText(transNo) & "' " &
                                        "   and solID = '" & SqlText(lineID) & "'"

                        dtvalidate = dBase.GetSQLQuery(sqlstring, Session("dbName"))

                    ElseIf transtype = "A/R Reserve Invoice" Then
                        sqlstring = "Select ifnull(openQty,0) as openQty, " &
                                        "        ifnull(pickedqty,0) as pickedqty " &
                                        " From invoicel " &
                                        " Where transNo = '" & SqlText(transNo) & "' " &
                                        "   and invlID = '" & SqlText(lineID) & "'"

                        dtvalidate = dBase.GetSQLQuery(sqlstring, Session("dbName"))
                    End If

                    ' If no source line is found, isValid stays False. Otherwise only the first
                    ' row counts: pickedqty plus the release must not exceed openQty. For example,
                    ' openQty 10 and pickedqty 4 allow a release of 6 (10 <= 10) but not 7. A
                    ' failing row is skipped without a message.
                    If dtvalidate.Rows.Count = 0 Then
                        isValid = False
                    Else
                        For Each rowlookup In dtvalidate.Rows
                            If CDbl(rowlookup("pickedqty")) + CDbl(txtReleaseQty.Text) <= CDbl(rowlookup("openQty")) Then
                                isValid = True
                            Else
                                isValid = False
                            End If
                            Exit For
                        Next

                    End If

                    If isValid Then
                        ' The picklist line links to the header through parentID and stores the
                        ' released quantity in the order's unit. Its pickedQty starts at 0.
                        sqlstring = "Insert Into picklistl ( " &
                                    "  parentID, " &
                                    "   transNo, " &
                                    "   refNo, " &
                                    "   lineID, " &
                                    "   transType, " &
                                    "   bpcode, " &
                                    "   itemcode, " &
                                    "   uomcode, " &
                                    "   itemsperUnit, " &
                                    "   wrhse, " &
                                    "   releasedQty, " &
                                    "   pickedQty " &
                                    ") " &
                                    "Values ( " &
                                    "  '" & pickNpackID & "', " &
                                    "   '" & SqlText(transNo) & "', " &
                                    "   '" & SqlText(refNo) & "', " &
                                    "   '" & SqlText(lineID) & "', " &
                                    "   '" & SqlText(transtype) & "', " &
                                    "   '" & SqlText(bpcode) & "', " &
                                    "   '" & SqlText(itemcode) & "', " &
                                    "   '" & SqlText(uom) & "', " &
                                    "   '" & SqlText(ipu) & "', " &
                                    "   '" & SqlText(wrhse) & "', " &
                                    "   '" & CDbl(txtReleaseQty.Text) & "', " &
                                    "   0 " &
                                    ")"

                        dBase.RunSQL(sqlstring, Session("dbName"))

                        ' The source line's pickedQty is raised by the released quantity. That is
                        ' the same column the re-check above and the openQty filter in
                        ' PopulateItems read, so repeated releases can't exceed the open quantity.
                        If transtype = "SO" Then
                            sqlstring = "Update salesorderl " &
                                    "set   " &
                                    "  pickedQty = (ifnull(pickedQty,0) + " & CDbl(txtReleaseQty.Text) & ") " &
                                    "Where transNo = '" & SqlText(transNo) & "'" &
                                    "    and solID = '" & SqlText(lineID) & "'"

                            dBase.RunSQL(sqlstring, Session("dbName"))
                        ElseIf transtype = "A/R Reserve Invoice" Then
                            sqlstring = "Update invoicel " &
                                    "set   " &
                                    "  pickedQty = (ifnull(pickedQty,0) + " & CDbl(txtReleaseQty.Text) & ") " &
                                    "Where transNo = '" & SqlText(transNo) & "'" &
                                    "    and invlID = '" & SqlText(lineID) & "'"

                            dBase.RunSQL(sqlstring, Session("dbName"))
                        End If

                        ' itemBranch is keyed by item code, branch code (from session) and
                        ' warehouse. The lookup decides between inserting a new row and updating
                        ' the existing one.
                        Dim dtItemBranch As New DataTable
                        sqlstring = " Select itemcode " &
                                    " From itemBranch  " &
                                    " where itemcode='" & SqlText(Trim(itemcode)) & "'" &
                                    "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" &
                                    "   and warehouse ='" & SqlText(Trim(wrhse)) & "' "
                        dtItemBranch = dBase.GetSQLQuery(sqlstring, Session("dbName"))

                        ' A new itemBranch row starts with zero onHand, committed and on-order
                        ' amounts. forPick is set to the release converted to base units. For
                        ' example, releasing 3 units of 12 items each gives forPick 36.
                        If dtItemBranch.Rows.Count = 0 Then
                            sqlstring = "Insert into itemBranch ( " &
                                    "itemcode, " &
                                    " brcode, " &
                                    " warehouse, " &
                                    " onHand, " &
                                    " isComitted, " &
                                    " forPick, " &
                                    " onOrder, " &
                                    " stat " &
                                    " ) " &
                                    "Values ( " &
                                    " '" & SqlText(Trim(itemcode)) & "', " &
                                    " '" & Session("brcode") & "', " &
                                    " '" & SqlText(wrhse) & "', " &
                                    " '0', " &
                                    " '0', " &
                                    " '" & (CDbl(txtReleaseQty.Text) * CDbl(ipu)) & "', " &
                                    " '0', " &
                                    " '1' " &
                                    " ) "

                            dBase.RunSQL(sqlstring, Session("dbName"))
                        Else
                            ' An existing row has its forPick raised by the same base-unit amount,
                            ' release times items per unit.
                            sqlstring = "Update itemBranch " &
                                        "set   " &
                                        " forPick = (forPick + " & CDbl(txtReleaseQty.Text) * CDbl(ipu) & ") " &
                                        " where itemcode='" & SqlText(Trim(itemcode)) & "'" &
                                        "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "'" &
                                        "   and warehouse ='" & SqlText(Trim(wrhse)) & "' "
                            dBase.RunSQL(sqlstring, Session("dbName"))

                        End If
                    End If

                End If

            End If

        Next

        '------------------ ph l save--- end here ------------------
        ShowPopupMessage("Picklist Successfully Created! Picklist no is " & pickNpackID, "Successfully Saved.")

        ' Re-runs the search with the filters still on the page, so the grid drops lines now fully
        ' picked and shows the reduced ordered quantities.
        PopulateItems()

    End Sub

    ''' <summary>
    ''' Sends the user to the login page if no user code is in session. The default
    ''' Response.Redirect ends the response there, so the master-page labels below are filled only
    ''' for a logged-in user.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label

        ' Page.Master.FindControl looks the labels up by ID on the master page. They show the user
        ' name, branch, department and the module title passed in.
        lbl = Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")

        lbl = Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")

        lbl = Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")

        lbl = Page.Master.FindControl("lblModule")
        lbl.Text = mTitle

    End Sub


    ''' <summary>
    ''' Puts the filter panel in its starting state: fields cleared, enabled, and the OK and Cancel
    ''' buttons visible.
    ''' </summary>
    Public Sub LoadData()
        ClearFields()
        EnableFields(True)

        btnOK.Visible = True
        btnCancel.Visible = True

    End Sub
    ''' <summary>
    ''' Builds and runs the search for pickable lines, then binds them to gvSO and switches from the
    ''' filter panel to the result panel. It collects the checked warehouses, adds an optional
    ''' per-user warehouse and item-group restriction and collects the shared filters into two
    ''' condition strings. It then builds a sales-order query and a reserve-invoice query, for
    ''' whichever source types are checked.
    ''' </summary>
    Public Sub PopulateItems()

        Dim dt As New DataTable
        Dim dBase As New BasePage
        Dim sqlstring As String = ""
        Dim soQry As String = ""
        Dim reserveQry As String = ""

        Dim addSOConString As String = ""
        Dim addARConString As String = ""

        Dim addStringsqlCombo As String = ""
        Dim addwarehseConstring As String = ""

        ' Cell 1 of each gvList row holds the warehouse code. Checked codes are escaped, quoted
        ' and comma-joined into a list for SQL IN clauses, for example 'W1','W2'.
        For Each row As GridViewRow In gvList.Rows
            If row.RowType = DataControlRowType.DataRow Then

                Dim wrhse As String = row.Cells(1).Text
                Dim chkWrhse As CheckBox = TryCast(row.Cells(0).FindControl("chkWrhse"), CheckBox)

                If chkWrhse.Checked Then
                    If Trim(addwarehseConstring) = "" Then
                        addwarehseConstring = "'" & SqlText(wrhse) & "'"
                    Else
                        addwarehseConstring = addwarehseConstring & ",'" & SqlText(wrhse) & "'"
                    End If
                End If
            End If
        Next

        Dim dtCombo As DataTable

        ' With both warehouse-filter flags on, each checked warehouse mapped to the user adds an
        ' OR branch. A mapping whose itemGroupCode is "165" matches every item in that warehouse.
        ' Any other code matches only items of that group in that warehouse.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            If Trim(addwarehseConstring) <> "" Then
                dtCombo = New DataTable
                sqlstring = "SELECT l.whsecode, " &
                         "       l.itemGroupCode " &
                         "FROM warehousecontroll l " &
                         " Left Join warehousecontrolh h on l.code=h.code " &
                         " Where h.isActive = 1 " &
                         "  and h.username = '" & Replace(Session("usernm"), "'", "''") & "' " &
                         "  and l.whsecode in (" & addwarehseConstring & ") "

                dtCombo = dBase.GetSQLQuery(sqlstring, Session("dbName"))

                For Each rowCombo In dtCombo.Rows
                    If rowCombo("itemGroupCode") = "165" Then
                        If Trim(addStringsqlCombo) = "" Then
                            addStringsqlCombo = " (l.wrhse = '" & SqlText(rowCombo("whsecode")) & "' )"
                        Else
                            addStringsqlCombo = addStringsqlCombo & " or (l.wrhse = '" & SqlText(rowCombo("whsecode")) & "')"
                        End If
                    Else
                        If Trim(addStringsqlCombo) = "" Then
                            addStringsqlCombo = " (l.wrhse = '" & SqlText(rowCombo("whsecode")) & "' and i.itmsgrpcod = '" & SqlText(rowCombo("itemGroupCode")) & "')"
                        Else
                            addStringsqlCombo = addStringsqlCombo & " or (l.wrhse = '" & SqlText(rowCombo("whsecode")) & "' and i.itmsgrpcod = '" & SqlText(rowCombo("itemGroupCode")) & "')"
                        End If
                    End If
                Next
            End If
        End If

        ' With sales-order tagging on, only documents whose header has U_ForPicking = 'Y' are
        ' listed.
        If Session("Q_HasSOTagging") = "Y" Then
            addSOConString = addSOConString & " and  h.U_ForPicking = 'Y' "
            addARConString = addARConString & " and  h.U_ForPicking = 'Y' "

        End If
        ' Customer filter. When exactly one of From and To is filled, that code is matched
        ' exactly.
        If Trim(txtCustomerFrom.Text) <> "" And Trim(txtCustomerTo.Text) = "" Then
            addSOConString = addSOConString & " and  h.customercode = '" & Replace(txtCustomerFrom.Text, "'", "''") & "'"
            addARConString = addARConString & " and  h.customercode = '" & Replace(txtCustomerFrom.Text, "'", "''") & "'"
        ElseIf Trim(txtCustomerFrom.Text) = "" And Trim(txtCustomerTo.Text) <> "" Then
            addSOConString = addSOConString & " and  h.customercode = '" & Replace(txtCustomerTo.Text, "'", "''") & "'"
            addARConString = addARConString & " and  h.customercode = '" & Replace(txtCustomerTo.Text, "'", "''") & "'"
        Else
            Dim dtBPR As New DataTable
            Dim isIncluded As Boolean = False
            Dim concatCustomer As String = ""

            sqlstring = "Select code From Customer WHere isactive = 1 Order by Code "
            dtBPR = dBase.GetSQLQuery(sqlstring, Session("dbName"))
            For Each row In dtBPR.Rows
                If Not isIncluded Then
                    If UCase(txtCustomerFrom.Text) = UCase(row("code")) Then
                        isIncluded = True
                    End If
                End If
                If isIncluded Then
                    If Trim(concatCustomer) = "" Then
                        concatCustomer = "'" & Replace(row("code"), "'", "''") & "'"
                    Else
                        concatCustomer = concatCustomer & ",'" & Replace(row("code"), "'", "''") & "'"
                    End If
                End If

                If isIncluded Then
                    If UCase(txtCustomerTo.Text) = UCase(row("code")) Then
                        isIncluded = False
                    End If
                End If

            Next


            If Trim(concatCustomer) <> "" Then
                addSOConString = addSOConString & " and h.customercode in (" & concatCustomer & ") "
                addARConString = addARConString & " and  h.customercode in (" & concatCustomer & ") "
            End If
        End If

        ' The customer group, customer reference number and document numbers filter through the
        ' joined customer (c) and header (h) aliases. The SO number applies only to sales orders
        ' and the AR number only to reserve invoices.
        If cboCustomerGroup.SelectedValue <> "" Then
            addSOConString = addSOConString & "  and c.groupCode = '" & Replace(cboCustomerGroup.SelectedValue, "'", "''") & "' "
            addARConString = addARConString & "  and  c.groupCode = '" & Replace(cboCustomerGroup.SelectedValue, "'", "''") & "' "
        End If
        If Trim(txtSoNO.Text) <> "" Then
            addSOConString = addSOConString & "  and h.transNo = '" & Replace(txtSoNO.Text, "'", "''") & "' "
        End If
        If Trim(txtARNo.Text) <> "" Then
            addARConString = addARConString & "  and h.transNo = '" & Replace(txtARNo.Text, "'", "''") & "' "
        End If
        If Trim(txtCustomerRefNo.Text) <> "" Then
            addSOConString = addSOConString & "  and h.customerRefNo = '" & Replace(txtCustomerRefNo.Text, "'", "''") & "' "
            addARConString = addARConString & "  and h.customerRefNo = '" & Replace(txtCustomerRefNo.Text, "'", "''") & "' "
        End If

        ' The delivery dates and warehouse restrictions are added only when the sales-order source
        ' is checked. Dates are written as yyyy-MM-dd, and text that IsDate rejects is ignored.
        If chkSalesOrder.Checked Then

            If IsDate(txtDeliveryDateFrom.Text) Then
                addSOConString = addSOConString & " and h.deliverydate >= '" & Format(CDate(txtDeliveryDateFrom.Text), "yyyy-MM-dd") & "' "
            End If
            If IsDate(txtDeliveryDateTo.Text) Then
                addSOConString = addSOConString & " and h.deliverydate <= '" & Format(CDate(txtDeliveryDateTo.Text), "yyyy-MM-dd") & "' "
            End If
            If Trim(addwarehseConstring) <> "" Then
                addSOConString = addSOConString & "  and l.wrhse in (" & addwarehseConstring & ") "
            End If

            If Trim(addStringsqlCombo) <> "" Then
                addSOConString = addSOConString & " and (" & addStringsqlCombo & ")"
            End If

            ' Lists open sales-order lines for item documents that still have open quantity.
            ' orderedQty is the remaining qty minus pickedqty. availableQty is on-hand stock in
            ' this branch's warehouse divided by items per unit, for inventory items only, and 0
            ' otherwise. For example, 24 on hand at 12 per unit shows 2.00. The search text is
            ' matched as a substring of the customer name, customer code, item code or item name.
            soQry = "Select h.customercode as customercode, " &
                    "       c.customername as customerName, " &
                    "       ifnull(h.customerRefNo,'') as customerRefNo, " &
                    "       h.transNo, " &
                    "       l.solID as lineID, " &
                    "       date_format(h.transdate,'%m/%d/%Y') as transdate, " &
                    "       l.itemcd as itemcode, " &
                    "       i.itmnme as itemname, " &
                    "       l.uomcode, " &
                    "       format(ifnull(l.itemsPerUnit,1),0) as itemsperUnit, " &
                    "       format(ifnull(l.qty,0) - ifnull(l.pickedqty,0),0) as orderedQty, " &
                    "       CASE WHEN i.invntItem = '1' THEN format(ifnull(( (ifnull(w.onhand,0)) * (1/ifnull(l.itemsPerUnit,1)) ),0) ,2) ELSE 0 END as availableQty, " &
                    "      ifnull(l.wrhse, '') as wrhse, " &
                    "       'SO' as transType, " &
                    "       i.invntitem AS invType, " &
                    "       h.deliveryDate as deliveryDate " &
                    "From SalesOrderl l " &
                    "Left Join Salesorderh h on l.transNo=h.transNo " &
                    "Left Join customer C on h.customerCode=c.code " &
                    "Left Join item I on l.itemcd=i.itmcode " &
                    "Left Join itembranch w on l.wrhse=w.warehouse And l.itemcd=w.itemcode And w.brcode='" & Session("brcode") & "' " &
                    "where h.`status`='Open' and h.docType='Item' " &
                    "   and i.itemType='Items' /*and i.invntItem = '1'*/ " &
                    " and l.qty>0 and l.openqty>0  " &
                    "   and ifnull(l.pickedQty,0) <= l.openqty " &
                    "   AND (c.customerName LIKE '%" & Replace(Trim(txtSearch.Text), "'", "''") & "%' " &
                    "        OR l.itemcd LIKE '%" & Replace(Trim(txtSearch.Text), "'", "''") & "%' " &
                    "        OR i.itmnme LIKE '%" & Replace(Trim(txtSearch.Text), "'", "''") & "%' " &
                    "        OR h.customerCode LIKE '%" & Replace(Trim(txtSearch.Text), "'", "''") & "%') " &
                    "   AND format(ifnull(l.qty,0) - ifnull(l.pickedqty,0),0) > 0 " &
                    addSOConString &
                    "Order by h.deliveryDate  "

        End If


        ' Same conditions for reserve invoices, applied to the separate addARConString.
        If chkReserve.Checked Then
            If IsDate(txtDeliveryDateFrom.Text) Then
                addARConString = addARConString & " And h.deliverydate >= '" & Format(CDate(txtDeliveryDateFrom.Text), "yyyy-MM-dd") & "' "
            End If
            If IsDate(txtDeliveryDateTo.Text) Then
                addARConString = addARConString & " and h.deliverydate <= '" & Format(CDate(txtDeliveryDateTo.Text), "yyyy-MM-dd") & "' "
            End If
            If Trim(addwarehseConstring) <> "" Then
                addARConString = addARConString & "  and l.wrhse in (" & addwarehseConstring & ") "
            End If

            If Trim(addStringsqlCombo) <> "" Then
                addARConString = addARConString & " and (" & addStringsqlCombo & ")"
            End If


            ' Matches the sales-order query column for column, so the two can be combined by
            ' UNION. The invoice headers must be 'Paid' with invType 'A/R Reserve Invoice', and
            ' the transType column carries that label so btnRelease_Click knows which table to
            ' update.
            reserveQry = "Select h.customercode as customercode, " &
                        "       c.customername as customerName, " &
                        "       ifnull(h.customerRefNo,'') as customerRefNo, " &
                        "       h.transNo, " &
                        "       l.invlID as lineID, " &
                        "       date_format(h.transdate,'%m/%d/%Y') as transdate, " &
                        "       l.itemcd as itemcode, " &
                        "       i.itmnme as itemname, " &
                        "       l.uomcode, " &
                        "       format(ifnull(l.itemsPerUnit,1),0) as itemsperUnit, " &
                        "       format(ifnull(l.qty,0) - ifnull(l.pickedqty,0),0) as orderedQty, " &
                        "       CASE WHEN i.invntItem = '1' THEN format(ifnull(( (ifnull(w.onhand,0)) * (1/ifnull(l.itemsPerUnit,1)) ),0) ,2) ELSE 0 END as availableQty, " &
                        "       ifnull(l.wrhse,'') as wrhse, " &
                        "       'A/R Reserve Invoice' as transType, " &
                        "       i.invntitem AS invType, " &
                        "       h.deliveryDate as deliveryDate " &
                        "From invoicel l " &
                        "Left Join invoiceh h on l.transNo=h.transNo " &
                        "Left Join customer C on h.customerCode=c.code " &
                        "Left Join item I on l.itemcd=i.itmcode " &
                        "Left Join itembranch w on l.wrhse=w.warehouse and l.itemcd=w.itemcode and w.brcode='" & Session("brcode") & "' " &
                        "where h.`status`='Paid' and h.docType='Item' " &
                        "   and h.`invType` = 'A/R Reserve Invoice' " &
                        "   and i.itemType='Items' /*and i.invntItem = '1'*/ " &
                        "and l.qty>0 and l.openqty>0  " &
                        "   and ifnull(l.pickedQty,0) <= l.openqty " &
                        "   AND (c.customerName LIKE '%" & Replace(Trim(txtSearch.Text), "'", "''") & "%' " &
                        "        OR l.itemcd LIKE '%" & Replace(Trim(txtSearch.Text), "'", "''") & "%' " &
                        "        OR i.itmnme LIKE '%" & Replace(Trim(txtSearch.Text), "'", "''") & "%' " &
                        "        OR h.customerCode LIKE '%" & Replace(Trim(txtSearch.Text), "'", "''") & "%') " &
                        "   AND format(ifnull(l.qty,0) - ifnull(l.pickedqty,0),0) > 0 " &
                        addARConString &
                        "Order by h.deliveryDate  "
        End If


        ' When both sources are checked, the two queries are combined with UNION and sorted by
        ' deliveryDate, a column both of them select. UNION also drops duplicate rows.
        If Trim(soQry) <> "" And Trim(reserveQry) <> "" Then
            sqlstring = "(" & soQry & ") Union (" & reserveQry & ") Order by deliveryDate "
        ElseIf Trim(soQry) = "" And Trim(reserveQry) <> "" Then
            sqlstring = reserveQry
        ElseIf Trim(soQry) <> "" And Trim(reserveQry) = "" Then
            sqlstring = soQry
        End If

        dt = dBase.GetSQLQuery(sqlstring, Session("dbName"))

        gvSO.DataSource = dt
        gvSO.DataBind()

        ' The results replace the filters on screen. btnReturn_Click and btnDone_Click switch the
        ' panels back.
        tblFilter.Style("display") = "none"
        tblResult.Style("display") = "table-row"

    End Sub

    ''' <summary>
    ''' Resets the text filters and selects the customer group prompt item. The source checkboxes,
    ''' search text and warehouse checks are left as they are.
    ''' </summary>
    Public Sub ClearFields()
        txtDeliveryDateFrom.Text = ""
        txtDeliveryDateTo.Text = ""
        txtCustomerFrom.Text = ""
        txtCustomerTo.Text = ""

        cboCustomerGroup.SelectedIndex = 0
        txtSoNO.Text = ""
        txtARNo.Text = ""
        txtCustomerRefNo.Text = ""

    End Sub


    ''' <summary>
    ''' Enables or disables the main filter inputs together. The customer range boxes and source
    ''' checkboxes are not changed here.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtDeliveryDateFrom.Enabled = mEnable
        txtDeliveryDateTo.Enabled = mEnable
        cboCustomerGroup.Enabled = mEnable
        txtSoNO.Enabled = mEnable
        txtARNo.Enabled = mEnable
        txtCustomerRefNo.Enabled = mEnable

    End Sub

    ''' <summary>
    ''' Builds the next purchase-order number for the session branch. It takes the highest value of
    ''' the last six characters of existing numbers and adds one, left-padded to six digits. For
    ''' example, a maximum of 41 gives "PO-" &amp; brcode &amp; "-000042", and a branch with no
    ''' orders starts at 000001.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim sqlstring As String = ""
        Dim lastno As Long = 0
        Dim dBase As New BasePage

        sqlstring = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM purchaseorderh where brcode='" & Session("brcode") & "'"
        dt = dBase.GetSQLQuery(sqlstring, Session("dbName"))

        For Each dr In dt.Rows
            lastno = dr("MaxTrans")
            Exit For
        Next

        Return "PO-" & Session("brcode") & "-" & ((lastno + 1).ToString).PadLeft(6, "0"c)

    End Function

    ''' <summary>
    ''' Converts any value to text and escapes it with MySqlHelper.EscapeString for use inside
    ''' quoted SQL literals.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' Calls the client AlertMessage function with the heading and message inside single-quoted
        ' strings. Callers therefore remove apostrophes from the text they pass.
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(System.Web.UI.Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub

    ''' <summary>
    ''' Searches customers by a name substring, binds gvCustomerList and runs the client
    ''' ShowSearchCustomer script to open the picker for the From field.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(sender As Object, e As EventArgs) Handles btnSearchCustomer.Click
        Dim dt As New DataTable
        Dim dBase As New BasePage
        Dim sqlstring As String = ""

        sqlstring = "select customerName as customerName, " &
                    "       code, " &
                    "       ifnull(paymentTerms,'') as paymentTerms, " &
                    "       ifnull(currencyCode,'PHP') as currencyCode " &
                    "From customer  " &
                    "where customername like '%" & Replace(Trim(txtSearchCustomer.Text), "'", "''") & "%' Order by code "
        dt = dBase.GetSQLQuery(sqlstring, Session("dbName"))

        gvCustomerList.DataSource = dt
        gvCustomerList.DataBind()
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(System.Web.UI.Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Copies the chosen customer code from cell 0 into the From box, decoding the grid's HTML
    ''' encoding, then closes the picker.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim custcode As String = gvCustomerList.SelectedRow.Cells(0).Text
        Dim custname As String = gvCustomerList.SelectedRow.Cells(1).Text
        txtCustomerFrom.Text = HtmlDecode(custcode)
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(System.Web.UI.Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Same search as btnSearchCustomer_Click, but fills gvCustomerListTo and opens the picker for
    ''' the To field.
    ''' </summary>
    Protected Sub btnSearchCustomerTo_Click(sender As Object, e As EventArgs) Handles btnSearchCustomerTo.Click
        Dim dt As New DataTable
        Dim dBase As New BasePage
        Dim sqlstring As String = ""

        sqlstring = "select customerName as customerName, " &
                    "       code, " &
                    "       ifnull(paymentTerms,'') as paymentTerms, " &
                    "       ifnull(currencyCode,'PHP') as currencyCode " &
                    "From customer  " &
                    "where customername like '%" & Replace(Trim(txtSearchCustomerTo.Text), "'", "''") & "%' Order by code "
        dt = dBase.GetSQLQuery(sqlstring, Session("dbName"))

        gvCustomerListTo.DataSource = dt
        gvCustomerListTo.DataBind()
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(System.Web.UI.Page), "Popup", "ShowSearchCustomerTo();", True)
    End Sub

    ''' <summary>
    ''' Copies the chosen customer code into the To box and closes the To picker.
    ''' </summary>
    Protected Sub OnSelectedCustomerToIndexChanged(sender As Object, e As EventArgs) Handles gvCustomerListTo.SelectedIndexChanged
        Dim custcode As String = gvCustomerListTo.SelectedRow.Cells(0).Text
        Dim custname As String = gvCustomerListTo.SelectedRow.Cells(1).Text
        txtCustomerTo.Text = HtmlDecode(custcode)
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Page, GetType(System.Web.UI.Page), "Pop", "HideSearchCustomerTo();", True)
    End Sub

    ''' <summary>
    ''' Starts a search only when at least one source type (sales orders or reserve invoices) and at
    ''' least one warehouse are checked. Without a source type PopulateItems would have no query to
    ''' run.
    ''' </summary>
    Protected Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If Not chkSalesOrder.Checked And Not chkReserve.Checked Then
            ShowPopupMessage("Please select a source document.", "No Source Document")
            Exit Sub
        End If

        Dim getWrhouse As String = ""

        ' The comma-joined names only serve the emptiness check below. PopulateItems builds its
        ' own quoted list.
        For Each row As GridViewRow In gvList.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim wrhse As String = row.Cells(1).Text
                Dim chkWrhse As CheckBox = TryCast(row.Cells(0).FindControl("chkWrhse"), CheckBox)
                If chkWrhse.Checked Then
                    If Trim(getWrhouse) = "" Then
                        getWrhouse = wrhse
                    Else
                        getWrhouse = getWrhouse & "," & wrhse
                    End If
                End If
            End If
        Next

        If Trim(getWrhouse) = "" Then
            ShowPopupMessage("Please select a warehouse.", "No warehouse selected")
            Exit Sub
        End If

        PopulateItems()

    End Sub

    ''' <summary>
    ''' Re-runs the search from the result panel with the current filters. This skips the source and
    ''' warehouse checks that btnOK_Click makes.
    ''' </summary>
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        PopulateItems()

    End Sub
End Class
