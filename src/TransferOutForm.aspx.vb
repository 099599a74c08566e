Imports System.Data
Imports QCore
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports MySql.Data.MySqlClient

''' <summary>
''' Runs the transfer-out page: the user picks a source and destination warehouse, collects draft
''' lines in troutln (empty transno, keyed to branch and user), assigns serial or batch quantities
''' in serialtrans for managed items, and posts the document in one MySQL transaction. Init checks
''' access and adds the Add New button. Page_Load then calls LoadData, which either starts a new
''' draft or reloads a posted document named by Session("transNo"), and PopulateItems rebinds the
''' line grid. Posting moves stock from the source warehouse into the active clearing warehouse and
''' writes movement rows at item and serial level. Header inputs are parked in session by
''' SaveSession before each self-redirect and restored by GetSession when the draft is reloaded, so
''' edits survive adding or deleting lines.
''' </summary>
Public Class TransferOutForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Access level for the current request, set by CheckUserAccess during Init and read by
    ''' Page_Load to decide whether the loaded document is switched to view-only mode.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    Dim QUserAccess As New QCore.QAccess.UserAccess
    ''' <summary>
    ''' Formats a quantity with the format string held in Session("Q_FormatQty"). Non-numeric text
    ''' gives an empty string rather than an exception, so a blank or text value displays as blank.
    ''' </summary>
    Public Function DisplayQty(iValue As String) As String
        Dim RetVal As String = ""
        If IsNumeric(iValue) Then
            RetVal = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        DisplayQty = RetVal
    End Function

    ''' <summary>
    ''' Same pattern as DisplayQty, but it takes a Double and uses Session("Q_FormatPrice") as the
    ''' format string.
    ''' </summary>
    Public Function DisplayPrice(iValue As Double) As String
        Dim RetVal As String = ""
        If IsNumeric(iValue) Then
            RetVal = String.Format(Session("Q_FormatPrice"), iValue)
        End If

        DisplayPrice = RetVal
    End Function

    ''' <summary>
    ''' Same pattern as DisplayPrice, using Session("Q_FormatPercent") as the format string.
    ''' </summary>
    Public Function DisplayPercent(iValue As Double) As String
        Dim RetVal As String = ""
        If IsNumeric(iValue) Then
            RetVal = String.Format(Session("Q_FormatPercent"), iValue)
        End If

        DisplayPercent = RetVal
    End Function

    ''' <summary>
    ''' Turns any value into text and escapes it with MySqlHelper.EscapeString so it can sit inside
    ''' a single-quoted SQL literal. Convert.ToString maps Nothing to an empty string, so a missing
    ''' session value becomes '' in the SQL, which is how draft rows (empty transno) are matched.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Runs before Page_Load: it fills the master-page header, then checks module access. The check
    ''' belongs here because CreateButtons adds a control in code, and a dynamically added button
    ''' must exist early in the page life cycle on every request, postbacks included, for its Click
    ''' event to be raised.
    ''' </summary>
    Private Sub TransferOutForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Transfer Out Details")
        CheckUserAccess(QAccess.UserAccess.QObjModules.InventoryTransferOut)
    End Sub

    ''' <summary>
    ''' Looks up the user's access level for the given module in the session's database. NoAccess
    ''' sends the user to the access-denied page. Any other level adds the Add New button, so the
    ''' button is recreated on every request and the other methods only toggle its visibility.
    ''' </summary>
    Sub CheckUserAccess(mModule As QCore.QAccess.UserAccess.QObjModules)
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
            Exit Sub
        Else
            CreateButtons()
        End If
    End Sub

    ''' <summary>
    ''' Puts the page into read-only mode for view-only users: grid editing, header fields, posting
    ''' and cancel are all switched off, the Add New button is hidden and both list buttons are
    ''' disabled. Printing stays available only for the four listed statuses, so a document in "New"
    ''' status cannot be printed.
    ''' </summary>
    Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnCancel.Visible = False
        ' Of the status texts this page sets, only "Posted" is in this list; "New" leaves the
        ' print button disabled.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        ' The Add New button exists only in code, so it is looked up by its ID; the Nothing check
        ' covers a request in which CreateButtons did not add it.
        Dim myButton As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(myButton) Then
            myButton.Visible = False
        End If
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
    End Sub

    ''' <summary>
    ''' Every request marks the session's current transaction type as transfer-out. The warehouse
    ''' lists and the document are loaded only on the first GET; postbacks rely on view state for
    ''' control values.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Session("transType") = "TO"
        If Not IsPostBack Then
            ' Warehouses must be filled before LoadData, because LoadData and PopulateItems assign
            ' SelectedValue on these lists, and a value that is not in the list is rejected by the
            ' list control.
            PopulateWarehouse()
            LoadData()
            ' View-only users still see the loaded document. DisableButtons runs after LoadData so
            ' that it overrides the buttons LoadData has just enabled.
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.ViewOnly Then
                DisableButtons()
            End If
        End If

        ' When both warehouses are chosen and barcode entry is enabled, focus goes to the barcode
        ' box, so scanner input after each reload goes to btnAddItemBySerial_Click's field.
        If cboFromWarehouse.SelectedValue <> "" And cboToWarehouse.SelectedValue <> "" And txtItemSerialNo.Enabled = True Then
            txtItemSerialNo.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Builds the Add New button at runtime and wires it to btnAddNew_Click. Its ID "btnAddNew" is
    ''' the key that DisableButtons, LoadData, btnPost_Click and btnAddNew_Click use with
    ''' FindControl to show or hide it.
    ''' </summary>
    Sub CreateButtons()
        Dim ButtonToAdd As New Button()
        ButtonToAdd.ID = "btnAddNew"
        ButtonToAdd.Text = "Add New"
        AddHandler ButtonToAdd.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(ButtonToAdd)
    End Sub

    ''' <summary>
    ''' Fills both warehouse drop-downs with active, non-clearing warehouses sorted by name, each
    ''' list starting with a blank item meaning "not chosen". The destination list is never
    ''' filtered. The source list is limited to warehouses assigned to the user through active
    ''' warehouse-control headers, and only when both the company flag and the user flag are "Y".
    ''' </summary>
    Sub PopulateWarehouse()
        Dim AppBase As New BasePage
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim dt_from As New DataTable
        Dim sSQL_from As String = ""
        ' sSQL_from first holds only the optional IN filter and is later wrapped into the full
        ' source query; when filtering is off it stays empty and both lists contain the same
        ' warehouses.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            sSQL_from = "   and warehousecode in (SELECT l.whsecode " & _
                    "                       FROM warehousecontroll l " & _
                    "                       Left Join warehousecontrolh h on l.code=h.code " & _
                    "                       Where h.isActive = 1 " & _
                    "                        and h.username = '" & Replace(Session("usernm"), "'", "''") & "') "
        End If

        sSQL = "select warehouseCode,warehouseName from Warehouse where isactive=1 AND clearingWhse = 'N' Order by warehouseName ASC"
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        cboToWarehouse.Items.Clear()
        ' The blank first entry lets ValidateFields detect an unchosen warehouse through an empty
        ' SelectedValue.
        cboToWarehouse.Items.Add(New ListItem("", ""))
        For Each row In dt.Rows
            cboToWarehouse.Items.Add(New ListItem(row("warehouseName"), row("warehouseCode")))
        Next

        ' The filter is spliced between the fixed conditions and ORDER BY, so it has to start with
        ' "and" and end with a space, as built above.
        sSQL_from = "select warehouseCode,warehouseName from Warehouse where isactive=1 AND clearingWhse = 'N' " & sSQL_from & "Order by warehouseName ASC"
        dt_from = AppBase.GetSQLQuery(sSQL_from, Session("dbName"))
        cboFromWarehouse.Items.Clear()
        cboFromWarehouse.Items.Add(New ListItem("", ""))
        For Each row In dt_from.Rows
            cboFromWarehouse.Items.Add(New ListItem(row("warehouseName"), row("warehouseCode")))
        Next

        ' Index 0 is the blank entry. LoadData may then replace the source selection with the
        ' user's default warehouse.
        cboFromWarehouse.SelectedIndex = 0
        cboToWarehouse.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Removes the user's unsaved draft lines and serial picks before going back to the list, so
    ''' they do not reappear on the next new document.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        RemoveUnsavedLines()
        Response.Redirect("TransferOutListForm.aspx")
    End Sub

    ''' <summary>
    ''' Deletes draft troutln rows (empty transno) for this branch and user, then transfer-out
    ''' serialtrans rows with empty transno added by this user. No filter identifies a single
    ''' document, so every draft row of that user and branch is removed; the serialtrans delete is
    ''' keyed by user only, not by branch.
    ''' </summary>
    Sub RemoveUnsavedLines()
        Dim sSQL As String = ""
        Dim AppBase As New BasePage
        sSQL = "Delete from troutln " & _
               "Where transNo='' " & _
               "       and brCode = '" & Session("brcode") & "'" & _
               "       and usercd = '" & Session("usercd") & "'"
        AppBase.RunSQL(sSQL, Session("dbName"))
        sSQL = "Delete From serialtrans " & _
               "Where fromModule='TO' " & _
               "     and transno='' " & _
               "     and addedByUser = '" & Session("usercd") & "' "
        AppBase.RunSQL(sSQL, Session("dbName"))
    End Sub

    ''' <summary>
    ''' Sends the user to the login page when no user code is in session, then copies user name,
    ''' branch name, department and the given title into labels on the master page. The same Label
    ''' variable is reassigned for each FindControl lookup.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblMod As New Label
        lblMod = Page.Master.FindControl("lblName")
        lblMod.Text = Session("usernm")
        lblMod = Page.Master.FindControl("lblBranch")
        lblMod.Text = Session("brnme")
        lblMod = Page.Master.FindControl("lblDepartment")
        lblMod.Text = Session("departmentName")
        lblMod = Page.Master.FindControl("lblModule")
        lblMod.Text = mTitle
    End Sub

    ''' <summary>
    ''' Picks one of two modes from Session("transNo"): empty means a new draft, anything else means
    ''' an existing document that is shown read-only. Both modes end with PopulateItems, which binds
    ''' the line grid from troutln.
    ''' </summary>
    Sub LoadData()
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            ' The user's default source warehouse preselects the From list; it has to be one of
            ' the codes PopulateWarehouse put into the list.
            If Trim(Session("U_defaultWarehouse")) <> "" Then
                cboFromWarehouse.SelectedValue = Session("U_defaultWarehouse")
            End If
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            ' The number shown is provisional. btnPost_Click checks it again at posting time and
            ' generates a new one if trout already holds it.
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            ' GetSession runs after the defaults above, so header values saved before a
            ' self-redirect (adding or deleting a line) replace the dates and warehouses just set.
            ' It only does so when the saved transaction date parses as a date.
            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = True
            ' The status has just been set to "New", so this test takes the else branch and
            ' printing is disabled for a draft.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            Dim myButton As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(myButton) Then
                myButton.Visible = False
            End If
            ' A draft opens with quantity editing active, so Apply Changes is enabled and Edit
            ' List is not; the two buttons are always toggled as a pair.
            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
        Else
            ' A posted document cannot be edited: header fields, number and date are locked,
            ' InitializeSession blanks any saved draft header values, and ViewData reloads the
            ' header from trout.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            ' Any non-empty Session("transNo") is shown as posted, because this page only ever
            ' writes trout rows with status 'Posted'.
            lblStatus.Text = "Posted"
            InitializeSession()
            ViewData()
            ' GetPrintLayout builds its links from Session("transNo"), which is already set in
            ' this branch.
            GetPrintLayout()
            btnPost.Visible = False
            btnCancel.Visible = False
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If
            Dim myButton As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(myButton) Then
                ' Add New is shown only on a posted document, letting the user start the next
                ' document from here.
                myButton.Visible = True
            End If
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If
        ' Runs in both modes so the grid, total and warehouse locking always reflect the current
        ' session number.
        PopulateItems()
    End Sub

    ''' <summary>
    ''' Binds gvList to the document's lines, each with on-hand stock in its source warehouse and,
    ''' for serial- or batch-managed items, the quantity already assigned in serialtrans. It then
    ''' totals the quantities, highlights managed lines whose assigned quantity differs from the
    ''' line quantity, locks the warehouse pickers when any line exists and sets the editable
    ''' columns and add button.
    ''' </summary>
    Sub PopulateItems()
        Dim dt As New DataTable
        Dim AppBase As New BasePage
        Dim sSQL As String = ""

        ' Draft lines are found by empty transno and lnstatus plus branch and user; posted lines
        ' by transno alone. In the draft query the serial subquery sums active transfer-out
        ' serialtrans rows for the line ID without any transno filter, while the posted query also
        ' requires the document number.
        If Session("transNo") = "" Then
            sSQL = "select p.itemcd, " & _
                    "       p.itemnm, " & _
                    "       p.qty,  " & _
                    "       p.troutln as lineID,  " & _
                    "       ifnull(b.onhand,0) as availableQty,  " & _
                    "      ifnull(p.uomCode,'') as uomCode,  " & _
                    "       ifnull(p.fromwarehouse,'') as fromwarehouse,  " & _
                    "       ifnull(p.wrhse,'') as wrhse,  " & _
                    "       i.manageItemBy, " & _
                    "       (Case i.manageItemBy " & _
                    "           When 'None' then 0 " & _
                    "           Else Ifnull(( " & _
                    "                       Select sum(qty)  " & _
                    "                       From serialtrans  " & _
                    "                       where lid = p.troutln " & _
                    "                               and isActive = '1' " & _
                    "                               and fromModule = 'TO' " & _
                    "                      ),0) " & _
                    "       End) as noOfSerial " & _
                    "From troutln p " & _
                    "Left Join Item I on p.itemcd = I.itmcode " & _
                    "Left Outer Join itembranch b on i.itmcode=b.itemcode and b.brcode = p.brcode and b.warehouse = p.fromwarehouse " & _
                    "where p.transno='' " & _
                    "       and p.lnstatus='' " & _
                    "       and p.brcode='" & Session("brcode") & "'" & _
                    "       and p.usercd='" & Session("usercd") & "' " & _
                    "Order by p.dtAdded desc "
        Else
            sSQL = "select p.itemcd, " & _
                    "       p.itemnm, " & _
                    "       p.qty,  " & _
                    "       p.troutln as lineID,  " & _
                    "       ifnull(b.onhand,0) as availableQty,  " & _
                    "      ifnull(p.uomCode,'') as uomCode,  " & _
                    "       ifnull(p.fromwarehouse,'') as fromwarehouse,  " & _
                    "       ifnull(p.wrhse,'') as wrhse,  " & _
                    "       i.manageItemBy, " & _
                    "       (Case i.manageItemBy " & _
                    "           When 'None' then 0 " & _
                    "           Else Ifnull(( " & _
                    "                       Select sum(qty)  " & _
                    "                       From serialtrans  " & _
                    "                       where lid = p.troutln " & _
                    "                               and isActive = '1' " & _
                    "                               and fromModule = 'TO' " & _
                    "                               and transNo = '" & SqlText(Trim(Session("transNo"))) & "'" & _
                    "                      ),0) " & _
                    "       End) as noOfSerial " & _
                    "From troutln p " & _
                    "Left Join Item I on p.itemcd = I.itmcode " & _
                    "Left Outer Join itembranch b on i.itmcode=b.itemcode and b.brcode = p.brcode and b.warehouse = p.fromwarehouse " & _
                    "where p.transno='" & SqlText(Session("transNo")) & "' " & _
                    "Order by p.dtAdded desc "
        End If

        ' The loop below colours gvList.Rows by the same index it walks dt.Rows with, so the grid
        ' must hold exactly one row per data row in the same order.
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()

        Dim mTotal As Double = 0.0
        Dim mRowCount As Integer = 0
        For Each row In dt.Rows
            mTotal += CDbl(row("qty"))
            ' Each row overwrites the warehouse selections, so after the loop the pickers show the
            ' warehouses of the last row, which is the oldest line because of the dtAdded
            ' descending order. AddItem stores the header's selected warehouses on every line.
            cboFromWarehouse.SelectedValue = row("fromwarehouse")
            cboToWarehouse.SelectedValue = row("wrhse")
            ' Unmanaged items keep the default colour. For managed items, a line qty of 5 with 3
            ' assigned turns light yellow, and 5 with 5 assigned turns white.
            If UCase(row("manageItemBy")) = "NONE" Then
            Else
                If CDbl(row("qty")) = CDbl(row("noOfSerial")) Then
                    gvList.Rows(mRowCount).BackColor = Drawing.Color.White
                Else
                    gvList.Rows(mRowCount).BackColor = Drawing.Color.LightYellow
                End If
            End If
            mRowCount += 1
        Next
        ' Six decimals are shown, e.g. lines of 2 and 1.5 give 3.500000. btnPost_Click reads this
        ' label back with CDbl as the document's total quantity.
        lblTotalQty.Text = FormatNumber(mTotal, 6)

        ' Once a line exists the warehouses cannot change, because each line already stores the
        ' warehouses that were selected when it was added.
        If dt.Rows.Count > 0 Then
            cboFromWarehouse.Enabled = False
            cboToWarehouse.Enabled = False
        End If

        ' Drafts show action column 5 and the add button and allow quantity edits; posted
        ' documents hide them. EnableDisableGvList sets column 5 again to the same value, and
        ' column 6 stays hidden in both cases.
        If Session("transNo") = "" Then
            gvList.Columns(5).Visible = True
            gvList.Columns(6).Visible = False
            btnAddItem.Visible = True
            EnableDisableGvList(True)
        Else
            gvList.Columns(5).Visible = False
            gvList.Columns(6).Visible = False
            btnAddItem.Visible = False
            EnableDisableGvList(False)
        End If
    End Sub

    ''' <summary>
    ''' Reads the trout header whose number is in txtTransNo and copies it into the form, using only
    ''' the first matching row. documentDate is the only column checked for NULL; when it is NULL
    ''' the text box keeps its previous value.
    ''' </summary>
    Sub ViewData()
        Dim AppBase As New BasePage
        Dim dt As New DataTable
        Dim sSQL As String = ""
        sSQL = "select " & _
                "   transno, " & _
                "   brcode, " & _
                "   status, " & _
                "   transDate, " & _
                "   tobrncd, " & _
                "   tobrnnm, " & _
                "   remarks, " & _
                "   ttlqty, " & _
                "   nobox, " & _
                "   documentDate, " & _
                "   ifnull(fromwarehouse,'') as fromwarehouse, " & _
                "   ifnull(towarehouse,'') as towarehouse, " & _
                "   prfNo " & _
                "From trout Where transno='" & SqlText(Trim(txtTransNo.Text)) & "'"
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        For Each row In dt.Rows
            ' The stored warehouse codes must still be present in the drop-downs, which hold only
            ' active non-clearing warehouses.
            cboFromWarehouse.SelectedValue = row("fromwarehouse")
            cboToWarehouse.SelectedValue = row("towarehouse")
            txtTransDate.Text = Format(CDate(row("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = row("remarks")
            txtNoofBox.Text = row("nobox")
            txtPrfNo.Text = row("prfNo")
            If Not IsDBNull(row("documentDate")) Then
                txtDocumentDate.Text = Format(CDate(row("documentDate")), "MM/dd/yyyy")
            End If
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets header inputs to blanks, with the total and box count set to "0". It does not touch
    ''' the grid or the session copies. The warehouse lists must already be filled, since index 0 is
    ''' the blank item.
    ''' </summary>
    Sub ClearFields()
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        cboFromWarehouse.SelectedIndex = 0
        cboToWarehouse.SelectedIndex = 0
        txtDocumentDate.Text = ""
        txtRemarks.Text = ""
        lblTotalQty.Text = "0"
        txtNoofBox.Text = "0"
        lblStatus.Text = ""
        txtPrfNo.Text = ""
        txtItemSerialNo.Text = ""
    End Sub

    ''' <summary>
    ''' Toggles every editable header field together; the transaction number box is locked
    ''' separately by the callers that show a posted document.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        cboFromWarehouse.Enabled = mEnable
        cboToWarehouse.Enabled = mEnable
        txtDocumentDate.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        txtNoofBox.Enabled = mEnable
        txtPrfNo.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Posts the draft. It requires an active clearing warehouse and valid fields, makes sure the
    ''' document number is unused, and then, in one ReadCommitted transaction, writes the trout
    ''' header, stamps the draft lines and serial picks with the number, and moves each line's stock
    ''' from the source warehouse into the clearing warehouse. Movement rows are written at item
    ''' level and, for managed items, at serial level together with OSRI balances. Any exception
    ''' rolls back every statement and shows its message.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim AppBase As New BasePage
        ' The clearing warehouse, not the chosen destination, receives the stock in this method;
        ' the destination is only stored on the header and the lines.
        Dim mIntransit As String = GetIntransitWarehouse()
        If Trim(mIntransit) = "" Then
            ShowPopupMessage("Please assign a clearing warehouse first before you can process this document.", "Clearing wrehouse required!")
            Exit Sub
        End If

        If ValidateFields() = False Then
            Exit Sub
        End If

        Dim sSQL As String = ""
        Dim dt As New DataTable
        Dim isExists As Boolean = True
        ' Repeats until the number is free: if trout already has it, a new one is generated from
        ' the current maximum and checked again. The insert runs in the else branch, and setting
        ' isExists to False there ends the loop after a single posting attempt, whether it commits
        ' or rolls back.
        While isExists = True
            sSQL = "Select * From trOut where transNo = '" & SqlText(Trim(txtTransNo.Text)) & "'"
            dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                isExists = True
                txtTransNo.Text = GenerateNewTransNo()
            Else
                isExists = False
                Dim conn As New MySqlConnection
                Dim command As New MySqlCommand
                Dim adp As New MySqlDataAdapter
                Dim ds As New DataSet
                conn = AppBase.GetConnection(Session("dbName"))
                conn.Open()
                ' Every statement below shares this connection and transaction through the one
                ' command object. Adapters built from that command also run inside the
                ' transaction, so later reads see the rows written earlier in it.
                Dim transaction As MySqlTransaction = conn.BeginTransaction(IsolationLevel.ReadCommitted)
                With command
                    .Connection = conn
                    .Transaction = transaction
                End With

                Try
                    ' Status is fixed to 'Posted', and both the branch and to-branch columns get
                    ' the current branch. Dates typed as MM/dd/yyyy are parsed by CDate under the
                    ' server culture and stored as yyyy-MM-dd. The total comes from lblTotalQty,
                    ' so it reflects the grid as last bound rather than a fresh sum.
                    sSQL = "Insert Into trOut ( " & _
                            " transno, " & _
                            " brcode, " & _
                            " status, " & _
                            " transDate, " & _
                            " documentDate, " & _
                            " tobrncd, " & _
                            " tobrnnm, " & _
                            " fromwarehouse, " & _
                            " towarehouse, " & _
                            " remarks, " & _
                            " ttlqty, " & _
                            " nobox, " & _
                            " prfNo " & _
                            " ) Values ( " & _
                            " '" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                            " '" & Session("brcode") & "', " & _
                            " 'Posted', " & _
                            " '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "', " & _
                            " '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', " & _
                            " '" & Session("brcode") & "', " & _
                            " '" & Session("brnme") & "', " & _
                            " '" & SqlText(cboFromWarehouse.SelectedValue) & "', " & _
                            " '" & SqlText(cboToWarehouse.SelectedValue) & "', " & _
                            " '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', " & _
                            " '" & CDbl(lblTotalQty.Text) & "', " & _
                            " '" & CDbl(txtNoofBox.Text) & "', " & _
                            " '" & MySqlHelper.EscapeString(Trim(txtPrfNo.Text)) & "' " & _
                            " ) "
                    command.CommandText = sSQL
                    command.CommandType = CommandType.Text
                    command.ExecuteNonQuery()

                    ' Draft lines of this branch and user receive the number and 'Posted' status.
                    ' This has to come before the line query below, which selects lines by
                    ' transno.
                    sSQL = "Update troutln set " & _
                            "   transno='" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                            "   lnstatus='Posted' " & _
                            "where transno='' " & _
                            "       and lnstatus='' " & _
                            "       and brcode='" & Session("brcode") & "'" & _
                            "       and usercd='" & Session("usercd") & "'"
                    command.CommandText = sSQL
                    command.CommandType = CommandType.Text
                    command.ExecuteNonQuery()

                    ' Serial picks are matched by user, not by branch. After this update they
                    ' carry the document number that the per-serial query further down filters on.
                    sSQL = "Update serialtrans set " & _
                            "   transno='" & SqlText(Trim(txtTransNo.Text)) & "' " & _
                            "where transno='' " & _
                            "       and fromModule = 'TO' " & _
                            "       and isActive = '1' " & _
                            "       and addedByUser='" & Session("usercd") & "'"
                    command.CommandText = sSQL
                    command.CommandType = CommandType.Text
                    command.ExecuteNonQuery()

                    ' Branch code kept for the clearing-warehouse statements, where it is
                    ' quote-doubled before use.
                    Dim mBranch As String = Session("brcode")

                    Dim dtLn As New DataTable
                    Dim mOnHand As Double = 0.0
                    ' Reads each posted line with its item name, management mode (NONE when no
                    ' item row matches) and on-hand in the source warehouse; a line without an
                    ' itembranch row there gets on-hand 0.
                    sSQL = " Select ifnull(o.stat,0) as stat, " & _
                            "        t.troutln, " & _
                            "        ifnull(i.itmnme,'') as itemname, " & _
                            "        ifnull(i.ManageItemBy,'NONE') as ManageItemBy, " & _
                            "        ifnull(o.onhand,0) as onhand, " & _
                            "        t.qty, " & _
                            "        t.itemcd as itemcode  " & _
                            " From troutln t  " & _
                            " Left Join itembranch o on t.itemcd=o.itemcode and o.brcode='" & Session("brcode") & "' and o.warehouse='" & SqlText(cboFromWarehouse.SelectedValue) & "' " & _
                            " Left outer Join Item i on t.itemcd=i.itmcode  " & _
                            " where t.transno='" & SqlText(Trim(txtTransNo.Text)) & "' " & _
                            "       and t.brcode='" & Session("brcode") & "'"
                    command.CommandText = sSQL
                    ' The timeout of 360 seconds stays on the shared command for every later
                    ' statement, since the same object is reused throughout.
                    command.CommandTimeout = 360
                    adp = New MySqlDataAdapter(command)
                    adp.Fill(ds)
                    dtLn = ds.Tables(0)
                    For Each row In dtLn.Rows
                        ' mOnHand comes from the line query run before the loop, e.g. on-hand 10
                        ' and a line of 3 record begin 10 and end 7 in the movement row.
                        mOnHand = row("onhand")
                        ' Outgoing movement for the source warehouse: InQty 0, OutQty the line
                        ' quantity, unit price 0, a fixed currency code and an empty serial
                        ' number.
                        sSQL = "Insert Into InventoryMovement ( " & _
                               "   itemcode, " & _
                               "   itemname, " & _
                               "   fromModule, " & _
                               "   transno, " & _
                               "   lineID, " & _
                               "   InQty, " & _
                               "   OutQty, " & _
                               "   unitPrice, " & _
                               "   CurrencyCode, " & _
                               "   serialNo, " & _
                               "   warehouseCode, " & _
                               "   dtAdded, " & _
                               "   addedByUser, " & _
                               "   beginQty, " & _
                               "   endQty " & _
                               "   ) Values ( " & _
                               "   '" & Replace(Trim(row("itemcode")), "'", "''") & "', " & _
                               "   '" & Replace(Trim(row("itemname")), "'", "''") & "', " & _
                               "   'TO', " & _
                               "   '" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                               "   '" & row("troutln") & "', " & _
                               "   '0', " & _
                               "   '" & row("qty") & "', " & _
                               "   '0', " & _
                               "   'PHP', " & _
                               "   '', " & _
                               "   '" & SqlText(Trim(cboFromWarehouse.SelectedValue)) & "', " & _
                               "   now(), " & _
                               "   '" & Session("usercd") & "', " & _
                               "   '" & mOnHand & "', " & _
                               "   '" & mOnHand - row("qty") & "' " & _
                               "  )     "
                        command.CommandText = sSQL
                        command.CommandType = CommandType.Text
                        command.ExecuteNonQuery()

                        ' Deducts the line quantity from the source balance. The comparison
                        ' against on-hand happens earlier in btnApplyChanges_Click, at the time
                        ' the quantity was entered.
                        sSQL = "Update itemBranch Set " & _
                               "    onHand = (onhand - " & row("qty") & ") " & _
                               "where itemCode = '" & Replace(row("itemcode"), "'", "''") & "' " & _
                               "   and brcode = '" & Session("brcode") & "'" & _
                               "   and warehouse = '" & SqlText(cboFromWarehouse.SelectedValue) & "'"
                        command.CommandText = sSQL
                        command.CommandType = CommandType.Text
                        command.ExecuteNonQuery()

                        Dim dt_onhand As New DataTable
                        Dim ds_onhand As New DataSet
                        ' Looks up the item's balance in the clearing warehouse to decide between
                        ' creating and updating its itembranch row.
                        sSQL = " Select itemcode, " & _
                                "          ifnull(onhand,0) as onhand " & _
                                " From itembranch t " & _
                                " where itemcode='" & Replace(row("itemcode"), "'", "''") & "' " & _
                                "        and brcode='" & Replace(mBranch, "'", "''") & "'" & _
                                "       and warehouse = '" & mIntransit & "'"
                        command.CommandText = sSQL
                        command.CommandTimeout = 360
                        adp = New MySqlDataAdapter(command)
                        adp.Fill(ds_onhand)
                        dt_onhand = ds_onhand.Tables(0)
                        ' No row yet: a clearing-warehouse row is created with on-hand equal to
                        ' the line quantity and stat 1, and mOnHand is 0 so the movement below
                        ' records 0 to the quantity.
                        If dt_onhand.Rows.Count = 0 Then
                            mOnHand = 0
                            sSQL = "Insert into itemBranch ( " & _
                                   " itemcode, " & _
                                   " brcode, " & _
                                   " warehouse, " & _
                                   " onHand, " & _
                                   " isComitted, " & _
                                   " onOrder, " & _
                                   " stat " & _
                                   " ) Values ( " & _
                                   " '" & Replace(Trim(row("itemcode")), "'", "''") & "', " & _
                                   " '" & Replace(mBranch, "'", "''") & "', " & _
                                   " '" & Replace(mIntransit, "'", "''") & "', " & _
                                   " '" & CDbl(row("qty")) & "', " & _
                                   " '0', " & _
                                   " '0', " & _
                                   " '1' " & _
                                   " ) "
                            command.CommandText = sSQL
                            command.CommandType = CommandType.Text
                            command.ExecuteNonQuery()
                        Else
                            ' Item(1) is the onhand column; e.g. 4 on hand and a line of 3 record
                            ' begin 4 and end 7 in the incoming movement.
                            mOnHand = dt_onhand.Rows(0).Item(1)
                            sSQL = "Update itemBranch Set " & _
                                   "    onHand = (onhand + " & row("qty") & ") " & _
                                   "where itemCode = '" & Replace(row("itemcode"), "'", "''") & "' " & _
                                   "   and brcode = '" & Replace(mBranch, "'", "''") & "'" & _
                                   "   and warehouse = '" & Replace(mIntransit, "'", "''") & "'"
                            command.CommandText = sSQL
                            command.CommandType = CommandType.Text
                            command.ExecuteNonQuery()
                        End If

                        ' Incoming movement for the clearing warehouse, mirroring the outgoing row
                        ' with InQty set and OutQty 0.
                        sSQL = "Insert Into InventoryMovement ( " & _
                               "   itemcode, " & _
                               "   itemname, " & _
                               "   fromModule, " & _
                               "   transno, " & _
                               "   lineID, " & _
                               "   InQty, " & _
                               "   OutQty, " & _
                               "   unitPrice, " & _
                               "   CurrencyCode, " & _
                               "   serialNo, " & _
                               "   warehouseCode, " & _
                               "   dtAdded, " & _
                               "   addedByUser, " & _
                               "   beginQty, " & _
                               "   endQty " & _
                               "   ) Values ( " & _
                               "   '" & Replace(Trim(row("itemcode")), "'", "''") & "', " & _
                               "   '" & Replace(Trim(row("itemname")), "'", "''") & "', " & _
                               "   'TO', " & _
                               "   '" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                               "   '" & row("troutln") & "', " & _
                               "   '" & row("qty") & "', " & _
                               "   '0', " & _
                               "   '0', " & _
                               "   'PHP', " & _
                               "   '', " & _
                               "   '" & Replace(Trim(mIntransit), "'", "''") & "', " & _
                               "   now(), " & _
                               "   '" & Session("usercd") & "', " & _
                               "   '" & mOnHand & "', " & _
                               "   '" & mOnHand + row("qty") & "' " & _
                               "  )     "
                        command.CommandText = sSQL
                        command.CommandType = CommandType.Text
                        command.ExecuteNonQuery()
                        ' Only managed items keep per-serial balances; NONE items are finished
                        ' after the two item-level movement rows.
                        If UCase(row("ManageItemBy")) = "NONE" Then
                        Else
                            Dim ds_serial As New DataSet
                            Dim dt_serial As New DataTable
                            ' Collects this line's serial picks by item, line ID and the new
                            ' document number, which the earlier update has just written onto
                            ' them.
                            sSQL = "Select serialNo,  " & _
                                        "        itemcode,  " & _
                                        "        transID, " & _
                                        "        expirationDate, " & _
                                        "        qty,  " & _
                                        "        ifnull((select wrhse from arcreditmemol where invlID=S.lid),'') as wrhse " & _
                                        "From SerialTrans S  " & _
                                        "where itemcode='" & Replace(Trim(row("itemcode")), "'", "''") & "' " & _
                                        "        and LID = '" & row("troutln") & "' " & _
                                        "       and transNo ='" & SqlText(Trim(txtTransNo.Text)) & "'"
                            command.CommandText = sSQL
                            command.CommandTimeout = 360
                            adp = New MySqlDataAdapter(command)
                            adp.Fill(ds_serial)
                            dt_serial = ds_serial.Tables(0)
                            For Each sRow In dt_serial.Rows
                                Dim ds_serialTrans As New DataSet
                                Dim dt_serialTrans As New DataTable
                                Dim mTransQty As Double = 0
                                ' Reads the serial's remaining quantity in the source warehouse,
                                ' which feeds both the balance update and the serial movement's
                                ' begin quantity.
                                sSQL = "Select serialNo, ifnull(remQty,0) as remQty " & _
                                        " From OSRI  " & _
                                        " where itemcode='" & Replace(Trim(row("itemcode")), "'", "''") & "' " & _
                                        "   and serialNo='" & Replace(Trim(sRow("serialNo")), "'", "''") & "' " & _
                                        "   and warehouseCode ='" & SqlText(Trim(cboFromWarehouse.SelectedValue)) & "' "
                                command.CommandText = sSQL
                                command.CommandTimeout = 360
                                adp = New MySqlDataAdapter(command)
                                adp.Fill(ds_serialTrans)
                                dt_serialTrans = ds_serialTrans.Tables(0)
                                ' The serial has no record in the source warehouse: one is created
                                ' with qty equal to the pick and remqty equal to minus the pick,
                                ' e.g. a pick of 2 stores qty 2 and remqty -2, with status '0' and
                                ' the line ID in sysserial. mTransQty stays 0, so the movement
                                ' records 0 to -2.
                                If dt_serialTrans.Rows.Count = 0 Then
                                    ' An expiration date that does not parse is written as SQL
                                    ' null rather than a date literal.
                                    Dim myDate As Nullable(Of Date)
                                    If IsDate(sRow("expirationDate")) Then
                                        myDate = CDate(sRow("expirationDate"))
                                    Else
                                        myDate = Nothing
                                    End If
                                    sSQL = "Insert Into osri ( " & _
                                               "   itemCode, " & _
                                               "   sysserial, " & _
                                               "   serialno, " & _
                                               "   `status`, " & _
                                               "   brcode, " & _
                                               "   dtAdded, " & _
                                               "   isLayAway, " & _
                                               "   qty, " & _
                                               "   remqty, " & _
                                               "   warehousecode, " & _
                                               "   expirationDate " & _
                                               "   ) Values ( " & _
                                               "       '" & Replace(Trim(row("itemcode")), "'", "''") & "', " & _
                                               "       '" & Replace(Trim(row("troutln")), "'", "''") & "', " & _
                                               "       '" & Replace(Trim(sRow("serialNo")), "'", "''") & "', " & _
                                               "       '0', " & _
                                               "       '" & Session("brcode") & "', " & _
                                               "       now(), " & _
                                               "       '0', " & _
                                               "       '" & CDbl(sRow("qty")) & "', " & _
                                               "       '" & (0 - CDbl(sRow("qty"))) & "', " & _
                                               "       '" & SqlText(Trim(cboFromWarehouse.SelectedValue)) & "', " & _
                                               "      " & IIf(IsNothing(myDate), "null", "'" & Format(myDate, "yyyy-MM-dd") & "'") & " " & _
                                               "  )     "
                                    command.CommandText = sSQL
                                    command.CommandType = CommandType.Text
                                    command.ExecuteNonQuery()
                                Else
                                    ' Existing record: remQty drops by the pick, and status
                                    ' becomes '1' exactly when the result is 0, e.g. remQty 5 and
                                    ' a pick of 5 give 0 and '1', while a pick of 2 gives 3 and
                                    ' '0'. mTransQty keeps the balance before the change for the
                                    ' movement row.
                                    mTransQty = dt_serialTrans.Rows(0).Item(1)
                                    sSQL = "Update OSRI set " & _
                                           "   `status`= (case (`remQty` - " & CDbl(sRow("qty")) & ") when 0 then '1' else '0'  end), " & _
                                           "   `remQty`= (`remQty` - " & CDbl(sRow("qty")) & ")  " & _
                                           "where itemcode='" & Replace(Trim(row("itemcode")), "'", "''") & "' " & _
                                           "   and serialNo='" & Replace(Trim(sRow("serialNo")), "'", "''") & "' " & _
                                           "   and warehouseCode ='" & SqlText(Trim(cboFromWarehouse.SelectedValue)) & "' "
                                    command.CommandText = sSQL
                                    command.CommandType = CommandType.Text
                                    command.ExecuteNonQuery()
                                End If

                                ' Serial-level outgoing movement for the source warehouse, from
                                ' mTransQty down to mTransQty minus the pick.
                                sSQL = "Insert Into serialbatchinventorymovement ( " & _
                                           "   itemcode, " & _
                                           "   itemname, " & _
                                           "   fromModule, " & _
                                           "   transno, " & _
                                           "   lineID, " & _
                                           "   InQty, " & _
                                           "   OutQty, " & _
                                           "   unitPrice, " & _
                                           "   CurrencyCode, " & _
                                           "   serialNo, " & _
                                           "   warehouseCode, " & _
                                           "   dtAdded, " & _
                                           "   addedByUser, " & _
                                           "   beginQty, " & _
                                           "   endQty " & _
                                           "   ) Values ( " & _
                                           "   '" & Replace(Trim(row("itemcode")), "'", "''") & "', " & _
                                           "   '" & Replace(Trim(row("itemname")), "'", "''") & "', " & _
                                           "   'TO', " & _
                                           "   '" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                                           "   '" & row("troutln") & "', " & _
                                           "   '0', " & _
                                           "   '" & CDbl(sRow("qty")) & "', " & _
                                           "   '" & 0 & "', " & _
                                           "   'PHP', " & _
                                           "   '" & Replace(Trim(sRow("serialNo")), "'", "''") & "', " & _
                                           "   '" & SqlText(Trim(cboFromWarehouse.SelectedValue)) & "', " & _
                                           "   now(), " & _
                                           "   '" & Session("usercd") & "', " & _
                                           "   '" & mTransQty & "', " & _
                                           "   '" & mTransQty - CDbl(sRow("qty")) & "' " & _
                                           "  )     "
                                command.CommandText = sSQL
                                command.CommandType = CommandType.Text
                                command.ExecuteNonQuery()

                                Dim ds_serialTrans2 As New DataSet
                                Dim dt_serialTrans2 As New DataTable
                                ' Reset so that a serial new to the clearing warehouse records a
                                ' begin quantity of 0.
                                mTransQty = 0
                                ' Same lookup as above, this time for the serial's record in the
                                ' clearing warehouse.
                                sSQL = "Select serialNo, ifnull(remQty,0) as remQty " & _
                                        " From OSRI  " & _
                                        " where itemcode='" & Replace(Trim(row("itemcode")), "'", "''") & "' " & _
                                        "   and serialNo='" & Replace(Trim(sRow("serialNo")), "'", "''") & "' " & _
                                        "   and warehouseCode ='" & Replace(Trim(mIntransit), "'", "''") & "' "
                                command.CommandText = sSQL
                                command.CommandTimeout = 360
                                adp = New MySqlDataAdapter(command)
                                adp.Fill(ds_serialTrans2)
                                dt_serialTrans2 = ds_serialTrans2.Tables(0)
                                ' A new clearing-warehouse record starts with qty and remqty both
                                ' equal to the pick and status '0'.
                                If dt_serialTrans2.Rows.Count = 0 Then
                                    Dim myDate As Nullable(Of Date)
                                    If IsDate(sRow("expirationDate")) Then
                                        myDate = CDate(sRow("expirationDate"))
                                    Else
                                        myDate = Nothing
                                    End If
                                    sSQL = "Insert Into osri ( " & _
                                               "   itemCode, " & _
                                               "   sysserial, " & _
                                               "   serialno, " & _
                                               "   `status`, " & _
                                               "   brcode, " & _
                                               "   dtAdded, " & _
                                               "   isLayAway, " & _
                                               "   qty, " & _
                                               "   remqty, " & _
                                               "   warehousecode, " & _
                                               "   expirationDate " & _
                                               "   ) Values ( " & _
                                               "       '" & Replace(Trim(row("itemcode")), "'", "''") & "', " & _
                                               "       '" & Replace(Trim(row("troutln")), "'", "''") & "', " & _
                                               "       '" & Replace(Trim(sRow("serialNo")), "'", "''") & "', " & _
                                               "       '0', " & _
                                               "       '" & Session("brcode") & "', " & _
                                               "       now(), " & _
                                               "       '0', " & _
                                               "       '" & CDbl(sRow("qty")) & "', " & _
                                               "       '" & CDbl(sRow("qty")) & "', " & _
                                               "       '" & Replace(Trim(mIntransit), "'", "''") & "', " & _
                                               "      " & IIf(IsNothing(myDate), "null", "'" & Format(myDate, "yyyy-MM-dd") & "'") & " " & _
                                               "  )     "
                                    command.CommandText = sSQL
                                    command.CommandType = CommandType.Text
                                    command.ExecuteNonQuery()
                                Else
                                    ' Adds the pick to the clearing balance; status becomes '1'
                                    ' only when the sum is 0, e.g. remQty -2 plus a pick of 2
                                    ' gives 0 and '1', while 1 plus 2 gives 3 and '0'.
                                    mTransQty = dt_serialTrans2.Rows(0).Item(1)
                                    sSQL = "Update OSRI set " & _
                                           "   `status`= (case (`remQty` + " & CDbl(sRow("qty")) & ") when 0 then '1' else '0'  end), " & _
                                           "   `remQty`= (`remQty` + " & CDbl(sRow("qty")) & ")  " & _
                                           "where itemcode='" & Replace(Trim(row("itemcode")), "'", "''") & "' " & _
                                           "    and serialNo='" & Replace(Trim(sRow("serialNo")), "'", "''") & "' " & _
                                           "    and warehouseCode ='" & Replace(Trim(mIntransit), "'", "''") & "' "
                                    command.CommandText = sSQL
                                    command.CommandType = CommandType.Text
                                    command.ExecuteNonQuery()
                                End If

                                ' Serial-level incoming movement for the clearing warehouse, from
                                ' mTransQty up to mTransQty plus the pick.
                                sSQL = "Insert Into serialbatchinventorymovement ( " & _
                                           "   itemcode, " & _
                                           "   itemname, " & _
                                           "   fromModule, " & _
                                           "   transno, " & _
                                           "   lineID, " & _
                                           "   InQty, " & _
                                           "   OutQty, " & _
                                           "   unitPrice, " & _
                                           "   CurrencyCode, " & _
                                           "   serialNo, " & _
                                           "   warehouseCode, " & _
                                           "   dtAdded, " & _
                                           "   addedByUser, " & _
                                           "   beginQty, " & _
                                           "   endQty " & _
                                           "   ) Values ( " & _
                                           "   '" & Replace(Trim(row("itemcode")), "'", "''") & "', " & _
                                           "   '" & Replace(Trim(row("itemname")), "'", "''") & "', " & _
                                           "   'TO', " & _
                                           "   '" & SqlText(Trim(txtTransNo.Text)) & "', " & _
                                           "   '" & row("troutln") & "', " & _
                                           "   '" & CDbl(sRow("qty")) & "', " & _
                                           "   '0', " & _
                                           "   '" & 0 & "', " & _
                                           "   'PHP', " & _
                                           "   '" & Replace(Trim(sRow("serialNo")), "'", "''") & "', " & _
                                           "   '" & Replace(Trim(mIntransit), "'", "''") & "', " & _
                                           "   now(), " & _
                                           "   '" & Session("usercd") & "', " & _
                                           "   '" & mTransQty & "', " & _
                                           "   '" & mTransQty + CDbl(sRow("qty")) & "' " & _
                                           "  )     "
                                command.CommandText = sSQL
                                command.CommandType = CommandType.Text
                                command.ExecuteNonQuery()
                            Next
                        End If
                    Next

                    ' Commit happens only after every line and serial has been written. The page
                    ' then switches to the posted view the same way LoadData does;
                    ' Session("transNo") is set first because GetPrintLayout and PopulateItems
                    ' read it.
                    transaction.Commit()
                    adp.Dispose()
                    command.Dispose()
                    conn.Close()
                    Session("transNo") = txtTransNo.Text
                    EnableFields(False)
                    txtTransNo.Enabled = False
                    txtTransDate.Enabled = False
                    lblStatus.Text = "Posted"
                    InitializeSession()
                    ViewData()
                    GetPrintLayout()
                    btnPost.Visible = False
                    btnCancel.Visible = False
                    If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                        btnPrints.Disabled = False
                    Else
                        btnPrints.Disabled = True
                    End If
                    Dim myButton As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                    If Not IsNothing(myButton) Then
                        myButton.Visible = True
                    End If
                    btnApplyChanges.Enabled = False
                    btnEditList.Enabled = False
                    PopulateItems()
                    ShowPopupMessage("Record Successfully Saved!", "Saved!")
                Catch ex As Exception
                    transaction.Rollback()
                    adp.Dispose()
                    command.Dispose()
                    conn.Close()
                    ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                End Try
            End If
        End While
    End Sub

    ''' <summary>
    ''' Checks both dates and both warehouses, then the lines: at least one line must exist, and
    ''' each managed line needs serial/batch picks whose quantities sum exactly to the line
    ''' quantity, with every picked serial present in OSRI for that item. The first problem found
    ''' shows one popup and returns False.
    ''' </summary>
    Function ValidateFields() As Boolean
        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        Else
            ' DateDiff returns the second date minus the first in days, so a negative result means
            ' the entered date is after today; tomorrow gives -1 and fails, today gives 0 and
            ' passes.
            If DateDiff(DateInterval.DayOfYear, CDate(txtTransDate.Text).Date, Now.Date) < 0 Then
                ShowPopupMessage("Transaction date cannot be a future date.", "Invalid Entry!")
                Return False
            End If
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

        If cboFromWarehouse.SelectedValue = "" Then
            ShowPopupMessage("Please select from warehose.", "No Entry!")
            Return False
        End If

        If cboToWarehouse.SelectedValue = "" Then
            ShowPopupMessage("Please select to warehose.", "No Entry!")
            Return False
        End If

        ' A non-numeric box count is corrected to 0 instead of failing validation.
        If Not IsNumeric(txtNoofBox.Text) Then
            txtNoofBox.Text = "0"
        End If

        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim AppBase As New BasePage
        ' The draft query filters by branch and user, matching the rows btnPost_Click later
        ' stamps; the else branch covers a non-empty session number.
        If Session("transNo") = "" Then
            sSQL = "select p.troutln, " & _
                    "       p.serNo, " & _
                    "       p.itemcd, " & _
                    "       p.itemnm, " & _
                    "       p.qty, " & _
                    "       i.manageItemBy " & _
                    "From troutln p " & _
                    "Left Join Item I on p.itemcd = I.itmcode " & _
                    "where transno='' " & _
                    "       and brcode='" & Session("brcode") & "'" & _
                    "       and usercd='" & Session("usercd") & "'"
        Else
            sSQL = "select p.troutln, " & _
                    "       p.serNo, " & _
                    "       p.itemcd, " & _
                    "       p.itemnm, " & _
                    "       p.qty, " & _
                    "       i.manageItemBy " & _
                    "From troutln p " & _
                    "Left Join Item I on p.itemcd = I.itmcode " & _
                    "where transno='" & SqlText(Session("transNo")) & "' "
        End If
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        For Each row In dt.Rows
            If UCase(row("manageItemBy")) = "NONE" Then

            Else
                Dim dt_serialCount As New DataTable
                Dim dt_serial As New DataTable
                ' The session number passes through SqlText, which gives '' for a draft, so the
                ' sum covers this line's unstamped picks by this user.
                sSQL = "select ifnull(sum(qty),0) as serialCount " & _
                        "From serialtrans p " & _
                        "where p.transno='" & SqlText(Session("transNo")) & "' " & _
                        "       and p.isActive = '1' " & _
                        "       and p.fromModule = 'TO' " & _
                        "       and p.LID = '" & row("troutln") & "' " & _
                        "       and p.itemcode ='" & Replace(row("itemcd"), "'", "''") & "' " & _
                        "       and p.addedByUser='" & Session("usercd") & "' "
                dt_serialCount = AppBase.GetSQLQuery(sSQL, Session("dbName"))
                If dt_serialCount.Rows.Count > 0 Then
                    For Each srow In dt_serialCount.Rows
                        ' For a line of 3, picks of 1 and 2 pass; no picks fail as missing, and
                        ' picks totalling 2 fail as unequal.
                        If CDbl(srow("serialCount")) = 0 Then
                            ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                            Return False
                        Else
                            If CDbl(srow("serialCount")) <> CDbl(row("qty")) Then
                                ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                                Return False
                            End If
                        End If
                    Next

                    sSQL = "select itemCode, serialNo " & _
                            "From serialtrans p " & _
                            "where p.transno='" & SqlText(Session("transNo")) & "' " & _
                            "       and p.isActive = '1' " & _
                            "       and p.fromModule = 'TO' " & _
                            "       and p.LID = '" & row("troutln") & "' " & _
                            "       and p.itemcode ='" & Replace(row("itemcd"), "'", "''") & "' " & _
                            "       and p.addedByUser='" & Session("usercd") & "' "
                    dt_serial = AppBase.GetSQLQuery(sSQL, Session("dbName"))
                    For Each srow In dt_serial.Rows
                        Dim dtExist As New DataTable
                        ' Existence is checked by item and serial across all warehouses, not only
                        ' the source warehouse.
                        sSQL = "select serialNo From OSRI where itemcode ='" & Replace(row("itemcd"), "'", "''") & "' " & _
                                "       and serialNo ='" & SqlText(srow("serialNo")) & "' "
                        dtExist = AppBase.GetSQLQuery(sSQL, Session("dbName"))
                        If dtExist.Rows.Count = 0 Then
                            ShowPopupMessage("Serial no " & srow("serialNo") & " does not exists for item " & row("itemnm") & ". Kindly double check if this is correct.", "Serial no does not exists")
                            Return False
                        End If
                    Next
                Else
                    ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                    Return False
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns the code of the first active clearing warehouse the query yields, or an empty string
    ''' when there is none. The query has no ORDER BY, so when several qualify, which one comes
    ''' first is up to the database.
    ''' </summary>
    Function GetIntransitWarehouse() As String
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim mIntransit As String = ""
        Dim AppBase As New BasePage

        sSQL = "SELECT  warehouseCode " & _
            "FROM warehouse where clearingWhse='Y' and isactive='1' "
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        For Each row In dt.Rows
            mIntransit = row("warehouseCode")
            Return mIntransit
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Builds "TO-" plus branch plus a six-digit sequence from the highest numeric tail among this
    ''' branch's numbers: the last six characters are cast to unsigned, so if the highest is
    ''' TO-BR-000041 the next is TO-BR-000042, and with no rows the sequence starts at 000001.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim mTransNo As Long = 0
        Dim AppBase As New BasePage
        sSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " & _
                "FROM trOut where brcode='" & Session("brcode") & "'"
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        For Each row In dt.Rows
            mTransNo = row("MaxTrans")
            Exit For
        Next
        Return "TO-" & Session("brcode") & "-" & (mTransNo + 1).ToString.PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Same cleanup and navigation as btnCancel_Click: unsaved draft lines and picks of this user
    ''' are deleted before returning to the list.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        RemoveUnsavedLines()
        Response.Redirect("TransferOutListForm.aspx")
    End Sub

    ''' <summary>
    ''' Handler for a line's delete LinkButton, whose CommandArgument carries the troutln ID. It
    ''' removes the line and its transfer-out serial picks under the current session number, saves
    ''' the header inputs and reloads the page, so LoadData rebuilds the grid and GetSession
    ''' restores the header.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim sSQL As String = ""
        Dim AppBase As New BasePage
        Dim mID As String = (TryCast(sender, LinkButton)).CommandArgument
        sSQL = "Delete From troutln Where `troutln`='" & SqlText(Trim(mID)) & "' "
        AppBase.RunSQL(sSQL, Session("dbName"))
        sSQL = "Delete From serialtrans " & _
                "Where `LID`='" & SqlText(Trim(mID)) & "' " & _
                "   and fromModule = 'TO' " & _
                "   and transno = '" & SqlText(Session("transno")) & "' "
        AppBase.RunSQL(sSQL, Session("dbName"))
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Emits a call to the client-side AlertMessage function with both strings JavaScript-encoded.
    ''' Every call uses the key "Alert", and the script manager keeps only the first block
    ''' registered under a given type and key, so only the first message of a request is shown.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" + HttpUtility.JavaScriptStringEncode(messageHeading) + "', '" + HttpUtility.JavaScriptStringEncode(message) + "');", True)
    End Sub

    ''' <summary>
    ''' Resets to a new-document state without a redirect. PopulateItems runs after the session
    ''' number is cleared, so it shows this user's existing draft lines, and it runs before
    ''' ClearFields, so the warehouse selections it takes from those lines are reset to blank
    ''' afterwards.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)
        Session("transNo") = ""
        InitializeSession()
        PopulateItems()
        ClearFields()
        EnableFields(True)
        txtTransDate.Text = Format(Now, "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"
        btnPost.Visible = True
        btnCancel.Visible = True
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        Dim myButton As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(myButton) Then
            myButton.Visible = False
        End If
        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
    End Sub

    ''' <summary>
    ''' Blanks the session copies of the header inputs; with transdate empty, a later GetSession
    ''' finds no valid date and leaves the form untouched.
    ''' </summary>
    Sub InitializeSession()
        Session("tobrcode") = ""
        Session("remarks") = ""
        Session("noofboxes") = ""
        Session("prfNo") = ""
        Session("documentDate") = ""
        Session("fromWarehouse") = ""
        Session("toWarehouse") = ""
        Session("transdate") = ""
    End Sub

    ''' <summary>
    ''' Restores header inputs saved by SaveSession. A saved transaction date that parses as a date
    ''' is what signals that saved values exist; without it nothing is restored.
    ''' </summary>
    Sub GetSession()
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
    ''' Stores the header inputs in session right before the page redirects to itself, since the
    ''' redirect discards view state and LoadData would otherwise reset them.
    ''' </summary>
    Sub SaveSession()
        Session("remarks") = Trim(txtRemarks.Text)
        Session("noofboxes") = Trim(txtNoofBox.Text)
        Session("prfNo") = Trim(txtPrfNo.Text)

        Session("documentDate") = txtDocumentDate.Text
        Session("fromWarehouse") = cboFromWarehouse.SelectedValue
        Session("toWarehouse") = cboToWarehouse.SelectedValue
        Session("transdate") = txtTransDate.Text
    End Sub

    ''' <summary>
    ''' Page method callable from client script with session access. Because it is Shared it cannot
    ''' reach page controls, so it writes through HttpContext.Current.Session; it stores tobrcode,
    ''' remarks, noofboxes and prfNo and returns "Saved".
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)>
    Public Shared Function SaveSessionWeb(ByVal tobrcode As String, ByVal remarks As String, ByVal noofboxes As String,
                                          ByVal prfNo As String) As String
        HttpContext.Current.Session("tobrcode") = Trim(tobrcode)
        HttpContext.Current.Session("remarks") = Trim(remarks)
        HttpContext.Current.Session("noofboxes") = noofboxes
        HttpContext.Current.Session("prfNo") = prfNo
        Return "Saved"
    End Function

    ''' <summary>
    ''' Searches active inventory items by name or code that have positive on-hand in the chosen
    ''' source warehouse for this branch, returns at most ten sorted by name and opens the search
    ''' popup. Backslashes are doubled before escaping so they match literally in LIKE, while % and
    ''' _ typed by the user still act as wildcards.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim AppBase As New BasePage
        Dim sSQL As String = ""
        Dim sSQL_item As String = ""
        ' With warehouse filtering on, items are limited to the item groups assigned to the user
        ' for the source warehouse, unless the user has a row with the fixed group code '165' for
        ' that warehouse, in which case no group filter is added.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            sSQL = "select itemgroupCode " & _
                   "FROM warehousecontroll l  " & _
                   "Left Join warehousecontrolh h on l.code=h.code  " & _
                   "Where h.isActive = 1  " & _
                   "    and l.itemgroupCode = '165' " & _
                   "    and h.username = '" & Replace(Session("usernm"), "'", "''") & "' " & _
                   "    and l.whsecode = '" & SqlText(cboFromWarehouse.SelectedValue) & "' "
            dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
            If dt.Rows.Count = 0 Then
                sSQL_item = "   and itmsgrpcod in (select itemgroupCode " & _
                            "                      FROM warehousecontroll l  " & _
                            "                       Left Join warehousecontrolh h on l.code=h.code  " & _
                            "                       Where h.isActive = 1 " & _
                            "                           and h.username = '" & Replace(Session("usernm"), "'", "''") & "' " & _
                            "                           and l.whsecode = '" & SqlText(cboFromWarehouse.SelectedValue) & "')  "
            End If
        End If

        sSQL = "select itmnme, " & _
                    "       itmcode " & _
                    "From Item i " & _
                    "where (itmnme like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " & _
                    "       OR itmcode LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%') " & _
                    "   And ( (i.invntItem = 1 And i.isActive=1)  ) " & _
                    "   And itmcode in (select itemCode " & _
                    "                   from itembranch " & _
                    "                   where brcode = '" & Session("brcode") & "'" & _
                    "                       and warehouse = '" & SqlText(cboFromWarehouse.SelectedValue) & "' " & _
                    "                       and onHand > 0) " & sSQL_item & _
                    "Order by itmnme " & _
                    "limit 10"
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        gvItemList.DataSource = dt
        gvItemList.DataBind()
        ' The popup is opened from server code so it reappears after the postback that carried the
        ' search text.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Rebinds the item search by name only, without the stock and group filters that
    ''' btnSearchItem_Click applies; it runs when the search grid changes page.
    ''' </summary>
    Sub PopulateSearchItem(ByVal sSearch As String)
        Dim dt As New DataTable
        Dim AppBase As New BasePage
        Dim sSQL As String = ""
        sSQL = "select itmnme, " & _
                    "       itmcode " & _
                    "From Item i " & _
                    "where itmnme like '%" & MySqlHelper.EscapeString(Trim(sSearch).Replace("\", "\\")) & "%' " & _
                    "   and ( (i.invntItem = 1 and i.isActive=1)  ) " & _
                    "Order by itmnme " & _
                    "limit 10"
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        gvItemList.DataSource = dt
        gvItemList.DataBind()
    End Sub

    ''' <summary>
    ''' Opens the serial/batch popup for the selected line: code, name and management mode come from
    ''' the grid cells and the quantity and line ID from the row's template controls. Unmanaged
    ''' items and non-numeric quantities are refused; otherwise the values go into the popup fields
    ''' and the pickable serials are loaded.
    ''' </summary>
    Protected Sub OnSelectedTransferItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim mItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim mItemName As String = gvList.SelectedRow.Cells(2).Text
        Dim mManageItemBy As String = UCase(gvList.SelectedRow.Cells(7).Text)
        Dim txtItemQty As TextBox = TryCast(gvList.SelectedRow.Cells(0).FindControl("txtItemQty"), TextBox)
        Dim lblLineID As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblLineID"), Label)
        Dim mLineID As String = lblLineID.Text
        If mManageItemBy = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Exit Sub
        End If

        If IsNumeric(txtItemQty.Text) = False Then
            ShowPopupMessage("Kindly add a valid qty first before adding a serial/batch.", "Qty not valid")
            Exit Sub
        End If

        txtItemCodePop.Text = mItemCode
        txtItemNamePop.Text = mItemName
        ' The required quantity comes from the text box, so a quantity that was typed but not yet
        ' applied is the one the picks must match.
        txtItemQtyPop.Text = txtItemQty.Text
        txtItemLineID.Text = mLineID
        PopulateSerialAndBatches(mItemCode, Session("transNo"), mManageItemBy, mLineID)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

    ''' <summary>
    ''' Moves the search grid to the new page, rebinds it and reopens the search popup through
    ''' client script.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvItemList.PageIndex = e.NewPageIndex
        PopulateSearchItem(Trim(txtSearchItem.Text))
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Binds gvSerial to the active transfer-out serial rows of an item under a document number,
    ''' shows column 2 only for drafts, and disables the add button when the number of rows equals
    ''' the popup quantity, e.g. quantity 3 with three rows. It compares a row count, not a summed
    ''' quantity.
    ''' </summary>
    Sub PopulateSerial(ByVal mTransNo As String, ByVal mItemCode As String)
        Dim dt As New DataTable
        Dim AppBase As New BasePage
        Dim sSQL As String = ""
        sSQL = "select serialNo, " & _
                "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " & _
                "From serialtrans " & _
                " where itemcode = '" & SqlText(mItemCode) & "' " & _
                "   and isActive = '1' " & _
                "   and fromModule = 'TO' " & _
                "   and transNo = '" & SqlText(Trim(mTransNo)) & "' " & _
                "Order by serialNo, dtAdded"
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        gvSerial.DataSource = dt
        gvSerial.DataBind()
        If Session("transNo") = "" Then
            gvSerial.Columns(2).Visible = True
        Else
            gvSerial.Columns(2).Visible = False
        End If

        If dt.Rows.Count = CDbl(txtItemQtyPop.Text) Then
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Loads gvSerial for the popup. For a draft it lists open OSRI serials of the item in the
    ''' source warehouse with positive remqty, where remqty is reduced by other draft lines' picks
    ''' and qty is this line's own pick; for a posted document it lists the line's stamped picks
    ''' read-only. Picked rows are ticked and summed into the total label.
    ''' </summary>
    Sub PopulateSerialAndBatches(ByVal mItemCode, ByVal mTransNo, ByVal mManageItemBy, ByVal lineID)
        Dim dt As New DataTable
        Dim AppBase As New BasePage
        Dim sSQL As String = ""
        Dim sSearch As String = ""

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""
        If txtSearch.Text <> "" Then
            ' Backslashes are doubled before escaping so a typed backslash matches literally
            ' inside LIKE.
            sSearch = "AND serialNo LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearch.Text).Replace("\", "\\")) & "%' "
        Else
            sSearch = ""
        End If

        If Trim(mTransNo) = "" Then
            ' For example, a batch with remqty 10, 3 picked on another draft line and 2 on this
            ' one shows remqty 7 and qty 2. The subtraction for other lines is not limited to this
            ' user, so other users' drafts reduce it too.
            sSQL = "select serialNo, " & _
                    "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                    "       (ifNull(remqty, 0) - ifnull((Select sum(qty) " & _
                    "               From serialtrans  " & _
                    "                where itemCode = O.itemCode " & _
                    "                  and serialNo = O.serialNo " & _
                    "                  and isActive = '1' " & _
                    "                  and fromModule = 'TO' " & _
                    "                  and transNo = '' " & _
                    "                  and lid <> '" & SqlText(lineID) & "' " & _
                    "              ),0)) as remqty, " & _
                    "       ifNull((Select sum(qty) " & _
                    "               From serialtrans  " & _
                    "                where lid = '" & SqlText(lineID) & "' " & _
                    "                  and itemCode = O.itemCode " & _
                    "                  and serialNo = O.serialNo " & _
                    "                  and isActive = '1' " & _
                    "                  and fromModule = 'TO' " & _
                    "                  and transNo = '' " & _
                    "              ), 0) as qty " & _
                    "From OSRI O  " & _
                    "where itemcode = '" & SqlText(mItemCode) & "' " & _
                    "   and `warehousecode` = '" & SqlText(cboFromWarehouse.SelectedValue) & "' " & _
                    "   and `status` = '0' " & _
                    "   and  ifNull(remqty, 0) > 0 " & sSearch & _
                    "Order by expirationdate, dtAdded"
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else
            sSQL = "select serialNo, " & _
                    "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " & _
                    "       ifNull(remqty, 0) as remqty, " & _
                    "       ifNull(qty, 0) as qty " & _
                    "From serialtrans " & _
                    " where LID = '" & SqlText(lineID) & "' " & _
                    "   and isActive = '1' " & _
                    "   and fromModule = 'TO' " & _
                    "   and transNo = '" & SqlText(Trim(mTransNo)) & "' " & sSearch & _
                    "Order by serialNo, dtAdded"
            ' A posted document's picks cannot change, so the add button is hidden and the grid
            ' disabled.
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If

        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        gvSerial.DataSource = dt
        gvSerial.DataBind()

        Dim mSelectedQty As Double = 0
        For Each grow As GridViewRow In gvSerial.Rows
            If grow.RowType = DataControlRowType.DataRow Then
                Dim txtSelectedQty As String = CType(grow.Cells(4).FindControl("txtSelected"), TextBox).Text
                ' A row counts as picked when its selected quantity is above zero; the text is
                ' converted to a number for the comparison and the sum.
                If txtSelectedQty > 0 Then
                    Dim ChkBoxRows As CheckBox = CType(grow.Cells(0).FindControl("chkRow"), CheckBox)
                    ChkBoxRows.Checked = True
                    mSelectedQty += txtSelectedQty
                End If

                Dim txtSelectedSerialQty As TextBox = CType(grow.Cells(4).FindControl("txtSelected"), TextBox)
                ' Serial items are taken one unit per serial, so the quantity box is locked; batch
                ' items allow any amount.
                If UCase(mManageItemBy) = "SERIAL" Then
                    txtSelectedSerialQty.Enabled = False
                Else
                    If UCase(mManageItemBy) = "BATCH" Then
                        txtSelectedSerialQty.Enabled = True
                    End If
                End If
            End If
        Next
        lblTotalSelected.Text = FormatNumber(mSelectedQty, 6)
    End Sub

    ''' <summary>
    ''' Validates and saves the ticked serials for the popup's line. The first pass requires each
    ''' ticked row's quantity (1 for serial items, whose box is disabled, or the typed amount for
    ''' batches) to be numeric and not above the row's remaining quantity, and the total to equal
    ''' the line quantity. The second pass replaces this user's draft picks for the line with one
    ''' serialtrans row per ticked serial.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        lblSerialPopStat.Text = ""
        Dim mSelectedQty As Double = 0
        For Each grow As GridViewRow In gvSerial.Rows
            If grow.RowType = DataControlRowType.DataRow Then
                Dim ChkBoxRows As CheckBox = CType(grow.Cells(0).FindControl("chkRow"), CheckBox)
                If ChkBoxRows.Checked Then
                    Dim mSerialNo As String = grow.Cells(1).Text
                    ' Cells(3).Text is the rendered remaining quantity, already net of other draft
                    ' lines' picks.
                    Dim mRemQty As String = grow.Cells(3).Text
                    Dim txtSelectedQty As TextBox = CType(grow.Cells(4).FindControl("txtSelected"), TextBox)
                    Dim mSelQty As String = ""
                    If txtSelectedQty.Enabled = True Then
                        mSelQty = txtSelectedQty.Text
                    Else
                        mSelQty = "1"
                    End If
                    If IsNumeric(mSelQty) = False Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & mSerialNo
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If
                    If CDbl(mSelQty) > CDbl(mRemQty) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & mSerialNo & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If
                    mSelectedQty += mSelQty
                End If
            End If
        Next

        lblTotalSelected.Text = FormatNumber(mSelectedQty, 6)
        ' With a line quantity of 3, picks of 1+1+1 pass; nothing ticked fails as empty, 2+2 fails
        ' as over-selected and 1+1 as unequal.
        If mSelectedQty = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        If mSelectedQty > CDbl(txtItemQtyPop.Text) Then
            lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        If mSelectedQty <> CDbl(txtItemQtyPop.Text) Then
            lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        Dim dt As New DataTable
        Dim AppBase As New BasePage
        Dim sSQL As String = ""
        ' Unstamped picks for this line and user are deleted first, so saving again replaces the
        ' earlier selection instead of adding to it.
        sSQL = "Delete From serialtrans " & _
                "Where itemcode = '" & SqlText(txtItemCodePop.Text) & "' " & _
                "   and lid = '" & SqlText(txtItemLineID.Text) & "' " & _
                "   and addedByUser = '" & Session("usercd") & "' " & _
                "   and isActive = '1' " & _
                "   and fromModule = 'TO' " & _
                "   and transNo = '' "
        AppBase.RunSQL(sSQL, Session("dbName"))

        For Each grow As GridViewRow In gvSerial.Rows
            If grow.RowType = DataControlRowType.DataRow Then
                Dim ChkBoxRows As CheckBox = CType(grow.Cells(0).FindControl("chkRow"), CheckBox)
                If ChkBoxRows.Checked Then
                    Dim mSerialNo As String = grow.Cells(1).Text
                    Dim mRemQty As String = grow.Cells(3).Text
                    Dim txtSelectedQty As TextBox = CType(grow.Cells(4).FindControl("txtSelected"), TextBox)
                    Dim mSelQty As String = ""
                    If txtSelectedQty.Enabled = True Then
                        mSelQty = txtSelectedQty.Text
                    Else
                        mSelQty = "1"
                    End If
                    Dim myDate As Nullable(Of Date) = Nothing
                    ' The expiration date is taken from the rendered grid cell; text that does not
                    ' parse is stored as SQL null.
                    If IsDate(grow.Cells(2).Text) Then
                        myDate = CDate(grow.Cells(2).Text)
                    Else
                        myDate = Nothing
                    End If

                    ' The remQty stored with the pick is the balance after it, e.g. remaining 7
                    ' and a pick of 2 store 5.
                    mRemQty = CDbl(mRemQty) - CDbl(mSelQty)

                    ' transNo comes from session, which is '' for a draft, matching the filters
                    ' used by validation and by the posting update that stamps the number.
                    sSQL = "Insert Into serialtrans ( " & _
                            "   fromModule, " & _
                            "   transNo, " & _
                            "   itemCode, " & _
                            "   serialNo, " & _
                            "   qty, " & _
                            "   lid, " & _
                            "   remQty, " & _
                            "   expirationdate, " & _
                            "   isActive, " & _
                            "   addedByUser, " & _
                            "   dtAdded " & _
                            " ) Values ( " & _
                            "    'TO', " & _
                            "   '" & SqlText(Trim(Session("transNo"))) & "', " & _
                            "   '" & SqlText(Trim(txtItemCodePop.Text)) & "', " & _
                            "   '" & SqlText(Trim(mSerialNo)) & "', " & _
                            "   '" & CDbl(mSelQty) & "', " & _
                            "   '" & SqlText(txtItemLineID.Text) & "', " & _
                            "   '" & CDbl(mRemQty) & "',  " & _
                            "    " & IIf(Not IsNothing(myDate), "'" & Format(myDate, "yyyy-MM-dd") & "'", "null") & ", " & _
                            "   '1', " & _
                            "   '" & Trim(Session("usercd")) & "', " & _
                            "   now() " & _
                            ")"
                    AppBase.RunSQL(sSQL, Session("dbName"))
                End If
            End If
        Next
    End Sub

    Protected Sub EditRecord(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' Only the header row is handled: it passes the header to ShowAndHideDimension to relabel or
    ''' hide gvList's dimension columns.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim dt As New DataTable
        Dim AppBase As New BasePage
        Dim sSQL As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then
        ElseIf e.Row.RowType = DataControlRowType.Header Then
            ShowAndHideDimension(e.Row, gvList)
        End If
    End Sub

    ''' <summary>
    ''' Reads the five dimension settings, then walks the header cells: a cell reading "Dimension 1"
    ''' through "Dimension 5" is renamed to its dimension's description when that dimension is
    ''' active ("1"), otherwise its whole column is hidden. The counter i treats the cell position
    ''' as the column index, so there must be one header cell per column.
    ''' </summary>
    Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dt As New DataTable
        Dim AppBase As New BasePage
        Dim sSQL As String = ""
        Dim mDim1 As String = ""
        Dim mDim2 As String = ""
        Dim mDim3 As String = ""
        Dim mDim4 As String = ""
        Dim mDim5 As String = ""
        Dim mDimN1 As String = ""
        Dim mDimN2 As String = ""
        Dim mDimN3 As String = ""
        Dim mDimN4 As String = ""
        Dim mDimN5 As String = ""
        sSQL = "Select dimName, " & _
                "      ifnull(dimActive,0) as dimActive, " & _
                "      ifnull(DimDesc,'') as DimDesc " & _
                "From dimension Order by dimcode "
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        ' A dimension absent from the table leaves its flag empty, which hides its column.
        For Each row In dt.Rows
            Select Case row("dimName")
                Case "Dimension 1"
                    mDim1 = row("dimActive")
                    mDimN1 = row("DimDesc")
                Case "Dimension 2"
                    mDim2 = row("dimActive")
                    mDimN2 = row("DimDesc")
                Case "Dimension 3"
                    mDim3 = row("dimActive")
                    mDimN3 = row("DimDesc")
                Case "Dimension 4"
                    mDim4 = row("dimActive")
                    mDimN4 = row("DimDesc")
                Case "Dimension 5"
                    mDim5 = row("dimActive")
                    mDimN5 = row("DimDesc")
            End Select
        Next

        Dim i As Integer = 0
        For Each grow As DataControlFieldCell In gvRow.Cells
            Dim mColumn As String = grow.Text
            Select Case mColumn
                Case "Dimension 1"
                    If mDim1 = "1" Then
                        grow.Text = mDimN1
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 2"
                    If mDim2 = "1" Then
                        grow.Text = mDimN2
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 3"
                    If mDim3 = "1" Then
                        grow.Text = mDimN3
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 4"
                    If mDim4 = "1" Then
                        grow.Text = mDimN4
                    Else
                        gv.Columns(i).Visible = False
                    End If
                Case "Dimension 5"
                    If mDim5 = "1" Then
                        grow.Text = mDimN5
                    Else
                        gv.Columns(i).Visible = False
                    End If
            End Select
            i += 1
        Next

    End Sub

    ''' <summary>
    ''' Saves edited line quantities. Each grid row needs a numeric quantity not above the item's
    ''' on-hand in the source warehouse; rows are checked and updated one at a time, so rows before
    ''' a failing one are already saved. Quantities of 0 or less pass the checks but are not
    ''' written. Afterwards the grid is rebound and locked.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim sSQL As String = ""
        Dim AppBase As New BasePage
        For Each grow As GridViewRow In gvList.Rows
            If grow.RowType = DataControlRowType.DataRow Then
                Dim mItemcode As String = grow.Cells(1).Text
                Dim txtItemQty As TextBox = TryCast(grow.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblItemQty As Label = TryCast(grow.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblLineID As Label = TryCast(grow.Cells(0).FindControl("lblLineID"), Label)
                Dim mLineID As String = lblLineID.Text
                If IsNumeric(txtItemQty.Text) = False Then
                    ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mItemcode, "'", ""), "Invalid quantity")
                    Exit Sub
                End If

                Dim mOnHand As Double = 0.0
                Dim dt As New DataTable
                sSQL = "SELECT ifnull(i.onhand,0) as onhand " & _
                        "FROM itemBranch i " & _
                        "Where i.itemcode = '" & SqlText(mItemcode) & "' " & _
                        "   and i.brcode='" & Session("brcode") & "' " & _
                        "   and i.warehouse='" & SqlText(cboFromWarehouse.SelectedValue) & "' "
                dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
                For Each row In dt.Rows
                    mOnHand = row("onhand")
                    Exit For
                Next
                ' With on-hand 4, entering 5 is refused and the remaining 4 is shown, while 4 is
                ' accepted. An item without an itembranch row in the source warehouse has on-hand
                ' 0.
                If CDbl(txtItemQty.Text) > mOnHand Then
                    ShowPopupMessage("The quantity that you entered for item code " & Replace(mItemcode, "'", "") & " will result to a negative inventory. Remaining Qty is " & FormatQty(mOnHand), "Invalid quantity")
                    Exit Sub
                End If

                If CDbl(txtItemQty.Text) > 0 Then
                    ' Inside the outer test the quantity is already positive, so this condition
                    ' holds for every row that reaches it and each positive quantity is written.
                    If txtItemQty.Text <> lblItemQty.Text Or CDbl(txtItemQty.Text) > 0 Then
                        If IsNumeric(txtItemQty.Text) = False Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mItemcode, "'", ""), "Invalid quantity")
                            Exit Sub
                        End If
                        sSQL = "Update troutln set " & _
                                "   qty  = '" & CDbl(txtItemQty.Text) & "' " & _
                                "Where `troutln` = '" & SqlText(mLineID) & "'"
                        AppBase.RunSQL(sSQL, Session("dbName"))
                    End If
                End If
            End If
        Next

        PopulateItems()
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
        btnAddItem.Visible = False
    End Sub

    ''' <summary>
    ''' Unlocks quantity editing and the add controls; btnApplyChanges_Click reverses these four
    ''' settings.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        btnAddItem.Visible = True
    End Sub

    ''' <summary>
    ''' Turns the quantity boxes, action column 5 and barcode entry on or off together; column 6 is
    ''' hidden in every case.
    ''' </summary>
    Sub EnableDisableGvList(ByVal mEnable As Boolean)
        For Each grow In gvList.Rows
            Dim txtItemQty As TextBox = TryCast(grow.Cells(0).FindControl("txtItemQty"), TextBox)
            txtItemQty.Enabled = mEnable
        Next
        gvList.Columns(5).Visible = mEnable
        gvList.Columns(6).Visible = False
        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Searches cost centers of the dimension in txtDimCode by code prefix or name substring, and
    ''' echoes txtRow back as iRow in every result so the selection handler knows which gvList row
    ''' to fill.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As New DataTable
        Dim AppBase As New BasePage
        Dim sSQL As String = ""
        sSQL = "select prcCode as prcCode, " & _
                "       prcName, " & _
                "       dimcode,  " & _
                "       '" & MySqlHelper.EscapeString(txtRow.Text) & "' as iRow " & _
                " From costcenter " & _
                " where (prcCode like '" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' " & _
                "   or prcName like '%" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%') " & _
                "   and dimcode='" & MySqlHelper.EscapeString(txtDimCode.Text) & "' " & _
                "Order by prcName "
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()
        gvDimensionList.Visible = True
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Writes the chosen cost center code into the OcrCode box that matches the dimension number, 1
    ''' to 5, on the gvList row given by iRow; other numbers write nothing. The search grid is then
    ''' cleared and hidden and the popup closed.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim mCode As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim lblGvDimcoded As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblGvRow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)
        ' lblGvRow holds the row index echoed by the search, so it must still point at an existing
        ' gvList row.
        Dim mGvRow As GridViewRow = gvList.Rows(lblGvRow.Text)
        Dim TextboxOcrCode As TextBox = TryCast(mGvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim TextboxOcrCode2 As TextBox = TryCast(mGvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim TextboxOcrCode3 As TextBox = TryCast(mGvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim TextboxOcrCode4 As TextBox = TryCast(mGvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim TextboxOcrCode5 As TextBox = TryCast(mGvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        Select Case lblGvDimcoded.Text
            Case 1
                TextboxOcrCode.Text = mCode
            Case 2
                TextboxOcrCode2.Text = mCode
            Case 3
                TextboxOcrCode3.Text = mCode
            Case 4
                TextboxOcrCode4.Text = mCode
            Case 5
                TextboxOcrCode5.Text = mCode
        End Select
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Adds one draft line per ticked search result, then saves the header inputs and redirects to
    ''' the same URL; the reload runs LoadData again, which rebinds the lines and, through
    ''' GetSession, restores the header.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each grow In gvItemList.Rows
            Dim ChkBoxRows As CheckBox = CType(grow.Cells(0).FindControl("chkRow"), CheckBox)
            ' Bound cell text is HTML-encoded by the grid, so it is decoded to get the raw item
            ' code, e.g. &amp; back to &.
            Dim mItemCode As String = System.Web.HttpUtility.HtmlDecode(grow.Cells(1).Text)
            If ChkBoxRows.Checked Then
                AddItem(mItemCode)
            End If
        Next
        txtSearchItem.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Finds the earliest-added active inventory item whose barcode equals the scanned text and
    ''' adds it as a line with quantity 1. An unknown barcode adds nothing but still saves the
    ''' header and reloads the page.
    ''' </summary>
    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim sSQL As String = ""
        Dim AppBase As New BasePage
        Dim dt As New DataTable
        sSQL = "Select itmcode From Item " & _
                "where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "' " & _
                "  and isactive =1 " & _
                "  and invntItem = 1 " & _
                "Order by dtadded Limit 1"
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        For Each row In dt.Rows
            AddItem(row("itmcode"))
            Exit For
        Next
        txtSearchItem.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Inserts a draft troutln row (empty transno and lnstatus) for this branch and user with
    ''' quantity 1, the item's name and inventory UoM, and the currently selected source and
    ''' destination warehouses. Adding the same item again creates a separate line; an unknown code
    ''' still inserts a line with blank name and UoM.
    ''' </summary>
    Sub AddItem(ByVal mItemcode As String)
        Dim sSQL As String = ""
        Dim AppBase As New BasePage
        Dim dt_item As New DataTable
        Dim mUnitPrice As Double = 0.0
        Dim mItemName As String = ""
        Dim mCatCode As String = ""
        Dim mUOM As String = ""
        sSQL = "SELECT ifnull(i.unitprice,0) as unitprice, " & _
               "       ifnull(i.itmnme,'') as itmnme, " & _
               "       ifnull(i.inventoryUoM,'') as inventoryUoM,  " & _
               "        ifnull(i.itmsgrpcod,'') as itmsgrpcod " & _
               "FROM ITEM i Where i.itmcode = '" & SqlText(mItemcode) & "'"
        dt_item = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        For Each row In dt_item.Rows
            mUnitPrice = row("unitprice")
            mItemName = row("itmnme")
            mCatCode = row("itmsgrpcod")
            mUOM = row("inventoryUoM")
        Next

        sSQL = "Insert Into troutln ( " & _
                " transno, " & _
                " brcode, " & _
                " usercd, " & _
                " itemcd, " & _
                " itemnm, " & _
                " UoMCode, " & _
                " qty, " & _
                " lnstatus, " & _
                " fromWarehouse, " & _
                " wrhse, " & _
                " dtAdded " & _
                " ) Values ( " & _
                " '', " & _
                " '" & Session("brcode") & "', " & _
                " '" & Session("usercd") & "', " & _
                " '" & SqlText(Trim(mItemcode)) & "', " & _
                " '" & Replace(Trim(mItemName), "'", "''") & "', " & _
                " '" & Replace(Trim(mUOM), "'", "''") & "', " & _
                " '" & 1 & "', " & _
                " '', " & _
                " '" & SqlText(cboFromWarehouse.SelectedValue) & "', " & _
                " '" & SqlText(cboToWarehouse.SelectedValue) & "', " & _
                " now() " & _
                " ) "
        AppBase.RunSQL(sSQL, Session("dbName"))
    End Sub

    ''' <summary>
    ''' Rebuilds the print menu from active report layouts for this module and document type 'I'.
    ''' Each entry opens the report page in a new window with module, layout ID and
    ''' Session("transNo") in the query string, so the session number must be set before this runs.
    ''' </summary>
    Sub GetPrintLayout()
        Dim AppBase As New BasePage
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim vHTML = ""
        ulPrint.Controls.Clear()
        sSQL = "SELECT layoutID, " & _
                    "    layoutName " & _
                    " FROM RPTLOUT Where isActive=1 " & _
                    "     and moduleID = '" & REPORT_MODULES.INVENTORY_TRANSFEROUT & "' " & _
                    "     and docType = 'I' "
        dt = AppBase.GetSQLQuery(sSQL, Session("dbName"))
        For Each row In dt.Rows
            vHTML = "<li style='padding-6'>" & _
                            "        <a class='dropdown-item' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & REPORT_MODULES.INVENTORY_TRANSFEROUT & "&l=" & row("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " & _
                            "         <div class='dropdown-message small'>" & row("layoutName") & "</div> " & _
                            "       </a> " & _
                            "       <div class='dropdown-divider'></div>  " & _
                            " </li> "
            ulPrint.Controls.Add(New LiteralControl(vHTML))
        Next
    End Sub

    ''' <summary>
    ''' Refilters the serial popup by txtSearch for the line still selected in gvList; it relies on
    ''' gvList.SelectedRow being kept across the postback.
    ''' </summary>
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Dim mItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim mManageItemBy As String = UCase(gvList.SelectedRow.Cells(7).Text)
        Dim lblLineID As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblLineID"), Label)
        Dim mLineID As String = lblLineID.Text
        PopulateSerialAndBatches(mItemCode, Session("transNo"), mManageItemBy, mLineID)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

End Class
