Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports QCore.QAccess
Imports System.Web
Imports System.Web.Services
''' <summary>
''' Code-behind for one transfer-in document. In draft mode the current user builds lines in trinl
''' with an empty transno and picks serial or batch rows in serialtrans, all scoped by the branch
''' and user code held in Session. Posting stamps those rows with a new number and moves stock from
''' the clearing warehouse into the chosen destination inside one database transaction.
''' Session("transNo") is the mode switch throughout: empty means draft, anything else shows that
''' posted document read-only. Header inputs survive the redirects after line edits through
''' SaveSession and GetSession.
''' </summary>
Public Class TransferInForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Access level resolved during Init by CheckUserAccess and read in Page_Load. Init runs before
    ''' Load in the page lifecycle, so the value is always set before Load tests it for read-only
    ''' users.
    ''' </summary>
    Dim mModuleAccess As UserAccess.AccessType
    Private QUserAccess As New UserAccess

    ''' <summary>
    ''' Formats a quantity with the format string stored in Session("Q_FormatQty"). A non-numeric
    ''' input such as "abc" yields an empty string instead of throwing. A numeric string such as
    ''' "2.5" is converted to Double before formatting.
    ''' </summary>
    Public Function DisplayQty(iValue As String) As String
        Dim new_str As String = ""
        If IsNumeric(iValue) Then
            new_str = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return new_str
    End Function

    ''' <summary>
    ''' Same pattern as DisplayQty, using the price format string held in Session("Q_FormatPrice").
    ''' </summary>
    Public Function DisplayPrice(iValue As Double) As String
        Dim new_str As String = ""
        If IsNumeric(iValue) Then
            new_str = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return new_str
    End Function

    ''' <summary>
    ''' Same pattern as DisplayQty, using the percent format string held in
    ''' Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(iValue As Double) As String
        Dim new_str As String = ""
        If IsNumeric(iValue) Then
            new_str = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return new_str
    End Function

    ''' <summary>
    ''' Runs before Load. It fills the master-page header and then resolves module access. That
    ''' access check also recreates the runtime Add New button on every request, so its Click
    ''' handler can still fire on postback.
    ''' </summary>
    Private Sub TransferInForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Transfer In Details")
        CheckUserAccess(UserAccess.QObjModules.Transfer_In_Entry)
    End Sub

    ''' <summary>
    ''' Users with no access are redirected away. Response.Redirect ends the request there, so
    ''' CreateButtons only runs for users who have some access.
    ''' </summary>
    Public Sub CheckUserAccess(ByVal mModule As UserAccess.QObjModules)
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    ''' <summary>
    ''' Locks the page for read-only users. Grid quantity boxes and header fields are disabled,
    ''' posting and cancelling are hidden, Add New is hidden and the list edit buttons are disabled.
    ''' Printing stays available for the Draft, Closed, Open or Posted statuses.
    ''' </summary>
    Public Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)

        btnPost.Visible = False
        btnCancel.Visible = False

        ' Printing is enabled only for these four status texts, so the "New" status of an unsaved
        ' draft leaves it disabled.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        ' The Add New button is added at runtime by CreateButtons. It is therefore looked up in
        ' ActionPanel and may be absent when that method did not run.
        Dim btnAdd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAdd) Then
            btnAdd.Visible = False
        End If

        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Session("transType") = "TI"

        ' The initial load happens only on a fresh GET, and postbacks rely on view state. The
        ' redirects after adding or deleting lines come back here as GETs, so LoadData rebuilds
        ' the page from the database and Session each time.
        If Not IsPostBack Then
            PopulateWarehouse()
            LoadData()

            ' mModuleAccess was set during Init. Read-only users therefore get the locked layout
            ' on top of whichever draft or posted layout LoadData chose.
            If mModuleAccess = UserAccess.AccessType.ReadOnly Then
                DisableButtons()
            End If
        End If

        ' Focus moves to the serial entry box only when both warehouses are chosen and the box is
        ' enabled.
        If cboFromWarehouse.SelectedValue <> "" And cboToWarehouse.SelectedValue <> "" Then
            If txtItemSerialNo.Enabled = True Then
                txtItemSerialNo.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Created on every request from Init. The fixed ID lets ASP.NET match the posted-back click to
    ''' this control and raise btnAddNew_Click. Other methods also find it by this ID to toggle its
    ''' visibility.
    ''' </summary>
    Sub CreateButtons()
        Dim btnAdd As Button = New Button()
        btnAdd.ID = "btnAddNew"
        btnAdd.Text = "Add New"
        AddHandler btnAdd.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btnAdd)
    End Sub

    ''' <summary>
    ''' Fills both warehouse lists from active warehouses sorted by name. Each list gets a blank
    ''' first entry whose empty value means "not chosen", and ValidateFields rejects that value.
    ''' </summary>
    Sub PopulateWarehouse()
        Dim dbase As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim dtFiltered As New DataTable
        Dim strFiltered As String = ""

        ' When both session flags are "Y", the destination list is narrowed to warehouses linked
        ' through warehousecontroll to an active warehousecontrolh row for the current user name.
        ' The source list is never filtered. Single quotes in the user name are doubled to keep
        ' the SQL literal intact.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            strFiltered = "   and warehousecode in (SELECT l.whsecode
                                                   FROM warehousecontroll l 
                                                    Left Join warehousecontrolh h on l.code=h.code
                                                    Where h.isActive = 1 
                                                     and h.username = '" & Replace(Session("usernm"), "'", "''") & "') "
        End If

        strSQL = "select warehouseCode,warehouseName from Warehouse where isactive=1 Order by warehouseName ASC"
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))

        cboFromWarehouse.Items.Clear()
        cboFromWarehouse.Items.Add(New ListItem("", ""))

        For Each row In dt.Rows
            cboFromWarehouse.Items.Add(New ListItem(row("warehouseName"), row("warehouseCode")))
        Next

        ' strFiltered begins with "and" and is empty when filtering is off, so it slots between
        ' the active-flag condition and the ORDER BY.
        strSQL = "select warehouseCode,warehouseName from Warehouse where isactive=1 " & strFiltered & "Order by warehouseName ASC"
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))

        cboToWarehouse.Items.Clear()
        cboToWarehouse.Items.Add(New ListItem("", ""))

        For Each row In dt.Rows
            cboToWarehouse.Items.Add(New ListItem(row("warehouseName"), row("warehouseCode")))
        Next

        ' Index 0 is the blank entry, so neither warehouse is preselected. LoadData may then apply
        ' the user's default destination.
        cboFromWarehouse.SelectedIndex = 0
        cboToWarehouse.SelectedIndex = 0
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Dim strSQL As String = ""
        Dim dbase As New BasePage

        ' Discards the current user's draft in this branch. Draft lines are trinl rows with an
        ' empty transno for this branch and user.
        strSQL = "Delete from trinl Where transNo=''
                        and brCode = '" & Session("brcode") & "'
                        and usercd = '" & Session("usercd") & "'"
        dbase.RunSQL(strSQL, Session("dbName"))

        ' Draft serial picks are TI rows in serialtrans with an empty transno added by this user.
        ' They are removed too, so no picks point at the deleted lines.
        strSQL = "Delete From serialtrans Where fromModule='TI'
                       and transno=''
                       and addedByUser = '" & Session("usercd") & "' "
        dbase.RunSQL(strSQL, Session("dbName"))

        Response.Redirect("TransferInListForm.aspx")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Without a user code the request is redirected to login and ends. Otherwise user name,
        ' branch, department and page title are copied into master-page labels.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        'Users Information
        Dim lblCurrentUserName As New Label
        ' Each FindControl result replaces the freshly created Label. The master page must
        ' therefore contain controls with all four IDs, or setting Text fails.
        lblCurrentUserName = Master.FindControl("lblName")
        lblCurrentUserName.Text = Session("usernm")

        'User's Branch
        Dim lblBranchName As New Label
        lblBranchName = Master.FindControl("lblBranch")
        lblBranchName.Text = Session("brnme")

        'User's Department
        Dim lblDepName As New Label
        lblDepName = Master.FindControl("lblDepartment")
        lblDepName.Text = Session("departmentName")

        'Page Title
        Dim lblPageTitle As New Label
        lblPageTitle = Master.FindControl("lblModule")
        lblPageTitle.Text = mTitle
    End Sub

    Sub LoadData()
        ' Empty Session("transNo") selects the new-draft layout; otherwise the posted number is
        ' shown read-only. The lines grid is loaded in both cases at the end.
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            ' A new draft starts with the user's default destination warehouse when one is set.
            ' GetSession below may still replace it with values saved before a redirect.
            If Trim(Session("U_defaultWarehouse")) <> "" Then
                cboToWarehouse.SelectedValue = Session("U_defaultWarehouse")
            End If

            ' Both dates default to today in MM/dd/yyyy, the same format ViewData writes and
            ' btnPost parses back with CDate.
            txtTransDate.Text = Format(Now, "MM/dd/yyyy")
            txtDocumentDate.Text = Format(Now, "MM/dd/yyyy")
            ' This number is provisional. btnPost checks it against trinh again and generates
            ' another if it has been taken in the meantime.
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            ' Restores header fields saved by SaveSession before the redirect that follows adding
            ' or deleting lines. After InitializeSession the saved date is blank, so nothing is
            ' restored.
            GetSession()

            btnPost.Visible = True
            btnCancel.Visible = True

            ' The status was just set to "New", so printing stays disabled for a new draft.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If

            Dim btnAdd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAdd) Then
                btnAdd.Visible = False
            End If

            btnApplyChanges.Enabled = True
            btnEditList.Enabled = False
        Else
            ' Posted view. Fields are locked and the status is shown as "Posted" without reading
            ' the stored status. Header values come from trinh via ViewData, and print links are
            ' built for this number.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            lblStatus.Text = "Posted"
            ' Blanks the saved header values so a later new draft does not inherit this document's
            ' remarks, dates or warehouses.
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

            Dim btnAdd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAdd) Then
                ' Add New is shown only in the posted view, letting the user start a fresh draft
                ' from there.
                btnAdd.Visible = True
            End If

            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If

        ' Runs after the header is settled, so the warehouse selections it takes from the lines
        ' override any header choice.
        PopulateItems()
    End Sub

    ''' <summary>
    ''' Binds the lines grid for either the user's draft or a posted number. It also totals the
    ''' quantity, flags serial or batch lines whose picked quantity differs from the line quantity,
    ''' and sets grid editability for the mode.
    ''' </summary>
    Sub PopulateItems()
        Dim dt As New DataTable
        Dim dbase As New BasePage
        Dim strSQL As String = ""

        If Session("transNo") = "" Then
            ' Draft query: lines with an empty transno and lnstatus for this branch and user.
            ' availableQty is on-hand at the line's source warehouse, or 0 without an itembranch
            ' row. noOfSerial sums active TI serialtrans qty for the line, or is 0 for items
            ' managed by 'None'. Newest lines come first.
            strSQL = "select p.itemcd, 
                       p.itemnm, 
                       p.qty, 
                        p.lineID as lineID, 
                        ifnull(b.onhand,0) as availableQty,
                      ifnull(p.uomCode,'') as uomCode, 
                        ifnull(p.fromwarehouse,'') as fromwarehouse, 
                        ifnull(p.wrhse,'') as wrhse, 
                        i.manageItemBy, 
                       (Case i.manageItemBy
                           When 'None' then 0
                           Else Ifnull((
                                       Select sum(qty) 
                                        From serialtrans 
                                         where lid = p.lineID
                                               and isActive = '1'
                                               and fromModule = 'TI'
                                      ),0)
                       End) as noOfSerial,
                       IFNULL(basedFrom, '') AS basedTransNo
                From trinl p
                Left Join Item I on p.itemcd = I.itmcode
                Left Outer Join itembranch b on i.itmcode=b.itemcode
                                            And b.brcode = p.brcode
                                            And b.warehouse = p.fromwarehouse
                where p.transno=''
                       and p.lnstatus=''
                       and p.brcode='" & Session("brcode") & "'
                       and p.usercd='" & Session("usercd") & "' "
            strSQL = strSQL & "Order by p.dtAdded desc "
        Else
            ' Posted query: same columns, but lines are chosen by transno alone and serial sums
            ' are limited to rows carrying that number.
            strSQL = "select p.itemcd, 
                       p.itemnm, 
                       p.qty, 
                        p.lineID as lineID, 
                        ifnull(b.onhand,0) as availableQty,
                      ifnull(p.uomCode,'') as uomCode, 
                        ifnull(p.fromwarehouse,'') as fromwarehouse, 
                        ifnull(p.wrhse,'') as wrhse, 
                        i.manageItemBy, 
                       (Case i.manageItemBy
                           When 'None' then 0
                           Else Ifnull((
                                       Select sum(qty) 
                                        From serialtrans 
                                         where lid = p.lineID
                                               and isActive = '1'
                                               and fromModule = 'TI'
                                               and transNo = '" & Trim(Session("transNo")) & "'
                                      ),0)
                       End) as noOfSerial,
                       IFNULL(basedFrom, '') AS basedTransNo
                From trinl p
                Left Join Item I on p.itemcd = I.itmcode
                Left Outer Join itembranch b on i.itmcode=b.itemcode
                                            And b.brcode = p.brcode
                                            And b.warehouse = p.fromwarehouse
                where p.transno='" & Session("transNo") & "' "
            strSQL = strSQL & "Order by p.dtAdded desc "
        End If
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()


        Dim iTotalQty As Double = 0
        Dim irow As Integer = 0
        ' irow indexes gvList.Rows in step with dt because the grid was just bound to this table
        ' in the same order.
        For Each rw In dt.Rows
            iTotalQty += CDbl(rw("qty"))
            ' Every row overwrites the warehouse selections, so the last row's pair remains
            ' selected.
            cboFromWarehouse.SelectedValue = rw("fromwarehouse")
            cboToWarehouse.SelectedValue = rw("wrhse")

            ' Example: a serial-managed line with qty 3 and picks summing 2 is shown light yellow;
            ' once the picks sum to 3 it turns white. Lines managed by 'None' keep their default
            ' colour.
            If UCase(rw("manageItemBy")) <> "NONE" Then
                If CDbl(rw("qty")) <> CDbl(rw("noOfSerial")) Then
                    gvList.Rows(irow).BackColor = System.Drawing.Color.LightYellow
                Else
                    gvList.Rows(irow).BackColor = System.Drawing.Color.White
                End If
            End If

            irow += 1
        Next
        ' Six decimals matter here because btnPost parses this label back with CDbl to store the
        ' header total.
        lblTotalQty.Text = FormatNumber(iTotalQty, 6)

        ' Once any line exists the warehouse pair is locked. This keeps later additions on the
        ' same source and destination that btnSearchItem filtered on.
        If dt.Rows.Count > 0 Then
            cboFromWarehouse.Enabled = False
            cboToWarehouse.Enabled = False
        End If

        ' Columns 5 and 6 are addressed by position, so reordering grid columns in the markup
        ' changes what these lines show or hide.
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

    Sub ViewData()
        Dim dbase As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""

        ' Loads header values for the number in txtTransNo from trinh, using only the first
        ' matching row. Of the nullable columns, only documentDate is checked for DBNull before
        ' use.
        strSQL = "select
                    transno,
                    brcode,
                    status,
                    transDate,
                    tobrncd,
                    tobrnnm,
                    remarks,
                    ttlqty,
                    nobox,
                    documentDate,
                    ifnull(fromwarehouse,'') as fromwarehouse,
                    ifnull(towarehouse,'') as towarehouse,
                    prfNo
                From trinh
                Where transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))

        For Each rw In dt.Rows
            cboFromWarehouse.SelectedValue = rw("fromwarehouse")
            cboToWarehouse.SelectedValue = rw("towarehouse")

            txtTransDate.Text = Format(CDate(rw("transDate")), "MM/dd/yyyy")

            txtRemarks.Text = rw("remarks")

            txtNoofBox.Text = rw("nobox")

            txtPrfNo.Text = rw("prfNo")

            If Not IsDBNull(rw("documentDate")) Then
                txtDocumentDate.Text = Format(CDate(rw("documentDate")), "MM/dd/yyyy")
            End If

            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets header inputs. The warehouse lists fall back to their blank first entry and the
    ''' counts to "0".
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
    ''' Toggles only the header inputs; the transaction number and the grid have their own enabling
    ''' code.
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
    ''' Posts the draft in stages. It needs a clearing warehouse and a passing ValidateFields, then
    ''' picks a number unused in trinh. In one ReadCommitted transaction it writes the header,
    ''' stamps lines and serial rows, and moves each line's stock from the clearing warehouse into
    ''' the destination, with movement records. Any exception rolls all of it back and shows the
    ''' message.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim dbase As New BasePage
        Dim mIntransitWarehouse As String
        ' Stock is taken from this clearing warehouse, not from the source warehouse chosen on the
        ' form. Without one, the post stops before any write.
        mIntransitWarehouse = GetIntransitWarehouse()
        If Trim(mIntransitWarehouse) = "" Then
            ShowPopupMessage("Please assign a clearing warehouse first before you can process this document.", "Clearing wrehouse required!")
            Return
        End If

        If ValidateFields() = True Then
            Dim strSQL As String = ""
            Dim dt As New DataTable
            Dim mNoMatch As Boolean = True

            ' Retries until txtTransNo is free: a taken number is replaced by GenerateNewTransNo
            ' and checked again. The loop stops after the first free number, whether the
            ' transaction then commits or rolls back, because mNoMatch is already False.
            Do While mNoMatch = True
                strSQL = "Select * From trinh where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
                dt = dbase.GetSQLQuery(strSQL, Session("dbName"))
                If dt.Rows.Count > 0 Then
                    mNoMatch = True
                    txtTransNo.Text = GenerateNewTransNo()
                Else
                    mNoMatch = False

                    Dim con As New MySqlConnection
                    Dim cmd As New MySqlCommand
                    Dim adapter As New MySqlDataAdapter
                    Dim ds As New DataSet

                    con = dbase.GetConnection(Session("dbName"))
                    con.Open()
                    Dim sqlTran As MySqlTransaction
                    ' Every write and read below goes through cmd on this connection and
                    ' transaction. Later reads therefore see the uncommitted earlier writes of
                    ' this same post.
                    sqlTran = con.BeginTransaction(IsolationLevel.ReadCommitted)

                    With cmd
                        .Connection = con
                        .Transaction = sqlTran
                    End With

                    Try
                        ' The header is stored directly as 'Posted', with dates converted from the
                        ' form text to yyyy-MM-dd. tobrncd and tobrnnm take the current branch
                        ' code and name. The total comes from lblTotalQty, which PopulateItems
                        ' formatted to six decimals.
                        strSQL = "Insert Into trinh (
                                         transno, 
                                         brcode, 
                                         status, 
                                         transDate,
                                         documentDate, 
                                         tobrncd, 
                                         tobrnnm, 
                                         fromwarehouse,
                                         towarehouse,
                                         remarks, 
                                         ttlqty, 
                                         nobox,
                                         prfNo 
                                 ) Values ( 
                                          '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', 
                                          '" & Session("brcode") & "', 
                                          'Posted', 
                                          '" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "',
                                          '" & Format(CDate(txtDocumentDate.Text), "yyyy-MM-dd") & "', 
                                          '" & Session("brcode") & "', 
                                          '" & Session("brnme") & "', 
                                          '" & MySqlHelper.EscapeString(cboFromWarehouse.SelectedValue) & "',
                                          '" & MySqlHelper.EscapeString(cboToWarehouse.SelectedValue) & "',
                                          '" & MySqlHelper.EscapeString(Trim(txtRemarks.Text)) & "', 
                                          '" & CDbl(lblTotalQty.Text) & "', 
                                          '" & CDbl(txtNoofBox.Text) & "',
                                          '" & MySqlHelper.EscapeString(Trim(txtPrfNo.Text)) & "' 
                                  ) "
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        'update the transID
                        strSQL = "Update trinl i Left Join troutln t on i.basedLineID=t.troutln 
                                        set 
                                        i.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "',
                                        i.lnstatus='Posted',
                                        t.lnstatus='Received'
                                        where i.transno=''
                                        and i.lnstatus=''
                                        and i.brcode='" & Session("brcode") & "'
                                        and i.usercd='" & Session("usercd") & "'"
                        ' Stamps the user's draft lines with the number and 'Posted'. Through
                        ' basedLineID it marks the matching source lines in troutln as 'Received',
                        ' so btnSearchItem stops offering them. Lines with no matching troutln row
                        ' are still stamped because of the LEFT JOIN.
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        'update the transID
                        strSQL = "Update serialtrans 
                                        set 
                                        transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'
                                        where transno=''
                                        and fromModule = 'TI'
                                        and isActive = '1'
                                        and addedByUser='" & Session("usercd") & "'"
                        ' Moves this user's active, unposted TI serial picks onto the number.
                        ' Their lid values still point at the trinl lines that now carry it.
                        cmd.CommandText = strSQL
                        cmd.CommandType = CommandType.Text
                        cmd.ExecuteNonQuery()

                        Dim mBranch As String = Session("brcode")

                        ''insert the transitem and itembranch
                        Dim dtTrans As New DataTable
                        Dim mOldQty As Double = 0
                        ' Rereads the just-stamped lines with the clearing warehouse's current
                        ' on-hand for each item, or 0 when no row exists. ManageItemBy defaults to
                        ' 'NONE' when the item is not found.
                        strSQL = " Select ifnull(o.stat,0) as stat,
                                         t.lineID as troutln,
                                         ifnull(i.itmnme,'') as itemname,
                                         ifnull(i.ManageItemBy,'NONE') as ManageItemBy,
                                         ifnull(o.onhand,0) as onhand,
                                         t.qty,
                                         t.itemcd as itemcode 
                                     From trinl t 
                                     Left Join itembranch o on t.itemcd=o.itemcode and o.brcode='" & Session("brcode") & "' and o.warehouse='" & mIntransitWarehouse & "' 
                                     Left outer Join Item i on t.itemcd=i.itmcode 
                                     where t.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' "
                        strSQL = strSQL & "       and t.brcode='" & Session("brcode") & "'"
                        cmd.CommandText = strSQL
                        ' The 360-second timeout stays on cmd, so it also applies to every later
                        ' command in this post.
                        cmd.CommandTimeout = 360
                        adapter = New MySqlDataAdapter(cmd)
                        adapter.Fill(ds)
                        dtTrans = ds.Tables(0)

                        For Each rw In dtTrans.Rows
                            ' Example: clearing on-hand 10 and line qty 4 give a movement row with
                            ' OutQty 4, beginQty 10 and endQty 6. The update below then lowers
                            ' itemBranch there by 4.
                            mOldQty = rw("onhand")
                            ' Outgoing movement at the clearing warehouse. Unit price is 0, the
                            ' serial number is empty, and lineID takes the trinl line ID selected
                            ' under the alias troutln.
                            strSQL = "Insert Into InventoryMovement (
                                            itemcode,
                                            itemname,
                                            fromModule,
                                            transno,
                                            lineID,
                                            InQty,
                                            OutQty,
                                            unitPrice,
                                            CurrencyCode,
                                            serialNo,
                                            warehouseCode,
                                            dtAdded,
                                            addedByUser,
                                            beginQty,
                                            endQty
                                            ) Values (
                                            '" & Replace(Trim(rw("itemcode")), "'", "''") & "',
                                            '" & Replace(Trim(rw("itemname")), "'", "''") & "',
                                            'TI',
                                            '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',
                                            '" & rw("troutln") & "', 
                                            '0', 
                                            '" & CDbl(rw("qty")) & "', 
                                            '0', 
                                            'PHP', 
                                            '', 
                                            '" & Replace(Trim(mIntransitWarehouse), "'", "''") & "', 
                                            now(), 
                                            '" & Session("usercd") & "', 
                                            '" & mOldQty & "', 
                                            '" & (mOldQty - CDbl(rw("qty"))) & "' 
                                            )    "
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()


                            ' Lowers on-hand in the clearing warehouse for this branch by the line
                            ' quantity, matching the endQty just recorded.
                            strSQL = "Update itemBranch Set 
                                            onHand = (onhand - " & rw("qty") & ") 
                                            where itemCode = '" & Replace(rw("itemcode"), "'", "''") & "' 
                                            and brcode = '" & Session("brcode") & "'
                                            and warehouse = '" & mIntransitWarehouse & "'"
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()


                            Dim dtTrans1 As New DataTable
                            Dim dsTrans1 As New DataSet
                            mOldQty = 0
                            ' Reads destination on-hand for the item. mOldQty was reset to 0 just
                            ' above, so a missing row gives a begin quantity of 0.
                            strSQL = " Select itemcode, 
                                        ifnull(onhand,0) as onhand 
                                    From itembranch t 
                                    where itemcode='" & Replace(rw("itemcode"), "'", "''") & "' 
                                       and brcode='" & Replace(mBranch, "'", "''") & "'
                                       and warehouse = '" & MySqlHelper.EscapeString(cboToWarehouse.SelectedValue) & "'"
                            cmd.CommandText = strSQL
                            cmd.CommandTimeout = 360
                            adapter = New MySqlDataAdapter(cmd)
                            adapter.Fill(dsTrans1)
                            dtTrans1 = dsTrans1.Tables(0)

                            ' With no destination row, one is created holding the line quantity as
                            ' on-hand. Otherwise the quantity is added to the existing row; for
                            ' example, existing 7 plus qty 4 becomes 11.
                            If dtTrans1.Rows.Count = 0 Then
                                strSQL = "Insert into itemBranch ( itemcode, 
                                                      brcode, 
                                                      warehouse,
                                                      onHand,
                                                      isComitted,
                                                      onOrder,
                                                      stat 
                                                ) Values (
                                                '" & Replace(Trim(rw("itemcode")), "'", "''") & "', 
                                                '" & Replace(mBranch, "'", "''") & "',
                                                '" & Replace(cboToWarehouse.SelectedValue, "'", "''") & "', 
                                                '" & CDbl(rw("qty")) & "', 
                                                '0', 
                                                '0', 
                                                '1' 
                                ) "
                                cmd.CommandText = strSQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()
                            Else
                                ' Column 1 of the select is onhand, which becomes beginQty of the
                                ' incoming movement.
                                mOldQty = dtTrans1.Rows(0)(1)

                                strSQL = "Update itemBranch Set 
                                            onHand = (onhand + " & rw("qty") & ") 
                                        where itemCode = '" & Replace(rw("itemcode"), "'", "''") & "' 
                                           and brcode = '" & Replace(mBranch, "'", "''") & "'
                                           and warehouse = '" & MySqlHelper.EscapeString(cboToWarehouse.SelectedValue) & "'"
                                cmd.CommandText = strSQL
                                cmd.CommandType = CommandType.Text
                                cmd.ExecuteNonQuery()
                            End If

                            ' Incoming movement at the destination warehouse, mirroring the
                            ' outgoing one. For example, begin 7 and qty 4 record InQty 4 and
                            ' endQty 11.
                            strSQL = "Insert Into InventoryMovement (
                                             itemcode,
                                             itemname,
                                             fromModule,
                                             transno,
                                             lineID,
                                             InQty,
                                             OutQty,
                                             unitPrice,
                                             CurrencyCode,
                                             serialNo,
                                             warehouseCode,
                                             dtAdded,
                                             addedByUser,
                                             beginQty,
                                             endQty
                                             ) Values (
                                             '" & Replace(Trim(rw("itemcode")), "'", "''") & "',
                                             '" & Replace(Trim(rw("itemname")), "'", "''") & "',
                                             'TI',
                                             '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',
                                             '" & rw("troutln") & "', 
                                             '" & CDbl(rw("qty")) & "', 
                                             '0', 
                                             '0', 
                                             'PHP', 
                                             '', 
                                             '" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "', 
                                             now(), 
                                             '" & Session("usercd") & "', 
                                             '" & mOldQty & "', 
                                             '" & (mOldQty + CDbl(rw("qty"))) & "' 
                                         )    "
                            cmd.CommandText = strSQL
                            cmd.CommandType = CommandType.Text
                            cmd.ExecuteNonQuery()


                            ' Serial and batch items also move each picked serial between OSRI
                            ' rows. Each pick goes out of the clearing warehouse and into the
                            ' destination, with one serialbatchinventorymovement row per side.
                            If UCase(rw("ManageItemBy")) <> "NONE" Then
                                Dim dsSerial As New DataSet
                                Dim dtSerial As New DataTable
                                ' Reads the serial picks for this item and line that now carry the
                                ' new number.
                                strSQL = "Select serialNo, 
                                              itemcode,
                                              transID,
                                              expirationDate,
                                              qty,
                                              ifnull((select wrhse from arcreditmemol where invlID=S.lid),'') as wrhse
                                       From SerialTrans S 
                                       where itemcode='" & Replace(Trim(rw("itemcode")), "'", "''") & "'
                                          and LID = '" & rw("troutln") & "' "
                                strSQL = strSQL & "       and transNo ='" & Replace(Trim(txtTransNo.Text), "'", "''") & "'"
                                cmd.CommandText = strSQL
                                cmd.CommandTimeout = 360
                                adapter = New MySqlDataAdapter(cmd)
                                adapter.Fill(dsSerial)
                                dtSerial = dsSerial.Tables(0)

                                For Each roSerial In dtSerial.Rows
                                    Dim dtOldSerial As New DataSet
                                    Dim dtSerialBatch As New DataTable
                                    Dim mOldserBatQty As Double = 0
                                    ' Remaining quantity of this serial in the clearing warehouse.
                                    ' It becomes beginQty of the outgoing serial movement.
                                    strSQL = "Select serialNo, 
                                                  ifnull(remQty,0) as remQty 
                                           From OSRI  
                                           where itemcode='" & Replace(Trim(rw("itemcode")), "'", "''") & "' 
                                              and serialNo='" & Replace(Trim(roSerial("serialNo")), "'", "''") & "' 
                                              and warehouseCode ='" & Replace(Trim(mIntransitWarehouse), "'", "''") & "' "
                                    cmd.CommandText = strSQL
                                    cmd.CommandTimeout = 360
                                    adapter = New MySqlDataAdapter(cmd)
                                    adapter.Fill(dtOldSerial)
                                    dtSerialBatch = dtOldSerial.Tables(0)
                                    ' With no OSRI row in the clearing warehouse, one is created
                                    ' with qty equal to the pick and a negative remqty; for
                                    ' example, pick 3 gives qty 3, remqty -3, status '0'.
                                    ' sysserial receives the line ID. Expiration is copied when
                                    ' the pick has a valid date, otherwise NULL.
                                    If dtSerialBatch.Rows.Count = 0 Then
                                        Dim mExpDate As Nullable(Of Date)
                                        If IsDate(roSerial("expirationDate")) Then
                                            mExpDate = CDate(roSerial("expirationDate"))
                                        Else
                                            mExpDate = Nothing
                                        End If

                                        strSQL = "Insert Into osri (
                                                        itemCode,
                                                        sysserial,
                                                        serialno,
                                                        `status`,
                                                        brcode,
                                                        dtAdded,
                                                        isLayAway,
                                                        qty,
                                                        remqty,
                                                        warehousecode,
                                                        expirationDate
                                                        ) Values (
                                                            '" & Replace(Trim(rw("itemcode")), "'", "''") & "',
                                                            '" & Replace(Trim(rw("troutln")), "'", "''") & "',
                                                            '" & Replace(Trim(roSerial("serialNo")), "'", "''") & "',
                                                            '0',
                                                            '" & Session("brcode") & "', 
                                                           now(), 
                                                           '0', 
                                                           '" & CDbl(roSerial("qty")) & "', 
                                                           '" & -CDbl(roSerial("qty")) & "', 
                                                           '" & Replace(Trim(mIntransitWarehouse), "'", "''") & "', 
                                                          " & IIf(IsNothing(mExpDate), "null", "'" & Format(mExpDate, "yyyy-MM-dd") & "'") & " 
                                                      )    "
                                        cmd.CommandText = strSQL
                                        cmd.CommandType = CommandType.Text
                                        cmd.ExecuteNonQuery()
                                    Else
                                        mOldserBatQty = dtSerialBatch.Rows(0)(1)

                                        ' For an existing row, remQty drops by the pick and status
                                        ' becomes '1' only when the result is exactly 0. Example:
                                        ' remQty 5 with pick 5 gives remQty 0 and status '1'; pick
                                        ' 2 gives 3 and status '0'. PopulateSerialAndBatches only
                                        ' offers rows with status '0' and remqty above 0.
                                        strSQL = "Update OSRI set 
                                                `status`= (case (`remQty` - " & CDbl(roSerial("qty")) & ") when 0 then '1' else '0'  end), 
                                                `remQty`= (`remQty` - " & CDbl(roSerial("qty")) & ") 
                                          where itemcode='" & Replace(Trim(rw("itemcode")), "'", "''") & "' 
                                             and serialNo='" & Replace(Trim(roSerial("serialNo")), "'", "''") & "' 
                                             and warehouseCode ='" & Replace(Trim(mIntransitWarehouse), "'", "''") & "' "
                                        cmd.CommandText = strSQL
                                        cmd.CommandType = CommandType.Text
                                        cmd.ExecuteNonQuery()
                                    End If

                                    'insert to inventory movement
                                    strSQL = "Insert Into serialbatchinventorymovement (
                                                    itemcode,
                                                    itemname,
                                                    fromModule,
                                                    transno,
                                                    lineID,
                                                    InQty,
                                                    OutQty,
                                                    unitPrice,
                                                    CurrencyCode,
                                                    serialNo,
                                                    warehouseCode,
                                                    dtAdded,
                                                    addedByUser,
                                                    beginQty,
                                                    endQty
                                                    ) Values (
                                                    '" & Replace(Trim(rw("itemcode")), "'", "''") & "',
                                                    '" & Replace(Trim(rw("itemname")), "'", "''") & "',
                                                    'TI',
                                                    '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',
                                                    '" & rw("troutln") & "', 
                                                    '0', 
                                                    '" & CDbl(roSerial("qty")) & "', 
                                                    '0', 
                                                    'PHP', 
                                                    '" & Replace(Trim(roSerial("serialNo")), "'", "''") & "', 
                                                    '" & Replace(Trim(mIntransitWarehouse), "'", "''") & "', 
                                                    now(), 
                                                    '" & Session("usercd") & "', 
                                                    '" & mOldserBatQty & "', 
                                                    '" & (mOldserBatQty - CDbl(roSerial("qty"))) & "' 
                                                )    "
                                    ' Serial-level outgoing movement; for example, begin 5 and
                                    ' pick 2 record an end of 3. When the row was just created,
                                    ' begin is 0 and the end is negative.
                                    cmd.CommandText = strSQL
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()


                                    Dim dtOldSerial1 As New DataSet
                                    Dim dtSerialBatch1 As New DataTable
                                    mOldserBatQty = 0
                                    ' Same lookup for the destination warehouse. mOldserBatQty was
                                    ' reset just above, so a missing row starts from 0.
                                    strSQL = "Select serialNo, 
                                                  ifnull(remQty,0) as remQty 
                                           From OSRI  
                                           where itemcode='" & Replace(Trim(rw("itemcode")), "'", "''") & "' 
                                              and serialNo='" & Replace(Trim(roSerial("serialNo")), "'", "''") & "' 
                                              and warehouseCode ='" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "' "
                                    cmd.CommandText = strSQL
                                    cmd.CommandTimeout = 360
                                    adapter = New MySqlDataAdapter(cmd)
                                    adapter.Fill(dtOldSerial1)
                                    dtSerialBatch1 = dtOldSerial1.Tables(0)
                                    ' A missing destination row is created with qty and remqty
                                    ' both equal to the pick and status '0'. This makes the serial
                                    ' available there.
                                    If dtSerialBatch1.Rows.Count = 0 Then
                                        Dim mExpDate As Nullable(Of Date)
                                        If IsDate(roSerial("expirationDate")) Then
                                            mExpDate = CDate(roSerial("expirationDate"))
                                        Else
                                            mExpDate = Nothing
                                        End If

                                        strSQL = "Insert Into osri (
                                                        itemCode,
                                                        sysserial,
                                                        serialno,
                                                        `status`,
                                                        brcode,
                                                        dtAdded,
                                                        isLayAway,
                                                        qty,
                                                        remqty,
                                                        warehousecode,
                                                        expirationDate
                                                        ) Values (
                                                            '" & Replace(Trim(rw("itemcode")), "'", "''") & "',
                                                            '" & Replace(Trim(rw("troutln")), "'", "''") & "',
                                                            '" & Replace(Trim(roSerial("serialNo")), "'", "''") & "',
                                                            '0',
                                                            '" & Session("brcode") & "', 
                                                           now(), 
                                                           '0', 
                                                           '" & CDbl(roSerial("qty")) & "', 
                                                           '" & CDbl(roSerial("qty")) & "', 
                                                           '" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "', 
                                                          " & IIf(IsNothing(mExpDate), "null", "'" & Format(mExpDate, "yyyy-MM-dd") & "'") & " 
                                              )    "
                                        cmd.CommandText = strSQL
                                        cmd.CommandType = CommandType.Text
                                        cmd.ExecuteNonQuery()
                                    Else
                                        mOldserBatQty = dtSerialBatch1.Rows(0)(1)

                                        ' For an existing destination row, remQty grows by the
                                        ' pick. Status is '1' only if the sum is exactly 0, for
                                        ' example remQty -2 plus pick 2.
                                        strSQL = "Update OSRI set 
                                                `status`= (case (`remQty` + " & CDbl(roSerial("qty")) & ") when 0 then '1' else '0'  end), 
                                                `remQty`= (`remQty` + " & CDbl(roSerial("qty")) & ") 
                                          where itemcode='" & Replace(Trim(rw("itemcode")), "'", "''") & "' 
                                             and serialNo='" & Replace(Trim(roSerial("serialNo")), "'", "''") & "' 
                                             and warehouseCode ='" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "' "

                                        cmd.CommandText = strSQL
                                        cmd.CommandType = CommandType.Text
                                        cmd.ExecuteNonQuery()
                                    End If

                                    ' Incoming serial movement at the destination; for example,
                                    ' begin 1 and pick 2 record an end of 3.
                                    strSQL = "Insert Into serialbatchinventorymovement (
                                                    itemcode,
                                                    itemname,
                                                    fromModule,
                                                    transno,
                                                    lineID,
                                                    InQty,
                                                    OutQty,
                                                    unitPrice,
                                                    CurrencyCode,
                                                    serialNo,
                                                    warehouseCode,
                                                    dtAdded,
                                                    addedByUser,
                                                    beginQty,
                                                    endQty
                                                    ) Values (
                                                    '" & Replace(Trim(rw("itemcode")), "'", "''") & "',
                                                    '" & Replace(Trim(rw("itemname")), "'", "''") & "',
                                                    'TI',
                                                    '" & Replace(Trim(txtTransNo.Text), "'", "''") & "',
                                                    '" & rw("troutln") & "', 
                                                    '" & CDbl(roSerial("qty")) & "', 
                                                    '0', 
                                                    '0', 
                                                    'PHP', 
                                                    '" & Replace(Trim(roSerial("serialNo")), "'", "''") & "', 
                                                    '" & Replace(Trim(cboToWarehouse.SelectedValue), "'", "''") & "', 
                                                    now(), 
                                                    '" & Session("usercd") & "', 
                                                    '" & mOldserBatQty & "', 
                                                    '" & (mOldserBatQty + CDbl(roSerial("qty"))) & "' 
                                                )    "
                                    cmd.CommandText = strSQL
                                    cmd.CommandType = CommandType.Text
                                    cmd.ExecuteNonQuery()
                                Next
                            End If
                        Next

                        ' Commit happens only after every line and serial has been written. The
                        ' connection is then closed.
                        sqlTran.Commit()
                        adapter.Dispose()
                        cmd.Dispose()
                        con.Close()

                        ' Switches the page to the posted view for the new number using the same
                        ' steps as LoadData's posted branch. Session("transNo") must be set first
                        ' because GetPrintLayout and PopulateItems read it.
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

                        Dim btnAdd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
                        If Not IsNothing(btnAdd) Then
                            btnAdd.Visible = True
                        End If

                        btnApplyChanges.Enabled = False
                        btnEditList.Enabled = False

                        PopulateItems()
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                    Catch ex As Exception
                        ' A failure undoes the header, the stamps and the stock changes together,
                        ' so the draft lines stay unstamped for another attempt. Single quotes are
                        ' stripped from the error text before it reaches the popup.
                        sqlTran.Rollback()
                        adapter.Dispose()
                        cmd.Dispose()
                        con.Close()
                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try

                End If
            Loop
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Checks header dates, warehouses and lines before posting. It shows one popup and returns
    ''' False at the first problem found.
    ''' </summary>
    Function ValidateFields() As Boolean
        If Not IsDate(txtTransDate.Text) Then
            ShowPopupMessage("Please enter a valid transaction date.", "Invalid Entry!")
            Return False
        Else
            ' DateDiff gives today minus the entered date in days. A date of tomorrow gives -1 and
            ' is rejected; today gives 0 and passes.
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

        ' A non-numeric box count is replaced by "0" rather than rejected, so btnPost's CDbl on it
        ' succeeds.
        If Not IsNumeric(txtNoofBox.Text) Then
            txtNoofBox.Text = "0"
        End If

        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim dbase As New BasePage

        ' Reads the lines to be posted: the user's draft lines in this branch, or the lines of the
        ' number held in Session.
        If Session("transNo") = "" Then
            strSQL = "select p.lineID, 
                       p.serNo,
                       p.itemcd, 
                        p.itemnm, 
                        p.qty,
                        i.manageItemBy
                From trinl p
                Left Join Item I on p.itemcd = I.itmcode
                where transno=''
                       and brcode='" & Session("brcode") & "'"
            strSQL = strSQL & "       and usercd='" & Session("usercd") & "'"
        Else
            strSQL = "select p.lineID, 
                       p.serNo,
                       p.itemcd, 
                        p.itemnm, 
                        p.qty,
                        i.manageItemBy
                From trinl p
                Left Join Item I on p.itemcd = I.itmcode
                where transno='" & Session("transNo") & "' "
        End If
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))
        ' Posting with no lines is refused.
        If dt.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        Else
            For Each rw In dt.Rows
                'validate that if the item is a serialized or batched items then they
                'should have serial no or batch no specified
                If UCase(rw("manageItemBy")) <> "NONE" Then
                    Dim dtSerialBatch As New DataTable
                    Dim dtTrn As New DataTable

                    ' The aggregate returns a single row holding the sum of active TI picks for
                    ' this line and user. That sum must be nonzero and equal to the line qty; for
                    ' example, qty 3 with picks summing 2 fails with the not-equal message.
                    strSQL = "select ifnull(sum(qty),0) as serialCount
                                From serialtrans p 
                               where p.transno='" & Session("transNo") & "' "
                    strSQL = strSQL & "       and p.isActive = '1' "
                    strSQL = strSQL & "       and p.fromModule = 'TI' "
                    strSQL = strSQL & "       and p.LID = '" & rw("lineID") & "' "
                    strSQL = strSQL & "       and p.itemcode ='" & Replace(rw("itemcd"), "'", "''") & "' "
                    strSQL = strSQL & "       and p.addedByUser='" & Session("usercd") & "' "
                    dtSerialBatch = dbase.GetSQLQuery(strSQL, Session("dbName"))

                    If dtSerialBatch.Rows.Count > 0 Then
                        For Each roSerialBatch In dtSerialBatch.Rows
                            If CDbl(roSerialBatch("serialCount")) = 0 Then
                                ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                                Return False
                            Else
                                If CDbl(roSerialBatch("serialCount")) <> CDbl(rw("qty")) Then
                                    ShowPopupMessage("The serial/batch no entered is not equal to the qty of item.", "Serial/batch no not equal to item qty")
                                    Return False
                                End If
                            End If
                        Next

                        'validate that the serial/batch no checked if have no in the masterfile
                        strSQL = "select itemCode, serialNo
                                From serialtrans p 
                               where p.transno='" & Session("transNo") & "' "
                        strSQL = strSQL & "       and p.isActive = '1' "
                        strSQL = strSQL & "       and p.fromModule = 'TI' "
                        strSQL = strSQL & "       and p.LID = '" & rw("lineID") & "' "
                        strSQL = strSQL & "       and p.itemcode ='" & Replace(rw("itemcd"), "'", "''") & "' "
                        strSQL = strSQL & "       and p.addedByUser='" & Session("usercd") & "' "
                        dtTrn = dbase.GetSQLQuery(strSQL, Session("dbName"))

                        ' Each picked serial must already exist in OSRI for the item, in any
                        ' warehouse. The first one missing stops validation, and the message names
                        ' that serial and item.
                        For Each roTrn In dtTrn.Rows
                            Dim dtOSRI As New DataTable
                            strSQL = "select serialNo From OSRI where itemcode ='" & Replace(rw("itemcd"), "'", "''") & "'
                                       and serialNo ='" & MySqlHelper.EscapeString(CStr(roTrn("serialNo"))) & "' "
                            dtOSRI = dbase.GetSQLQuery(strSQL, Session("dbName"))

                            If dtOSRI.Rows.Count = 0 Then
                                ShowPopupMessage("Serial no " & roTrn("serialNo") & " does not exists for item " & rw("itemnm") & ". Kindly double check if this is correct.", "Serial no does not exists")
                                Return False
                            End If
                        Next
                    Else
                        ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                        Return False
                    End If
                End If
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the code of the first active warehouse flagged clearingWhse 'Y' as the query returns
    ''' it, or an empty string when there is none. There is no ORDER BY, so with several flagged
    ''' warehouses the database decides which comes first.
    ''' </summary>
    Function GetIntransitWarehouse() As String
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim mIntransitWarehouse As String = ""
        Dim dbase As New BasePage

        strSQL = "SELECT  warehouseCode FROM warehouse where clearingWhse='Y' and isactive='1' "
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))
        For Each rw In dt.Rows
            mIntransitWarehouse = rw("warehouseCode")
            Return mIntransitWarehouse
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Next number for the branch. It takes the numeric value of the last six characters of every
    ''' trinh number in the branch, adds one and pads to six digits; a highest suffix of 000042
    ''' gives "TI-" &amp; brcode &amp; "-000043", and no documents give 000001. The number is read
    ''' but not reserved.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim mNewNo As Long = 0
        Dim dbase As New BasePage

        strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans FROM trinh where brcode='" & Session("brcode") & "'"
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))
        For Each rw In dt.Rows
            mNewNo = rw("MaxTrans")
            Exit For
        Next

        Return "TI" & "-" & Session("brcode") & "-" & (mNewNo + 1).ToString.PadLeft(6, "0"c)
    End Function

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("TransferInListForm.aspx")
    End Sub

    ''' <summary>
    ''' Called from a LinkButton whose CommandArgument holds the line ID. It deletes that trinl line
    ''' and its TI serial picks for the current number, which is empty for drafts. It then saves the
    ''' header inputs and reloads via redirect, so LoadData and GetSession rebuild the page.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim strSQL As String = ""
        Dim dbase As New BasePage
        Dim strLineID As String = (TryCast(sender, LinkButton)).CommandArgument

        strSQL = "Delete From trinl Where `lineID`='" & Replace(Trim(strLineID), "'", "''") & "' "
        dbase.RunSQL(strSQL, Session("dbName"))

        strSQL = "Delete From serialtrans Where `LID`='" & Replace(Trim(strLineID), "'", "''") & "'
                       and fromModule = 'TI'
                       and transno = '" & Session("transno") & "' "
        dbase.RunSQL(strSQL, Session("dbName"))

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Registers a call to the client-side AlertMessage function with both strings
    ''' JavaScript-encoded. With the fixed key "Alert", a second registration in the same request is
    ''' ignored, so only the first message of a request shows.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" & HttpUtility.JavaScriptStringEncode(messageHeading) & "', '" & HttpUtility.JavaScriptStringEncode(message) & "');", True)
    End Sub

    ''' <summary>
    ''' Starts a new draft from the posted view. It clears the mode flag and the saved header
    ''' values, reloads the user's draft lines, then resets the header. ClearFields runs after
    ''' PopulateItems, so the total label and the warehouse lists end up reset even when older draft
    ''' lines are listed. The document date is left blank here.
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

        Dim btnAdd As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAdd) Then
            btnAdd.Visible = False
        End If

        btnApplyChanges.Enabled = True
        btnEditList.Enabled = False
    End Sub

    ''' <summary>
    ''' Blanks every header value SaveSession stores, plus tobrcode. With transdate blank,
    ''' GetSession restores nothing afterwards.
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

    Sub GetSession()
        ' Restoring happens only when a valid transaction date was saved, which serves as the sign
        ' that SaveSession ran for this draft.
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
    ''' Stores header inputs in Session just before a redirect so GetSession can restore them.
    ''' tobrcode is set only by SaveSessionWeb.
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
    ''' Page method callable from client script with session access. It stores four header values
    ''' without touching any controls and returns "Saved". Box count and PRF number are stored
    ''' untrimmed.
    ''' </summary>
    <WebMethod(EnableSession:=True)> _
    Public Shared Function SaveSessionWeb(ByVal tobrcode As String, ByVal remarks As String, ByVal noofboxes As String, ByVal prfNo As String) As String
        HttpContext.Current.Session("tobrcode") = Trim(tobrcode)
        HttpContext.Current.Session("remarks") = Trim(remarks)
        HttpContext.Current.Session("noofboxes") = noofboxes
        HttpContext.Current.Session("prfNo") = prfNo

        Return "Saved"
    End Function

    ''' <summary>
    ''' Finds troutln lines not yet 'Received' whose source and destination warehouses match the
    ''' current selections. Results are limited to inventory items whose name or code contains the
    ''' search text, and the search popup is then opened.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim dbase As New BasePage
        Dim strSQL As String = ""

        strSQL = "select i.itmnme, 
                       i.itmcode, 
                       t.transNo, 
                       t.qty,
                       t.troutln
                From  troutln t
                Left Join Item i on t.itemcd=i.itmcode
                where (i.itmnme like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' 
                       or i.itmcode LIKE '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%')
                       and t.lnstatus <> 'Received'
                       and t.fromWarehouse = '" & MySqlHelper.EscapeString(cboFromWarehouse.SelectedValue) & "'
                       and t.wrhse = '" & MySqlHelper.EscapeString(cboToWarehouse.SelectedValue) & "'
                       and i.invntItem = 1 
             Order by i.itmnme "
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Used when paging the search grid. It searches the Item table by name only for active
    ''' inventory items, so pages after the first come from this query rather than from the troutln
    ''' search.
    ''' </summary>
    Sub PopulateSearchItem(sSearch As String)
        Dim dt As New DataTable
        Dim dbase As New BasePage
        Dim strSQL As String = ""

        strSQL = "select itmnme, 
                       itmcode
                From Item i
                where itmnme like '%" & MySqlHelper.EscapeString(Trim(sSearch).Replace("\", "\\")) & "%'
                   and ( (i.invntItem = 1 and i.isActive=1) 
                         ) 
                 Order by itmnme "
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))

        gvItemList.DataSource = dt
        gvItemList.DataBind()
    End Sub

    ''' <summary>
    ''' Opens the serial or batch popup for the clicked line. Cells are read by position: 1 item
    ''' code, 2 name, 7 management mode, 9 source number. Lines managed by 'NONE' and lines without
    ''' a numeric qty are refused with a message.
    ''' </summary>
    Protected Sub OnSelectedTransferItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        Dim mItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim mItemName As String = gvList.SelectedRow.Cells(2).Text
        Dim mManageItemBy As String = UCase(gvList.SelectedRow.Cells(7).Text)
        Dim mBasedFromTransNo As String = UCase(gvList.SelectedRow.Cells(9).Text)
        Dim txtQty As TextBox = TryCast(gvList.SelectedRow.Cells(0).FindControl("txtItemQty"), TextBox)
        Dim lblLineID As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblLineID"), Label)
        Dim mLineID As String = lblLineID.Text

        If mManageItemBy = "NONE" Then
            ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")
            Return
        End If

        If Not IsNumeric(txtQty.Text) Then
            ShowPopupMessage("Kindly add a valid qty first before adding a serial/batch.", "Qty not valid")
            Return
        End If

        txtItemCodePop.Text = mItemCode
        txtItemNamePop.Text = mItemName
        txtItemQtyPop.Text = txtQty.Text
        txtItemLineID.Text = mLineID
        PopulateSerialAndBatches(mItemCode, Session("transNo"), mManageItemBy, mLineID, mBasedFromTransNo)

        ' The popup is shown by client script registered here, after its fields and grid have been
        ' filled on the server.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

    ''' <summary>
    ''' Changing pages rebinds the grid and registers the script that reopens the search popup on
    ''' the client.
    ''' </summary>
    Protected Sub OnPageIndexChanging(sender As Object, e As GridViewPageEventArgs)
        gvItemList.PageIndex = e.NewPageIndex
        PopulateSearchItem(Trim(txtSearchItem.Text))
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Lists TI serial rows for an item and number. Column 2 is visible only for drafts. The add
    ''' button is disabled once the row count equals the popup qty, for example 3 rows for qty 3.
    ''' </summary>
    Sub PopulateSerial(mTransNo As String, mItemCode As String)
        Dim dt As New DataTable
        Dim dbase As New BasePage
        Dim strSQL As String = ""

        strSQL = "select serialNo, 
                       date_format(expirationdate,'%m/%d/%Y') as expirationdate
                From serialtrans 
                where itemcode = '" & Replace(mItemCode, "'", "''") & "'
                   and isActive = '1'
                   and fromModule = 'TI'
                   and transNo = '" & Trim(mTransNo) & "'
                Order by serialNo, dtAdded"
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))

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
    ''' Fills the serial or batch popup grid. For drafts it offers open OSRI rows with stock in the
    ''' clearing warehouse, each with its remaining quantity net of other unposted picks and this
    ''' line's current pick. For posted numbers it lists the line's stored picks read-only. It then
    ''' ticks the rows that have a pick and totals them.
    ''' </summary>
    Sub PopulateSerialAndBatches(mItemCode, mTransNo, mManageItemBy, lineID, basedTransNo)
        Dim dt As New DataTable
        Dim dbase As New BasePage
        Dim strSQL As String = ""
        Dim wheClause As String = ""

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        If Trim(mTransNo) = "" Then
            ' When the line came from a source document, only serials recorded on that document's
            ' TO rows in serialtrans are offered.
            If Trim(basedTransNo) <> "" Then
                wheClause = " and serialNo in (Select serialNo 
                                  From serialtrans 
                                   where itemcode = '" & Replace(mItemCode, "'", "''") & "'
                                          and isActive = '1'
                                          and fromModule = 'TO'
                                          /*and ifNull(remqty, 0) > 0*/
                                          and transNo = '" & MySqlHelper.EscapeString(Trim(basedTransNo)) & "'
                                  )  /*AND serialNo LIKE '" & Replace(Trim(txtSearch.Text), "*", "") & "'*/ "
            End If
            ' remqty is the OSRI remaining quantity minus unposted picks of the same serial by any
            ' other line or module; qty is this line's own unposted pick. Example: remqty 10 with
            ' 3 held by another draft and 2 by this line shows remqty 7 and qty 2, so this line
            ' may pick up to 7.
            strSQL = "select serialNo, 
                       date_format(expirationdate,'%m/%d/%Y') as expirationdate,
                       (ifNull(remqty, 0) - ifnull((Select sum(qty) 
                               From serialtrans 
                                where itemCode = O.itemCode
                                  and serialNo = O.serialNo
                                  and isActive = '1'
                                  and transNo = ''
                                  and not (ifnull(fromModule, '') = 'TI' and ifnull(lid, '') = '" & Replace(lineID, "'", "''") & "')
                              ),0)) as remqty,
                       ifNull((Select sum(qty) 
                               From serialtrans 
                                where lid = '" & Replace(lineID, "'", "''") & "'
                                  and itemCode = O.itemCode
                                  and serialNo = O.serialNo
                                  and isActive = '1'
                                  and fromModule = 'TI'
                                  and transNo = ''
                              ), 0) as qty
                From OSRI O
                where itemcode = '" & Replace(mItemCode, "'", "''") & "'
                   and `warehousecode` = '" & GetIntransitWarehouse() & "'
                   and `status` = '0'
                   and  ifNull(remqty, 0) > 0 " & wheClause & "Order by expirationdate, dtAdded"
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else
            ' The posted view shows the stored picks, including the remQty saved when each pick
            ' was made. The add button is hidden and the grid disabled.
            strSQL = "select serialNo, 
                       date_format(expirationdate,'%m/%d/%Y') as expirationdate,
                       ifNull(remqty, 0) as remqty,
                       ifNull(qty, 0) as qty
                From serialtrans 
                where LID = '" & Replace(lineID, "'", "''") & "'
                   and isActive = '1'
                   and fromModule = 'TI'
                   and transNo = '" & Trim(mTransNo) & "'
                Order by serialNo, dtAdded"
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If

        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))

        gvSerial.DataSource = dt
        gvSerial.DataBind()

        Dim mTotalSelected As Double = 0
        ' Pick quantities are read from the txtSelected box in cell 4. Rows above 0 are ticked and
        ' added to the total shown in lblTotalSelected.
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim mSelected As String = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox).Text

                If CDbl(mSelected) > 0 Then
                    Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                    chkRow.Checked = True
                    mTotalSelected += CDbl(mSelected)
                End If

                Dim txtSelected As TextBox = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox)
                ' Serial items always move one unit per serial, so their box is locked. Batch
                ' items allow a typed quantity.
                If UCase(mManageItemBy) = "SERIAL" Then
                    txtSelected.Enabled = False
                Else
                    If UCase(mManageItemBy) = "BATCH" Then
                        txtSelected.Enabled = True
                    End If
                End If
            End If
        Next
        lblTotalSelected.Text = FormatNumber(mTotalSelected, 6)
    End Sub

    ''' <summary>
    ''' Validates the ticked rows, then replaces this user's unposted picks for the line. Each row's
    ''' quantity (1 for serial items) must not exceed its remaining quantity, and the total must
    ''' equal the line qty exactly. Example: line qty 5 with picks 2 and 3 passes, 2 and 2 gives
    ''' "not Equal", 3 and 3 gives "Over Selected".
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        lblSerialPopStat.Text = ""
        Dim mTotalSelected As Double = 0
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                Dim mSerialNo As String
                Dim mMaxQty As String
                Dim txtSelected As TextBox
                Dim mSelectedQty As String

                If chkRow.Checked = True Then
                    mSerialNo = row.Cells(1).Text
                    ' Cell 3 shows the net remaining quantity computed by
                    ' PopulateSerialAndBatches, which is this row's upper limit.
                    mMaxQty = row.Cells(3).Text
                    txtSelected = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox)

                    mSelectedQty = ""
                    If txtSelected.Enabled = True Then
                        mSelectedQty = txtSelected.Text
                    Else
                        mSelectedQty = "1"
                    End If

                    'validate that it is numeric
                    If Not IsNumeric(mSelectedQty) Then
                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & mSerialNo
                        ' Each failure reopens the popup so the message in lblSerialPopStat is
                        ' visible. Nothing has been written to the database at this point.
                        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Return
                    End If

                    If CDbl(mSelectedQty) > CDbl(mMaxQty) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & mSerialNo & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Return
                    Else
                        mTotalSelected += CDbl(mSelectedQty)
                    End If
                End If
            End If
        Next
        lblTotalSelected.Text = FormatNumber(mTotalSelected, 6)

        If mTotalSelected = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Return
        Else
            If mTotalSelected > CDbl(txtItemQtyPop.Text) Then
                lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
                ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                Return
            Else
                If mTotalSelected <> CDbl(txtItemQtyPop.Text) Then
                    lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
                    ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                    Return
                End If
            End If
        End If

        Dim mDt As New DataTable
        Dim dbase As New BasePage
        Dim strSQL As String = ""

        ' With validation passed, the old unposted picks for this item, line and user are removed
        ' before the new set is inserted. This keeps earlier picks from being counted twice.
        strSQL = "Delete From serialtrans 
                        Where itemcode = '" & Replace(txtItemCodePop.Text, "'", "''") & "'
                           and lid = '" & MySqlHelper.EscapeString(txtItemLineID.Text) & "'
                           and addedByUser = '" & Session("usercd") & "' "
        strSQL = strSQL & "   and isActive = '1' "
        strSQL = strSQL & "   and fromModule = 'TI' "
        strSQL = strSQL & "   and transNo = '' "
        dbase.RunSQL(strSQL, Session("dbName"))
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                Dim mSerialNo As String
                Dim mMaxQty As String
                Dim txtSelected As TextBox
                Dim mSelectedQty As String
                Dim mRemQty As String

                If chkRow.Checked = True Then
                    mSerialNo = row.Cells(1).Text
                    mMaxQty = row.Cells(3).Text
                    txtSelected = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox)

                    mSelectedQty = ""
                    If txtSelected.Enabled = True Then
                        mSelectedQty = txtSelected.Text
                    Else
                        mSelectedQty = "1"
                    End If

                    Dim mExpirationDate As Nullable(Of Date)
                    If IsDate(row.Cells(2).Text) Then
                        mExpirationDate = CDate(row.Cells(2).Text)
                    Else
                        mExpirationDate = Nothing
                    End If

                    ' remQty records what is left after this pick; for example, remaining 7 minus
                    ' pick 2 gives 5.
                    mRemQty = CDbl(mMaxQty) - CDbl(mSelectedQty)

                    ' transNo comes from Session("transNo"), which is empty for drafts, so btnPost
                    ' later stamps these rows. The expiration date is copied when the grid cell
                    ' holds a valid date, otherwise NULL.
                    strSQL = "Insert Into serialtrans (
                                    fromModule,
                                    transNo,
                                    itemCode,
                                    serialNo,
                                    qty,
                                    lid,
                                    remQty,
                                    expirationdate,
                                    isActive,
                                    addedByUser,
                                    dtAdded 
                                  ) Values ( 
                                   'TI',
                                   '" & Trim(Session("transNo")) & "',
                                   '" & Replace(Trim(txtItemCodePop.Text), "'", "''") & "',
                                   '" & Replace(Trim(mSerialNo), "'", "''") & "',
                                   '" & CDbl(mSelectedQty) & "',
                                   '" & MySqlHelper.EscapeString(txtItemLineID.Text) & "',
                                   '" & CDbl(mRemQty) & "', 
                                   " & IIf(Not IsNothing(mExpirationDate), "'" & Format(mExpirationDate, "yyyy-MM-dd") & "'", "null") & ", 
                                   '1', 
                                   '" & Trim(Session("usercd")) & "', 
                                   now() )"
                    dbase.RunSQL(strSQL, Session("dbName"))
                End If
            End If
        Next
    End Sub

    Protected Sub EditRecord(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Only the header row does any work: it renames or hides the dimension columns of gvList.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim mData As New DataTable

        Dim dbase As New BasePage
        Dim strSQL As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then

        ElseIf e.Row.RowType = DataControlRowType.Header Then
            ShowAndHideDimension(e.Row, gvList)
        End If
    End Sub

    ''' <summary>
    ''' Reads the five dimension settings. For header cells whose text is exactly "Dimension 1" to
    ''' "Dimension 5", it shows the configured description when dimActive is "1" and hides the
    ''' column otherwise. The cell index doubles as the column index, so this relies on one header
    ''' cell per grid column.
    ''' </summary>
    Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim mData As New DataTable
        Dim dbase As New BasePage
        Dim strSQL As String = ""
        Dim mDimension1Active As String = ""
        Dim mDimension2Active As String = ""
        Dim mDimension3Active As String = ""
        Dim mDimension4Active As String = ""
        Dim mDimension5Active As String = ""
        Dim mDimension1Desc As String = ""
        Dim mDimension2Desc As String = ""
        Dim mDimension3Desc As String = ""
        Dim mDimension4Desc As String = ""
        Dim mDimension5Desc As String = ""

        strSQL = "Select dimName, 
                      ifnull(dimActive,0) as dimActive,
                      ifnull(DimDesc,'') as DimDesc
               From dimension Order by dimcode "
        mData = dbase.GetSQLQuery(strSQL, Session("dbName"))
        For Each row In mData.Rows
            Select Case row("dimName")
                Case "Dimension 1"
                    mDimension1Active = row("dimActive")
                    mDimension1Desc = row("DimDesc")
                Case "Dimension 2"
                    mDimension2Active = row("dimActive")
                    mDimension2Desc = row("DimDesc")
                Case "Dimension 3"
                    mDimension3Active = row("dimActive")
                    mDimension3Desc = row("DimDesc")
                Case "Dimension 4"
                    mDimension4Active = row("dimActive")
                    mDimension4Desc = row("DimDesc")
                Case "Dimension 5"
                    mDimension5Active = row("dimActive")
                    mDimension5Desc = row("DimDesc")
            End Select
        Next

        Dim icell As Integer = 0
        For Each cell As DataControlFieldCell In gvRow.Cells
            Dim FoundString As String = cell.Text
            Select Case FoundString
                Case "Dimension 1"
                    If mDimension1Active = "1" Then
                        cell.Text = mDimension1Desc
                    Else
                        gv.Columns(icell).Visible = False
                    End If
                Case "Dimension 2"
                    If mDimension2Active = "1" Then
                        cell.Text = mDimension2Desc
                    Else
                        gv.Columns(icell).Visible = False
                    End If
                Case "Dimension 3"
                    If mDimension3Active = "1" Then
                        cell.Text = mDimension3Desc
                    Else
                        gv.Columns(icell).Visible = False
                    End If
                Case "Dimension 4"
                    If mDimension4Active = "1" Then
                        cell.Text = mDimension4Desc
                    Else
                        gv.Columns(icell).Visible = False
                    End If
                Case "Dimension 5"
                    If mDimension5Active = "1" Then
                        cell.Text = mDimension5Desc
                    Else
                        gv.Columns(icell).Visible = False
                    End If
            End Select

            icell += 1
        Next
    End Sub

    ''' <summary>
    ''' Saves edited quantities row by row. A non-numeric qty stops the loop with a message, and
    ''' rows already updated in this loop stay updated. Positive quantities update trinl by line ID,
    ''' while zero or negative ones are left unchanged. The grid is then reloaded and locked.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim strSQL As String = ""
        Dim dbase As New BasePage

        For Each row As GridViewRow In gvList.Rows
            If row.RowType = DataControlRowType.DataRow Then
                ' Cell 1 text is used both in the messages and as the item code of the on-hand
                ' lookup below.
                Dim mItemName As String = row.Cells(1).Text
                Dim txtQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
                Dim lblQty As Label = TryCast(row.Cells(0).FindControl("lblItemQty"), Label)
                Dim lblLineID As Label = TryCast(row.Cells(0).FindControl("lblLineID"), Label)
                Dim mLineID As String = lblLineID.Text

                If Not IsNumeric(txtQty.Text) Then
                    ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mItemName, "'", ""), "Invalid quantity")
                    Return
                End If

                Dim dtOnhand As New DataTable
                Dim mOnhand As Double = 0

                strSQL = "SELECT ifnull(i.onhand,0) as onhand  FROM itemBranch i "
                strSQL = strSQL & "Where i.itemcode = '" & Replace(mItemName, "'", "''") & "' "
                strSQL = strSQL & "   and i.brcode='" & Session("brcode") & "' "
                strSQL = strSQL & "   and i.warehouse='" & MySqlHelper.EscapeString(cboFromWarehouse.SelectedValue) & "' "
                dtOnhand = dbase.GetSQLQuery(strSQL, Session("dbName"))

                For Each roonhand In dtOnhand.Rows
                    mOnhand = roonhand("onhand")
                    Exit For
                Next

                If CDbl(txtQty.Text) > 0 Then
                    'make sure that the qty is changed or control do not push though
                    If txtQty.Text <> lblQty.Text Or CDbl(txtQty.Text) > 0 Then
                        If Not IsNumeric(txtQty.Text) Then
                            ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mItemName, "'", ""), "Invalid quantity")
                            Return
                        End If

                        strSQL = "Update trinl set 
                            qty  = '" & CDbl(txtQty.Text) & "'
                        Where `lineID` = '" & MySqlHelper.EscapeString(mLineID) & "'"
                        dbase.RunSQL(strSQL, Session("dbName"))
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

    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        btnAddItem.Visible = True
    End Sub

    ''' <summary>
    ''' Toggles the qty boxes of every grid row and column 5. Column 6 stays hidden, and the serial
    ''' scan box and its button are always disabled here.
    ''' </summary>
    Sub EnableDisableGvList(ByVal mEnable As Boolean)
        For Each row In gvList.Rows
            Dim txtQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
            txtQty.Enabled = mEnable
        Next

        gvList.Columns(5).Visible = mEnable
        gvList.Columns(6).Visible = False

        txtItemSerialNo.Enabled = False
        btnAddItemBySerial.Enabled = False
    End Sub

    ''' <summary>
    ''' Searches cost centers of one dimension whose code starts with, or whose name contains, the
    ''' text. The gvList row index from txtRow is echoed into every result so a selection knows
    ''' which row to fill.
    ''' </summary>
    Protected Sub btnSearchDimension_Click(sender As Object, e As EventArgs) Handles btnSearchDimension.Click
        Dim dt As New DataTable
        Dim dbase As New BasePage
        Dim strSQL As String = ""

        strSQL = "select prcCode as prcCode, 
                       prcName, 
                       dimcode, 
                        '" & MySqlHelper.EscapeString(txtRow.Text) & "' as iRow 
                From  costcenter 
                where (prcCode like '" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' 
                   or prcName like '%" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%')
                   and dimcode='" & MySqlHelper.EscapeString(txtDimCode.Text) & "' "
        strSQL = strSQL & "Order by prcName "
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))

        gvDimensionList.DataSource = dt
        gvDimensionList.DataBind()

        gvDimensionList.Visible = True

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Writes the chosen cost center code into the matching txtOcrCode box of the gvList row given
    ''' by the echoed index. Any dimension code outside 1 to 5 changes nothing. The search grid is
    ''' then emptied and hidden.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim mPrcCode As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim lblGvDimcoded As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblGvRow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)

        Dim row As GridViewRow = gvList.Rows(CInt(lblGvRow.Text))
        Dim txtOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)

        Select Case lblGvDimcoded.Text

            ' The label text is converted for comparison with these integers, so the values "1" to
            ' "5" select the matching box.
            Case 1
                txtOcrCode.Text = mPrcCode
            Case 2
                txtOcrCode2.Text = mPrcCode
            Case 3
                txtOcrCode3.Text = mPrcCode
            Case 4
                txtOcrCode4.Text = mPrcCode
            Case 5
                txtOcrCode5.Text = mPrcCode
        End Select

        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()

        gvDimensionList.Visible = False

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Adds each ticked search result as a draft line with its source quantity, source number and
    ''' source line ID. Item codes are HTML-decoded because the text of a bound cell is
    ''' HTML-encoded. Header inputs are then saved and the page reloads as a GET.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each row In gvItemList.Rows
            Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            Dim mItemCode As String = System.Web.HttpUtility.HtmlDecode(row.Cells(1).Text)
            Dim lblFromTransNo As Label = TryCast(row.Cells(0).FindControl("txtFromTransNo"), Label)
            Dim lblBasedLineID As Label = TryCast(row.Cells(0).FindControl("lblBasedlineID"), Label)
            Dim txtQty As Label = TryCast(row.Cells(0).FindControl("lblBasedQty"), Label)

            If chkRow.Checked = True Then
                AddItem(mItemCode, CDbl(txtQty.Text), lblFromTransNo.Text, lblBasedLineID.Text)
            End If
        Next

        txtSearchItem.Text = ""

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Adds one unit of the oldest active inventory item whose barcode equals the scanned text,
    ''' with no source document and basedLineID "0". When no item matches, nothing is added but the
    ''' page still reloads.
    ''' </summary>
    Protected Sub btnAddItemBySerial_Click(sender As Object, e As EventArgs) Handles btnAddItemBySerial.Click
        Dim strSQL As String = ""
        Dim dbase As New BasePage
        Dim dt As New DataTable

        strSQL = "Select itmcode From Item where barcode = '" & MySqlHelper.EscapeString(Trim(txtItemSerialNo.Text)) & "' 
                  and isactive =1 
                  and invntItem = 1 Order by dtadded Limit 1"
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))

        For Each row In dt.Rows
            AddItem(row("itmcode"), 1, "", "0")
            Exit For
        Next

        txtSearchItem.Text = ""

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Inserts one draft line for this user and branch with an empty transno and lnstatus. Name and
    ''' unit of measure come from Item, and the warehouses from the current selections. The source
    ''' number is also left in Session("basedTransNo").
    ''' </summary>
    Sub AddItem(mItemcode As String, qty As Double, basedtransNo As String, basedlineID As String)
        Dim strSQL As String = ""
        Dim dbase As New BasePage
        Dim dt As New DataTable
        Dim unitPrice As Double = 0
        Dim mItemName As String = ""
        Dim mItemGroup As String = ""
        Dim mUom As String = ""

        Session("basedTransNo") = basedtransNo

        strSQL = "SELECT ifnull(i.unitprice,0) as unitprice, 
                       ifnull(i.itmnme,'') as itmnme, 
                       ifnull(i.inventoryUoM,'') as inventoryUoM, 
                        ifnull(i.itmsgrpcod,'') as itmsgrpcod
              FROM ITEM i Where i.itmcode = '" & Replace(mItemcode, "'", "''") & "'"
        dt = dbase.GetSQLQuery(strSQL, Session("dbName"))

        For Each row In dt.Rows
            unitPrice = row("unitprice")
            mItemName = row("itmnme")
            mItemGroup = row("itmsgrpcod")
            mUom = row("inventoryUoM")
        Next

        strSQL = "Insert Into trinl ( 
                                transno, 
                                brcode, 
                                usercd, 
                                itemcd, 
                                itemnm, 
                                UoMCode,
                                qty,
                                lnstatus,
                                fromWarehouse,
                                wrhse,
                                basedFrom,
                                basedLineID,
                                dtAdded 
                        ) Values ( 
                                 '', 
                                 '" & Session("brcode") & "', 
                                 '" & Session("usercd") & "', 
                                 '" & Replace(Trim(mItemcode), "'", "''") & "', 
                                 '" & Replace(Trim(mItemName), "'", "''") & "', 
                                 '" & Replace(Trim(mUom), "'", "''") & "', 
                                 '" & qty & "', 
                                 '', 
                                 '" & MySqlHelper.EscapeString(cboFromWarehouse.SelectedValue) & "', 
                                 '" & MySqlHelper.EscapeString(cboToWarehouse.SelectedValue) & "', 
                                 '" & MySqlHelper.EscapeString(basedtransNo) & "', 
                                 '" & MySqlHelper.EscapeString(basedlineID) & "', 
                                 now() 
                         ) "
        dbase.RunSQL(strSQL, Session("dbName"))

    End Sub

    ''' <summary>
    ''' Builds the print dropdown from active layouts for this module and document type. Each link
    ''' opens the report page in a new window with the layout ID and Session("transNo"). The same
    ''' module ID is used in the query and in the URL.
    ''' </summary>
    Sub GetPrintLayout()
        Dim dbase As New BasePage
        Dim dt As New DataTable
        Dim mQry As String = ""
        Dim str As String = ""

        ulPrint.Controls.Clear()

        mQry = "SELECT layoutID, 
                        layoutName FROM RPTLOUT 
                 Where isActive=1 
                     and moduleID = '28' 
                     and docType = 'I' "
        dt = dbase.GetSQLQuery(mQry, Session("dbName"))

        For Each rw In dt.Rows
            str = "<li style='padding-6'> 
                       <a class='dropdown-item' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=28&l=" & rw("layoutID") & "&t=" & Session("transNo") & """); return false;'>  
                        <div class='dropdown-message small'>" & rw("layoutName") & "</div> 
                      </a> 
                      <div class='dropdown-divider'></div>  
                </li> "
            ulPrint.Controls.Add(New LiteralControl(str))
        Next
    End Sub

    ''' <summary>
    ''' Refreshes the serial or batch popup for the selected grid line with the same inputs
    ''' OnSelectedTransferItemIndexChanged uses, then reopens it. A line must already be selected in
    ''' gvList, since SelectedRow is read directly.
    ''' </summary>
    Protected Sub btnSearch_Click(sender As Object, e As EventArgs) Handles btnSearch.Click
        Dim mItemCode As String = gvList.SelectedRow.Cells(1).Text
        Dim mManageItemBy As String = UCase(gvList.SelectedRow.Cells(7).Text)
        Dim lblLineID As Label = TryCast(gvList.SelectedRow.Cells(0).FindControl("lblLineID"), Label)
        Dim mLineID As String = lblLineID.Text
        Dim mBasedFromTransNo As String = UCase(gvList.SelectedRow.Cells(9).Text)

        PopulateSerialAndBatches(mItemCode, Session("transNo"), mManageItemBy, mLineID, mBasedFromTransNo)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
    End Sub

End Class
