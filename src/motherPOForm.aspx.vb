Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient

''' <summary>
''' Code-behind for the parent production order page. A header row lives in ProductionParent, and
''' its lines live in productionparent1. Each line points at a child order in ProductionOrderh. From
''' the lines the page records finished-goods receipts into the receiptfromproduction tables and
''' stages raw-material issues for a child order.
''' </summary>
Public Class MotherPOForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set by CheckUserAccess during Init on every request. Page_Load reads it only on the first
    ''' request, to decide whether to strip the action buttons.
    ''' </summary>
    Dim mModuleAccess As QCore.QAccess.UserAccess.AccessType
    ''' <summary>
    ''' Looks up the current user's access level for a module in the session's database.
    ''' </summary>
    Dim QUserAccess As New QCore.QAccess.UserAccess

    ''' <summary>
    ''' Formats a quantity with the format string kept in Session("Q_FormatQty"). Non-numeric text
    ''' returns an empty string rather than throwing. For instance, if the session holds {0:N2}, the
    ''' text 1234.5 becomes 1,234.50.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) = True Then
            DisplayQty = String.Format(CStr(Session("Q_FormatQty")), CDbl(iValue))
        End If
        Return DisplayQty
    End Function

    ''' <summary>
    ''' Takes a Double, so the IsNumeric test passes for any value that reaches it. Text that cannot
    ''' convert fails at the call, not here. The pattern comes from Session("Q_FormatPrice").
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(CStr(Session("Q_FormatPrice")), CDbl(iValue))
        End If
        Return DisplayPrice
    End Function

    ''' <summary>
    ''' Same shape as DisplayPrice but uses Session("Q_FormatPercent"). Because the parameter is a
    ''' Double, the empty-string branch is only reachable if IsNumeric rejects a Double.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(CStr(Session("Q_FormatPercent")), CDbl(iValue))
        End If
        Return DisplayPercent
    End Function

    ''' <summary>
    ''' Runs on every request, postbacks included. The dynamically built Add New button is created
    ''' by CheckUserAccess through CreateButtons. It must exist before event handling so that its
    ''' Click event can fire on a postback.
    ''' </summary>
    Private Sub MotherPOForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Fills the master page labels and sends a user with no session user code to the login
        ' page before any access check.
        InitiatePageDisplay("Parent Production")
        CheckUserAccess(QCore.QAccess.UserAccess.QObjModules.PRODUCTION_UTILITIES_PARENT_WO)
    End Sub

    ''' <summary>
    ''' Denied users are redirected away. Every other level gets the Add New button, and read-only
    ''' is narrowed later in Page_Load.
    ''' </summary>
    Public Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)
        'get the user's access to this module
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))

        'make sure that the user is allowed
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.Denied Then
            ' Redirect without the second argument ends the response, so no further page code runs
            ' for a denied user.
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            ' Only reached for users who are not denied, so btnAddNew exists exactly when access
            ' is granted.
            CreateButtons()
        End If
    End Sub

    ''' <summary>
    ''' First load fills the lists, builds the grid, and shows either a blank new order or a saved
    ''' one. Postbacks leave control state to view state.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Stored on every request, postbacks included, so the session always carries this page's
        ' transaction-type marker while it is in use.
        Session("transType") = "PPO"
        ' The steps below must stay in order. Plant and shift lists must be filled before ViewData
        ' sets SelectedValue on them. The UDF columns must be added before InitializedTable binds
        ' the grid. LoadData then rebinds gvList with real lines.
        If Not IsPostBack Then
            PopulatePlant()
            PopulateShift()
            PopulateGridUDF()
            InitializedTable()
            LoadData()

            ' Runs after LoadData because LoadData turns buttons on by status. Doing it earlier
            ' would let those settings undo the read-only restriction.
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.ReadOnly Then
                DisableButtons()
            End If


        End If
    End Sub

    ''' <summary>
    ''' Hides or disables every action a read-only user must not reach, covering the header buttons,
    ''' line-adding buttons and issue buttons.
    ''' </summary>
    Public Sub DisableButtons()
        btnPost.Visible = False
        btnCancel.Visible = False
        btnPrints.Disabled = True
        Dim btnAddNew As Button
        ' The button is found by ID because it is created in code rather than markup. TryCast
        ' yields Nothing if it is absent, and the guard skips it.
        btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then btnAddNew.Visible = False
        btnAddItem.Visible = False
        btnAddPackingItem.Visible = False
        btnIssueForProduction.Enabled = False
        btnGoodIssueList.Enabled = False
    End Sub

    ''' <summary>
    ''' The first list entry has an empty value, which ValidateFields treats as no plant chosen.
    ''' Both text and value are the plant code, so header rows store the code.
    ''' </summary>
    Public Sub PopulatePlant()
        Dim xSQL As String
        Dim oBase As New BasePage
        Dim oDataTable As New DataTable

        xSQL = ""
        xSQL = "select plantcode,plantName from q_plant Order by plantcode "
        oDataTable = oBase.GetSQLQuery(xSQL, Session("dbName"))
        cboPlant.Items.Clear()
        ' Index 0 is this blank entry, which ClearFields selects for a new order.
        cboPlant.Items.Add(New ListItem(" ", ""))
        For Each record In oDataTable.Rows
            cboPlant.Items.Add(New ListItem(record("plantcode"), record("plantcode")))
        Next
    End Sub

    ''' <summary>
    ''' No blank entry is added, so ClearFields' SelectedIndex 0 picks the first shift. Text and
    ''' value are both the shift name, and PostDocument stores that name in the Shift column.
    ''' </summary>
    Public Sub PopulateShift()
        Dim xSQL As String
        Dim oBase As New BasePage
        Dim oDataTable As New DataTable

        xSQL = ""
        xSQL = "select shiftID, shiftName from shift "
        oDataTable = oBase.GetSQLQuery(xSQL, Session("dbName"))
        cboShift.Items.Clear()
        For Each record In oDataTable.Rows
            cboShift.Items.Add(New ListItem(record("shiftName"), record("shiftName")))
        Next
    End Sub

    ''' <summary>
    ''' Drops the user's unsaved lines, clears the remembered header values, and returns to the list
    ''' page.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("MotherPOlistForm.aspx")
    End Sub

    ''' <summary>
    ''' Lines stored under docEntry 0 are those not yet tied to a saved header. Only rows added by
    ''' the current user are deleted, so other users' drafts survive.
    ''' </summary>
    Sub RemoveUnSavedLine()
        Dim xSQL As String
        Dim oBase As New BasePage
        xSQL = ""
        xSQL = "Delete from productionparent1 " &
               "Where docEntry = '0' " &
               "       and addedByuser = '" & Session("usercd") & "' "
        oBase.RunSQL(xSQL, Session("dbName"))
    End Sub

    ''' <summary>
    ''' Must run on every request, through Init, so ASP.NET can route the postback of the dynamic
    ''' button to btnAddNew_Click.
    ''' </summary>
    Public Sub CreateButtons()
        Dim btn As Button

        ' Add New 
        btn = New Button()
        ' This fixed ID is what every FindControl("btnAddNew") lookup in the class depends on.
        btn.ID = "btnAddNew"
        btn.Text = "Add New"
        AddHandler btn.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btn)
    End Sub

    ''' <summary>
    ''' mTitle becomes the module caption on the master page. The three other labels show user,
    ''' branch and department from session.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Redirect ends the response, so the master label code below never runs for a request
        ' without a user code.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

        'set label controls from Master Page
        Dim lblUser As New Label
        ' FindControl returns a Control that is converted to Label here. The master page must have
        ' these four IDs, or the Text assignments fail.
        lblUser = Me.Page.Master.FindControl("lblName")
        lblUser.Text = Session("usernm")
        lblUser = Me.Page.Master.FindControl("lblBranch")
        lblUser.Text = Session("brnme")
        lblUser = Me.Page.Master.FindControl("lblDepartment")
        lblUser.Text = Session("departmentName")
        lblUser = Me.Page.Master.FindControl("lblModule")
        lblUser.Text = mTitle
    End Sub

    ''' <summary>
    ''' Chooses between new mode and view mode from the id query-string value. It then loads the
    ''' lines grid and the goods-issue grid for whatever document number remains in txtDocEntry.
    ''' </summary>
    Public Sub LoadData()
        'check the query string
        txtDocEntry.Text = Request.QueryString("id")
        ' A missing or non-numeric id is forced to 0, which means a new, unsaved order.
        If Not IsNumeric(txtDocEntry.Text) Then txtDocEntry.Text = "0"

        ' In new mode the header is editable and all line actions are locked, because lines need a
        ' saved DocEntry to belong to.
        If Trim(txtDocEntry.Text) = "0" Then
            'this is a new Production Order

            ClearFields()
            ' Turns on the header inputs cleared just above so the user can type the new order.
            EnableFields(True)

            ' Defaults both dates to today in MM/dd/yyyy. PostDocument reads these back with
            ' CDate, so the text must stay readable as a date by the server.
            txtProductionDate.Text = Format(Now, "MM/dd/yyyy")
            txtProductionDueDate.Text = Format(Now, "MM/dd/yyyy")
            ' This text is what the status checks compare against. A saved order shows the stored
            ' Status instead.
            lblStatus.Text = "New"
            btnPost.Visible = True
            btnCancel.Visible = True
            ' Printing needs a saved document number, so it stays off until the order is posted.
            btnPrints.Disabled = True

            Dim btnAddNew As Button
            btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then btnAddNew.Visible = False

            ' Adding child orders, packing items or issues is blocked until the header exists.
            ' AddItem writes lines under the current DocEntry.
            btnAddItem.Enabled = False
            btnAddPackingItem.Enabled = False
            btnIssueForProduction.Enabled = False
            btnGoodIssueList.Enabled = False
            ' Removing data-toggle and making clicks return false stops the tab script from
            ' switching tabs. The production and packing tabs stay locked while the order is new.
            productiontab.Attributes.Remove("data-toggle")
            packingtab.Attributes.Remove("data-toggle")
            productiontab.Attributes.Add("OnClick", "return false;")
            packingtab.Attributes.Add("OnClick", "return false;")
        Else
            ' A saved header is shown read-only. btnEdit is the way back to editing, and ViewData
            ' fills the controls from ProductionParent.
            EnableFields(False)
            ViewData()

            ' Post and Cancel are for new or edited headers, so a freshly viewed order hides them.
            btnPost.Visible = False
            btnCancel.Visible = False
            ' A saved parent order lists its print layouts, for its own number.
            Session("docEntry") = txtDocEntry.Text
            ' GetPrintLayout builds its links from Session("docEntry"), so the session value must
            ' be set just before it.
            GetPrintLayout()
            btnPrints.Disabled = False

            ' Add New appears only for saved orders, letting the user start another one from here.
            Dim btnAddNew As Button
            btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
            If Not IsNothing(btnAddNew) Then btnAddNew.Visible = True

            ' Both tabs are locked first. They are unlocked below only when the order is not
            ' closed, and packing additionally by plant.
            productiontab.Attributes.Remove("data-toggle")
            packingtab.Attributes.Remove("data-toggle")
            productiontab.Attributes.Add("OnClick", "return false;")
            packingtab.Attributes.Add("OnClick", "return false;")

            ' lblStatus now holds the header Status from ViewData. A closed order allows no new
            ' lines or issues, but the issue list stays viewable.
            If lblStatus.Text = "Close" Then
                btnAddItem.Enabled = False
                btnAddPackingItem.Enabled = False
                btnIssueForProduction.Enabled = False
                btnGoodIssueList.Enabled = True
            Else
                ' For open orders, child orders can be added and materials issued, and the
                ' production tab becomes clickable again.
                btnAddItem.Enabled = True
                btnIssueForProduction.Enabled = True
                btnGoodIssueList.Enabled = True
                productiontab.Attributes.Add("data-toggle", "Tab")
                productiontab.Attributes.Remove("OnClick")


                ' Orders for the Fishmeal and Ice plants have no packing step. Their packing
                ' button is disabled and the packing tab stays locked; other plants get both.
                If cboPlant.SelectedValue = "Fishmeal" Or cboPlant.SelectedValue = "Ice" Then
                    btnAddPackingItem.Enabled = False
                Else
                    btnAddPackingItem.Enabled = True
                    packingtab.Attributes.Add("data-toggle", "Tab")
                    packingtab.Attributes.Remove("OnClick")
                End If


            End If
        End If

        ' Runs in both modes. In new mode ClearFields has already emptied txtDocEntry, so both
        ' queries run with an empty document number.
        PopulateItems()
        PopulateGoodsIssueList()
    End Sub

    ''' <summary>
    ''' Adds one gvList column per active user-defined field of productionparent1, headed by the
    ''' field's description. The columns are appended after the markup columns, so the cell indexes
    ''' read elsewhere are not shifted.
    ''' </summary>
    Public Sub PopulateGridUDF()
        Dim xSQL As String
        Dim oDT As New DataTable
        Dim oBase As New BasePage
        Dim mTempField As TemplateField

        xSQL = ""

        xSQL = "Select tableID, " &
               "       fieldID, " &
               "       aliasID, " &
               "       descr, " &
               "       datatype, " &
               "       structureType, " &
               "       typeSize, " &
               "       validationType, " &
               "       isActive, " &
               "       notNull " &
               "from OUDF " &
               "Where isActive = 1 " &
               "   and tableID = 'productionparent1' "

        oDT = oBase.GetSQLQuery(xSQL, Session("dbName"))

        ' An empty result simply adds no columns.
        If oDT.Rows.Count > 0 Then
            ' Each row yields one blank TemplateField whose only content is its header text.
            For Each row In oDT.Rows
                'Generate GridView column header for User Defined Fields
                mTempField = New TemplateField
                mTempField.HeaderText = row("descr")
                gvList.Columns.Add(mTempField)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Builds an empty, all-string schema matching the grid's fields, plus one U_ column per active
    ''' UDF. It stores the schema in view state and binds it. AddRow later appends rows to this
    ''' table by position.
    ''' </summary>
    Public Sub InitializedTable()
        Dim oDatatable As New DataTable
        Dim oBase As New BasePage
        Dim mSubDT As DataTable

        oDatatable.Columns.Add(New DataColumn("childPO", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("itemcode", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("itemname", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("qty", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("openqty", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("dellID", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("UoMCode", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("UgpEntry", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("ItemsPerUnit", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("ocrCode", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("ocrCode2", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("ocrCode3", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("ocrCode4", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("ocrCode5", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("GoodQty", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("GoodWhse", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("SampleQty", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("SampleWhse", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("DentedQty", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("DentedWhse", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("status", GetType(String)))
        oDatatable.Columns.Add(New DataColumn("ReceiptDate", GetType(String)))

        Dim xSQL As String
        mSubDT = New DataTable
        xSQL = ""
        ' Same filter as PopulateGridUDF, so the U_ columns line up with the UDF header columns
        ' added there.
        xSQL = "Select tableID, " &
               "       fieldID, " &
               "       aliasID, " &
               "       descr, " &
               "       datatype, " &
               "       structureType, " &
               "       typeSize, " &
               "       validationType, " &
               "       isActive, " &
               "       notNull " &
               "from OUDF " &
               "Where isActive = 1 " &
               "   and tableID = 'productionparent1' "

        mSubDT = oBase.GetSQLQuery(xSQL, Session("dbName"))

        ' Each alias becomes a string column with a U_ prefix; an alias Grade becomes the column
        ' U_Grade.
        For Each row In mSubDT.Rows
            'Generate GridView column header for User Defined Fields
            oDatatable.Columns.Add(New DataColumn("U_" & row("aliasID"), GetType(String)))
        Next


        'hold information in a viewstate dt
        ViewState("dt") = oDatatable

        'bind the grid to the dt
        BindGrid()
    End Sub

    ''' <summary>
    ''' Rebinds gvList from the view-state table. If no table is stored, TryCast gives Nothing and
    ''' the grid binds to no data.
    ''' </summary>
    Protected Sub BindGrid()
        'ds can hold multiple dt’s
        'when dt's are added, use ds.Tables.Add(dt)
        Dim dt As DataTable = TryCast(ViewState("dt"), DataTable)
        ' Binding fires OnRowDataBound for each row, which fills the warehouse lists and applies
        ' the dimension header logic.
        gvList.DataSource = dt
        gvList.DataBind()
    End Sub

    ''' <summary>
    ''' Loads the lines of the current parent order straight from productionparent1 into gvList,
    ''' replacing any view-state table binding.
    ''' </summary>
    Public Sub PopulateItems()
        Dim xSQL As String
        Dim oBase As New BasePage
        Dim oDatatable As New DataTable

        xSQL = ""
        ' openqty is the sum of the three received buckets, not a remaining amount. Good 100,
        ' Sample 5 and Dented 3 give 108. The status codes 1, 2 and 3 map to Open, Closed and
        ' Cancelled, and any other code gives NULL. ReceiptDate comes back as MM/dd/yyyy to match
        ' the text boxes.
        xSQL = "select p.ChildPOProd as childPO, " &
               "       p.ItemCode as itemcode, " &
               "       p.ItemDescription as itemname, " &
               "       p.Qty as qty, " &
               "       (p.GoodQty + p.SampleQty + p.DentedQty) as openqty, " &
               "       p.RFP as RFP, " &
               "       p.Activity as Activity, " &
               "       p.LineId as dellID, " &
               "       p.UomCode as UoMCode, " &
               "       p.ocrCode as ocrCode, " &
               "       p.ocrCode2 as ocrCode2, " &
               "       p.ocrCode3 as ocrCode3, " &
               "       p.ocrCode4 as ocrCode4, " &
               "       p.ocrCode5 as ocrCode5, " &
               "       p.GoodQty as GoodQty, " &
               "       p.GoodWhsCode as GoodWhse, " &
               "       p.SampleQty as SampleQty, " &
               "       p.SampleWhsCode as SampleWhse, " &
               "       p.DentedQty as DentedQty, " &
               "       p.DentedWhsCode as DentedWhse, " &
               "       (Case p.`status` " &
               "           when 1 then 'Open' " &
               "           when 2 then 'Closed' " &
               "           when 3 then 'Cancelled' " &
               "       end) as status, " &
               "       date_format(p.ReceiptDate,'%m/%d/%Y') as ReceiptDate " &
               "from productionparent1 p " &
               "Where p.docEntry = @docEntry "
        ' The adapter opens and closes the connection itself when it is handed a closed one, so no
        ' explicit Open is needed before Fill.
        Dim cn As MySqlConnection = oBase.GetConnection(Session("dbName"))
        Dim cmd As New MySqlCommand(xSQL, cn)
        cmd.Parameters.AddWithValue("@docEntry", txtDocEntry.Text)
        Dim da As New MySqlDataAdapter(cmd)
        da.Fill(oDatatable)
        da.Dispose()
        cmd.Dispose()
        cn.Close()

        ' Each bound row passes through OnRowDataBound, which uses the status text produced above
        ' to lock or unlock the row's inputs.
        gvList.DataSource = oDatatable
        gvList.DataBind()

    End Sub

    ''' <summary>
    ''' Copies one ProductionParent header into the form controls. When no header matches, nothing
    ''' is filled and lblStatus keeps its earlier text.
    ''' </summary>
    Public Sub ViewData()
        Dim oBase As New BasePage
        Dim oDT As New DataTable
        Dim xSQL As String

        xSQL = ""
        ' A NULL prodtype reads as Work In Progress, so cboProdType always receives a value to
        ' select.
        xSQL = "select " &
               "   DocEntry, " &
               "   DocNum, " &
               "   ProdNo, " &
               "   Plant, " &
               "   Status, " &
               "   ProdDate, " &
               "   ifnull(prodtype,'Work In Progress') as prodtype, " &
               "   ProdDueDate, " &
               "   Shift, " &
               "   LoinProcessed, " &
               "   LoinReject, " &
               "   isActive, " &
               "   dtAdded, " &
               "   addedByUser " &
               "From ProductionParent p " &
               "Where DocEntry='" & Trim(txtDocEntry.Text) & "'"
        oDT = oBase.GetSQLQuery(xSQL, Session("dbName"))
        For Each row In oDT.Rows
            lblStatus.Text = row("status")
            ' The title and data-content attributes feed a client-side popover on the status label
            ' that shows who added the order and when.
            lblStatus.Attributes("title") = "Audit Trail"
            ' Single quotes are stripped from the user name before it goes into the attribute. The
            ' added date shows day, abbreviated month, year, weekday and 12-hour time, and a value
            ' that is not a date shows nothing.
            lblStatus.Attributes("data-content") = "Added By: " & Replace(row("addedByUser"), "'", "") & "</br>Date Added: " &
                If(IsDate(row("dtAdded")), Format(CDate(row("dtAdded")), "dd MMM yyyy, ddd hh:mm tt"), "")

            ' Dates are rewritten as MM/dd/yyyy so they round-trip through the same CDate parsing
            ' PostDocument uses.
            txtProductionDate.Text = Format(CDate(row("ProdDate")), "MM/dd/yyyy")
            txtProductionDueDate.Text = Format(CDate(row("ProdDueDate")), "MM/dd/yyyy")
            ' Each SelectedValue needs a matching list item. The plant and shift lists come from
            ' PopulatePlant and PopulateShift, which Page_Load runs before LoadData.
            cboShift.SelectedValue = row("Shift")
            cboPlant.SelectedValue = row("Plant")
            cboProdType.SelectedValue = row("prodtype")

            ' Loin counts pass through DisplayQty, so they show in the session's quantity format.
            txtLoinsProcessed.Text = DisplayQty(row("LoinProcessed"))
            txtLoinsRejected.Text = DisplayQty(row("LoinReject"))
            lblApprovalStatus.Text = ""
            lblAddedByUser.Text = row("addedByuser")
            ' Only the first matching header is used.
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets the header controls, including txtDocEntry. Anything called after this that reads the
    ''' document number sees an empty string.
    ''' </summary>
    Public Sub ClearFields()
        lblStatus.Text = ""
        txtDocEntry.Text = ""
        txtProductionDate.Text = ""
        txtProductionDueDate.Text = ""
        lblApprovalStatus.Text = ""
        lblAddedByUser.Text = ""

        ' Index 0 is the blank plant entry, the first shift, and the first production type item.
        cboPlant.SelectedIndex = 0
        cboShift.SelectedIndex = 0
        txtLoinsProcessed.Text = ""
        txtLoinsRejected.Text = ""
        cboProdType.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Toggles only the header inputs. The loin count boxes and the line grid keep their own
    ''' settings.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtProductionDate.Enabled = mEnable
        txtProductionDueDate.Enabled = mEnable
        lblApprovalStatus.Enabled = mEnable
        lblAddedByUser.Enabled = mEnable

        cboPlant.Enabled = mEnable
        cboShift.Enabled = mEnable
        cboProdType.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Inserts a new ProductionParent header and finds its new DocEntry inside one serializable
    ''' transaction. It then reloads the page on that number so LoadData shows it as a saved order.
    ''' </summary>
    Public Sub PostDocument(ByRef transNo As String)
        Dim oBase As New BasePage
        Dim xSQL As String = ""
        Dim oDT As New DataTable
        Dim mPosted As Boolean = True
        Dim mCommited As Boolean = False
        Dim cn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim trans As MySqlTransaction
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim _transNo As Long = 0

        ' The connection is opened explicitly because BeginTransaction needs an open connection.
        cn = oBase.GetConnection(Session("dbName"))
        cn.Open()
        ' Start a local transaction
        trans = cn.BeginTransaction(IsolationLevel.Serializable)

        ' Assign transaction object for a pending local transaction
        With cmd
            .Connection = cn
            .Transaction = trans
        End With


        ' Any failure in the insert, the lookup or date parsing lands in the Catch, which rolls
        ' back and reports Not Saved.
        Try
            ' A new header always starts with Status Open, zero loins, isActive 1 and the server's
            ' current time. The dates are converted to yyyy-MM-dd, which MySQL reads as date
            ' literals.
            Dim row As DataRow
            'Insert to ProductionParent Table
            xSQL = "Insert Into ProductionParent ( " &
                   "Plant, " &
                   " Status, " &
                   " ProdType, " &
                   " ProdDate, " &
                   " ProdDueDate, " &
                   " Shift, " &
                   " LoinProcessed, " &
                   " LoinReject, " &
                   " isActive, " &
                   " dtAdded, " &
                   " addedByUser " &
                    " ) Values (" &
                    " @plant, " &
                    " '" & "Open" & "', " &
                    " @prodType, " &
                    " '" & Format(CDate(txtProductionDate.Text), "yyyy-MM-dd") & "', " &
                    " '" & Format(CDate(txtProductionDueDate.Text), "yyyy-MM-dd") & "', " &
                    " @shift, " &
                    " '" & 0 & "', " &
                    " '" & 0 & "', " &
                    " '1', " &
                    " now(), " &
                    " '" & Session("usercd") & "' " &
                    " ) "
            ' The plant, production type and shift go in as parameters, while the dates and user
            ' code are part of the text itself.
            cmd.CommandText = xSQL
            cmd.CommandType = CommandType.Text
            ' Each named placeholder in the text must have one parameter here, or the insert
            ' fails.
            cmd.Parameters.AddWithValue("@plant", cboPlant.SelectedValue)
            cmd.Parameters.AddWithValue("@prodType", cboProdType.SelectedValue)
            cmd.Parameters.AddWithValue("@shift", Trim(cboShift.SelectedValue))
            cmd.ExecuteNonQuery()

            Dim ds2 As New DataSet
            ' Takes the highest DocEntry this user has added as the new header's number. This
            ' relies on DocEntry growing with each insert.
            xSQL = "Select max(docEntry) as MaxTrans from ProductionParent where addedByUser = '" & Session("usercd") & "' "
            cmd.CommandText = xSQL
            ' Allows up to 360 seconds for the lookup.
            cmd.CommandTimeout = 360
            da = New MySqlDataAdapter(cmd)
            da.Fill(ds2)
            oDT = ds2.Tables(0)
            For Each row In oDT.Rows
                ' Only the first row is read. The user has at least the row just inserted, so
                ' MaxTrans is not NULL here.
                _transNo = row("MaxTrans")
                Exit For
            Next

            ' Commits before the redirect, so the reloaded page can read the new header.
            trans.Commit()

            da.Dispose()
            cmd.Dispose()
            cn.Close()
            txtDocEntry.Text = _transNo
            ' Passing False keeps Redirect from aborting the thread inside this Try. An aborted
            ' thread would otherwise reach the Catch and try to roll back an already committed
            ' transaction.
            Response.Redirect("motherPoForm.aspx?id=" & _transNo, False)
        Catch ex As Exception
            ' Cleanup has its own Try so that a failing rollback or close still ends in a message,
            ' not an unhandled error.
            Try
                trans.Rollback()
                da.Dispose()
                cmd.Dispose()
                cn.Close()
                ' Single quotes are removed because the message is placed inside a single-quoted
                ' JavaScript string.
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
            Catch ex2 As Exception
                ShowPopupMessage("Error:" & Replace(ex2.Message, "'", ""), "Not Saved!")
            End Try
            ' Leaves without redirecting, so the user stays on the form with the entered values.
            Exit Sub
        End Try
        oDT = Nothing

    End Sub

    ''' <summary>
    ''' Only a valid form reaches PostDocument, and PostDocument always inserts a new header row.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields() Then PostDocument(txtDocEntry.Text)

    End Sub

    ''' <summary>
    ''' Checks that a plant is chosen and the production date parses. An unparsable due date is not
    ''' checked here; it fails inside PostDocument's Try and shows as Not Saved.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        ' An empty value means the blank first entry from PopulatePlant is still selected.
        If cboPlant.SelectedValue = "" Then
            ShowPopupMessage("Please select a plant.", "No Plant selected.")
            Return False
        ElseIf Not IsDate(txtProductionDate.Text) Then
            ShowPopupMessage("Please enter a valid production date.", "Invalid Entry!")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns to the order list without touching draft lines or session values, unlike
    ''' btnCancel_Click.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("MotherPOlistForm.aspx")
    End Sub

    ''' <summary>
    ''' Registers a call to the page's AlertMessage script. A second registration with the same key
    ''' in the same request is ignored, so only the first popup of a postback shows.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    ''' <summary>
    ''' Switches a viewed order into new-order mode on the same postback, without reloading. It
    ''' mirrors the new branch of LoadData.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs)

        ' clear the productionorderdocentry
        Session("docEntry") = ""
        InitializeSession()
        ' At this point txtDocEntry still holds the viewed order's number. The second
        ' PopulateItems below runs after ClearFields has emptied it.
        PopulateItems()

        ClearFields()
        EnableFields(True)

        txtProductionDate.Text = Format(Now, "MM/dd/yyyy")
        txtProductionDueDate.Text = Format(Now, "MM/dd/yyyy")
        ' Same New marker LoadData sets for a new order.
        lblStatus.Text = "New"

        Dim btnAddNew As Button
        btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then btnAddNew.Visible = False

        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrints.Disabled = True
        ' Edit makes no sense for an order that does not exist yet, so it is hidden.
        btnEdit.Visible = False

        PopulateItems()

        ' Line actions and both tabs are locked exactly as LoadData does for a new order.
        btnAddItem.Enabled = False
        btnAddPackingItem.Enabled = False
        btnIssueForProduction.Enabled = False
        btnGoodIssueList.Enabled = False
        productiontab.Attributes.Remove("data-toggle")
        packingtab.Attributes.Remove("data-toggle")
        productiontab.Attributes.Add("OnClick", "return false;")
        packingtab.Attributes.Add("OnClick", "return false;")
    End Sub

    ''' <summary>
    ''' Reopens the header inputs of a viewed order and shows Post and Cancel. The session flag
    ''' records that edit mode was entered.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        Session("EditMode") = "True"
        EnableFields(True)

        btnPost.Visible = True
        btnCancel.Visible = True
        ' Printing is turned off while the header is open for editing.
        btnPrints.Disabled = True

        Dim btnAddNew As Button
        btnAddNew = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNew) Then btnAddNew.Visible = False

        ' Hidden once editing starts so it cannot be pressed again.
        btnEdit.Visible = False

    End Sub

    ''' <summary>
    ''' Clears the four remembered header values. After this the keys hold empty strings, not
    ''' Nothing.
    ''' </summary>
    Public Sub InitializeSession()
        Session("productionDate") = ""
        Session("productionDueDate") = ""
        Session("shift") = ""
        Session("plant") = ""
    End Sub

    ''' <summary>
    ''' Restores the header values saved by SaveSession. Once InitializeSession has run the keys
    ''' hold empty strings, so the test passes and the controls receive empty values.
    ''' </summary>
    Public Sub GetSession()
        If Not IsNothing(Session("productionDate")) Then
            txtProductionDate.Text = Session("productionDate")
            txtProductionDueDate.Text = Session("productionDueDate")
            cboShift.SelectedValue = Session("shift")
            cboPlant.SelectedValue = Session("plant")

        End If
    End Sub

    ''' <summary>
    ''' Remembers the current header inputs in session under the keys GetSession reads back.
    ''' </summary>
    Public Sub SaveSession()
        Session("productionDate") = txtProductionDate.Text
        Session("productionDueDate") = txtProductionDueDate.Text
        Session("shift") = cboShift.SelectedValue
        Session("plant") = cboPlant.SelectedValue
    End Sub

    ''' <summary>
    ''' Empty. OnSelectedIndexChanged handles the same gvList event and does the real work.
    ''' </summary>
    Protected Sub gvList_OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Empty handler for the packing grid's selection.
    ''' </summary>
    Protected Sub gvPackingList_OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvPackingList.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Finds up to 20 child orders matching the search text by item name, order number or product
    ''' code. It leaves out orders already on this parent, closed orders and orders from another
    ''' plant, then opens the search popup.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim xSQL As String
        Dim oDatatable As New DataTable
        Dim oBase As New BasePage

        xSQL = ""
        ' The text is wrapped in %, so abc matches anything containing abc, and an empty box
        ' matches every candidate. A NULL plantcode counts as empty, so such orders appear only
        ' when no plant is selected.
        xSQL = "select h.transno, " &
               "       h.productno, " &
               "       i.itmnme, " &
               "       h.startDate, " &
               "       h.endDate " &
               "From ProductionOrderh h " &
               "Left Join item i on i.itmcode=h.productno " &
               "where (i.itmnme like @search " &
               "    or h.transno like @search " &
               "    or h.productno like @search) " &
               "   and h.transNo not in (select ChildPOProd from productionparent1 where DocEntry=@docEntry ) " &
               "   and h.`productionstat` <> 'Closed' " &
               "   and ifnull(h.plantcode,'') = @plant " &
               "Order by h.transno " &
               "Limit 20 "
        ' Every user input in this query goes in as a parameter.
        Dim cn As MySqlConnection = oBase.GetConnection(Session("dbName"))
        Dim cmd As New MySqlCommand(xSQL, cn)
        cmd.Parameters.AddWithValue("@search", "%" & Trim(txtSearchItem.Text) & "%")
        cmd.Parameters.AddWithValue("@docEntry", txtDocEntry.Text)
        cmd.Parameters.AddWithValue("@plant", cboPlant.SelectedValue)
        Dim da As New MySqlDataAdapter(cmd)
        da.Fill(oDatatable)
        da.Dispose()
        cmd.Dispose()
        cn.Close()

        gvItemList.DataSource = oDatatable
        gvItemList.DataBind()

        ' Registered after binding, so the popup opens in the same response that carries the
        ' results.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)

    End Sub

    ''' <summary>
    ''' For data rows it fills and preselects the three warehouse lists and locks the row unless its
    ''' status is Open. For the header row it renames or hides the dimension columns.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        'Execute the following logic for Data Rows, i.e. select data rows
        Dim xSQL As String
        Dim oBase As New BasePage
        xSQL = ""
        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim cboGvGoodWhse As DropDownList
            Dim cboGvSampleWhse As DropDownList
            Dim cboGvDentedWhse As DropDownList

            Dim lblGoodWhse As Label
            Dim lblSampleWhse As Label
            Dim lblDentedWhse As Label

            Dim txtGoodQty As TextBox
            Dim txtSampleQty As TextBox
            Dim txtDentedQty As TextBox

            Dim txtReceiptDate As TextBox

            ' Each row template must contain all these controls. The labels carry the stored
            ' warehouse codes that the dropdowns then select.
            cboGvGoodWhse = e.Row.FindControl("cboGvGoodWhse")
            cboGvSampleWhse = e.Row.FindControl("cboGvSampleWhse")
            cboGvDentedWhse = e.Row.FindControl("cboGvDentedWhse")

            lblGoodWhse = e.Row.FindControl("lblGoodWhse")
            lblSampleWhse = e.Row.FindControl("lblSampleWhse")
            lblDentedWhse = e.Row.FindControl("lblDentedWhse")

            txtGoodQty = e.Row.FindControl("txtGoodQty")
            txtSampleQty = e.Row.FindControl("txtSampleQty")
            txtDentedQty = e.Row.FindControl("txtDentedQty")

            txtReceiptDate = e.Row.FindControl("txtReceiptDate")

            Dim dt As New DataTable
            ' The blank first row gives every list an empty value, meaning no warehouse. Codes are
            ' uppercased, warehouses named with variance are left out, and main warehouses sort
            ' first.
            xSQL = "(Select '' as warehouseCode, '' as warehouseName) " &
                    "Union " &
                    "(select ucase(warehouseCode) as warehouseCode, Ucase(concat(warehouseCode,'-',warehouseName)) " &
                    " from warehouse where isactive=1  " &
                    "  and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode) "
            ' Runs once for each data row, so a grid of 15 lines runs this query 15 times.
            dt = oBase.GetSQLQuery(xSQL, Session("dbName"))
            'Populate Warehouse DropDownList Good Warehouse
            cboGvGoodWhse.DataSource = dt
            cboGvGoodWhse.DataTextField = "warehouseCode"
            cboGvGoodWhse.DataValueField = "warehouseCode"
            cboGvGoodWhse.DataBind()

            ' The stored code must be one of the listed values, an uppercase code or blank.
            ' Setting SelectedValue to a value not in the list throws.
            cboGvGoodWhse.SelectedValue = lblGoodWhse.Text

            'Populate Warehouse DropDownList Sample Warehouse
            cboGvSampleWhse.DataSource = dt
            cboGvSampleWhse.DataTextField = "warehouseCode"
            cboGvSampleWhse.DataValueField = "warehouseCode"
            cboGvSampleWhse.DataBind()

            cboGvSampleWhse.SelectedValue = lblSampleWhse.Text

            'Populate Warehouse DropDownList Dented Warehouse
            cboGvDentedWhse.DataSource = dt
            cboGvDentedWhse.DataTextField = "warehouseCode"
            cboGvDentedWhse.DataValueField = "warehouseCode"
            cboGvDentedWhse.DataBind()

            cboGvDentedWhse.SelectedValue = lblDentedWhse.Text

            Dim mstatus As Label
            mstatus = e.Row.FindControl("lblStatus")

            ' Open comes from the status mapping in PopulateItems. Closed, Cancelled or NULL lines
            ' all fall to the locked branch.
            If mstatus.Text = "Open" Then
                cboGvGoodWhse.Enabled = True
                cboGvSampleWhse.Enabled = True
                cboGvDentedWhse.Enabled = True

                txtGoodQty.Enabled = True
                txtSampleQty.Enabled = True
                txtDentedQty.Enabled = True

                txtReceiptDate.Enabled = True

                ' gvTextEdit marks inputs the user may change. The else branch uses gvText for
                ' locked, read-only rows.
                cboGvGoodWhse.CssClass = "gvTextEdit"
                cboGvSampleWhse.CssClass = "gvTextEdit"
                cboGvDentedWhse.CssClass = "gvTextEdit"
                txtGoodQty.CssClass = "gvTextEdit"
                txtSampleQty.CssClass = "gvTextEdit"
                txtDentedQty.CssClass = "gvTextEdit"
                txtReceiptDate.CssClass = "gvTextEdit"
            Else
                cboGvGoodWhse.Enabled = False
                cboGvSampleWhse.Enabled = False
                cboGvDentedWhse.Enabled = False

                txtGoodQty.Enabled = False
                txtSampleQty.Enabled = False
                txtDentedQty.Enabled = False

                txtReceiptDate.Enabled = False

                cboGvGoodWhse.CssClass = "gvText"
                cboGvSampleWhse.CssClass = "gvText"
                cboGvDentedWhse.CssClass = "gvText"
                txtGoodQty.CssClass = "gvText"
                txtSampleQty.CssClass = "gvText"
                txtDentedQty.CssClass = "gvText"
                txtReceiptDate.CssClass = "gvText"
            End If


        ElseIf e.Row.RowType = DataControlRowType.Header Then
            ' Header rows are where the dimension captions sit, so the column renaming and hiding
            ' happens only here.
            ShowAndHideDimension(e.Row, gvList)
        End If
    End Sub


    ''' <summary>
    ''' Empty handler for the packing grid's row binding.
    ''' </summary>
    Protected Sub OnRowPackingDataBound(sender As Object, e As GridViewRowEventArgs)
    End Sub

    ''' <summary>
    ''' For each header cell reading Dimension 1 to 5, it shows the configured caption when that
    ''' dimension is active and otherwise hides the grid column at that position. Cell position is
    ''' used as the column index, so header cells must map one-to-one onto gv.Columns.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim xSQL As String = ""
        Dim oBase As New BasePage
        Dim offset As Integer = 0
        ' These stay empty when the dimension table has no row for a dimension. An empty value is
        ' not 1, so that dimension's column is hidden.
        Dim Dimension1Active As String = ""
        Dim Dimension2Active As String = ""
        Dim Dimension3Active As String = ""
        Dim Dimension4Active As String = ""
        Dim Dimension5Active As String = ""

        Dim Dimension1Caption As String = ""
        Dim Dimension2Caption As String = ""
        Dim Dimension3Caption As String = ""
        Dim Dimension4Caption As String = ""
        Dim Dimension5Caption As String = ""
        Dim oDT As New DataTable


        '//if config for both dimension is inactive then hide dimension columns
        xSQL = "Select dimName, " &
               "      ifnull(dimActive,0) as dimActive, " &
               "      ifnull(DimDesc,'') as DimDesc " &
               "From dimension " &
               "Order by dimcode "
        ' NULL activity reads as 0 and a NULL description as an empty caption.
        oDT = oBase.GetSQLQuery(xSQL, Session("dbName"))

        '//Populate Values
        For Each row In oDT.Rows
            ' Names must match exactly; rows with any other dimName are ignored.
            Select Case row("dimName")
                Case "Dimension 1"
                    Dimension1Active = row("dimActive")
                    Dimension1Caption = row("DimDesc")
                Case "Dimension 2"
                    Dimension2Active = row("dimActive")
                    Dimension2Caption = row("DimDesc")
                Case "Dimension 3"
                    Dimension3Active = row("dimActive")
                    Dimension3Caption = row("DimDesc")
                Case "Dimension 4"
                    Dimension4Active = row("dimActive")
                    Dimension4Caption = row("DimDesc")
                Case "Dimension 5"
                    Dimension5Active = row("dimActive")
                    Dimension5Caption = row("DimDesc")
            End Select
        Next

        For Each cell As DataControlFieldCell In gvRow.Cells

            Select Case cell.Text
                Case "Dimension 1"
                    ' The activity value is compared as text to 1. With Dimension 2 at header
                    ' position 7 and inactive, gv.Columns(7) becomes invisible.
                    If Dimension1Active = "1" Then
                        cell.Text = Dimension1Caption
                    Else
                        gv.Columns(offset).Visible = False
                    End If
                Case "Dimension 2"
                    If Dimension2Active = "1" Then
                        cell.Text = Dimension2Caption
                    Else
                        gv.Columns(offset).Visible = False
                    End If
                Case "Dimension 3"
                    If Dimension3Active = "1" Then
                        cell.Text = Dimension3Caption
                    Else
                        gv.Columns(offset).Visible = False
                    End If
                Case "Dimension 4"
                    If Dimension4Active = "1" Then
                        cell.Text = Dimension4Caption
                    Else
                        gv.Columns(offset).Visible = False
                    End If
                Case "Dimension 5"
                    If Dimension5Active = "1" Then
                        cell.Text = Dimension5Caption
                    Else
                        gv.Columns(offset).Visible = False
                    End If
            End Select
            ' Counts every header cell, matched or not, so offset stays equal to the cell's column
            ' index.
            offset = offset + 1
        Next
    End Sub

    ''' <summary>
    ''' Adds every checked child order from the search grid as a line of this parent order, then
    ''' clears the search and reloads the lines.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each row In gvItemList.Rows
            Dim chk As CheckBox
            Dim itemcode As String

            ' The checkbox sits in cell 0 and the order number in cell 1, following the search
            ' grid's column order.
            chk = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            ' Bound cell text is HTML-encoded, so it is decoded before use; &amp; in the cell
            ' becomes &.
            itemcode = (System.Web.HttpUtility.HtmlDecode(row.Cells(1).Text))

            If chk.Checked Then
                ' The 1 is passed as the production type of the new line.
                AddItem(itemcode, 1)
            End If

        Next
        txtSearchItem.Text = ""
        ' Rebinds from the database so the lines AddItem inserted appear.
        PopulateItems()

    End Sub


    ''' <summary>
    ''' Appends one row to the view-state table by position. The 22 arguments must follow the column
    ''' order set in InitializedTable, and any U_ columns after them are left empty.
    ''' </summary>
    Public Sub AddRow(
                     ByVal childPO As String,
                     ByVal itemcode As String,
                     ByVal itemname As String,
                     ByVal qty As String,
                     ByVal openqty As String,
                     ByVal dellID As Double,
                     ByVal UoMCode As Double,
                     ByVal UgpEntry As Double,
                     ByVal ItemsPerUnit As Double,
                     ByVal ocrCode As Double,
                     ByVal ocrCode2 As Double,
                     ByVal ocrCode3 As String,
                     ByVal ocrCode4 As String,
                     ByVal ocrCode5 As String,
                     ByVal GoodQty As String,
                     ByVal GoodWhse As Double,
                     ByVal SampleQty As Double,
                     ByVal SampleWhse As String,
                     ByVal DentedQty As String,
                     ByVal DentedWhse As String,
                     ByVal status As String,
                     ByVal ReceiptDate As String)

        ' Uses the table stored by InitializedTable, so that method must have run on an earlier
        ' request.
        Dim dt As DataTable = TryCast(ViewState("dt"), DataTable)

        dt.Rows.Add(
                    childPO,
                    itemcode,
                    itemname,
                    qty,
                    openqty,
                    dellID,
                    UoMCode,
                    UgpEntry,
                    ItemsPerUnit,
                    ocrCode,
                    ocrCode2,
                    ocrCode3,
                    ocrCode4,
                    ocrCode5,
                    GoodQty,
                    GoodWhse,
                    SampleQty,
                    SampleWhse,
                    DentedQty,
                    DentedWhse,
                    status,
                    ReceiptDate)
        'add the new row and re-bind the grid
        ViewState("dt") = dt

        ' Rebinding shows the appended row and runs OnRowDataBound for every row again.
        BindGrid()
    End Sub

    ''' <summary>
    ''' Copies one child order header from productionOrderh into a new line of this parent order.
    ''' The planned quantity becomes both Qty and OpenQty, and the receipt fields start at zero and
    ''' blank with status 1, Open.
    ''' </summary>
    Public Sub AddItem(ByVal mTransNo As String, ByVal prodType As Integer)
        Dim xSQL As String
        Dim oBase As New BasePage
        Dim oDT As New DataTable
        Dim nLineID As Double = 0

        xSQL = ""

        xSQL =
               "Insert Into productionparent1 ( " &
               "   DocEntry, " &
               "   LineId, " &
               "   prodType, " &
               "   ChildPO, " &
               "   ChildPOProd, " &
               "   ItemCode, " &
               "   ItemDescription, " &
               "   Qty, " &
               "   OpenQty, " &
               "   RFP, " &
               "   Activity, " &
               "   GoodQty, " &
               "   GoodWhsCode, " &
               "   SampleQty, " &
               "   SampleWhsCode, " &
               "   DentedQty, " &
               "   DentedWhsCode, " &
               "   Status, " &
               "   uomCode, " &
               "   ocrCode, " &
               "   ocrCode2, " &
               "   ocrCode3, " &
               "   ocrCode4, " &
               "   ocrCode5, " &
               "   dtAdded, " &
               "   addedByUser " &
               " ) " &
               "Select " &
               "   @docEntry, " &
               "   ifnull((select max(lineID) from productionparent1 where docEntry=@docEntry),0) + 1, " &
               "   '" & prodType & "', " &
               "   '" & mTransNo & "', " &
               "   '" & mTransNo & "', " &
               "   p.productno, " &
               "   i.itmnme, " &
               "   plannedQty, " &
               "   plannedQty, " &
               "   '', " &
               "   '', " &
               "   0, " &
               "   '', " &
               "   0, " &
               "   '', " &
               "   0, " &
               "   '', " &
               "   '1', " &
               "   p.uomName, " &
               "   p.ocrCode, " &
               "   p.ocrCode2, " &
               "   p.ocrCode3, " &
               "   p.ocrCode4, " &
               "   p.ocrCode5, " &
               "   now(), " &
               "   '" & Session("usercd") & "' " &
               "From productionOrderh p " &
               "Left Join Item i on p.productno=i.itmcode " &
               "Where p.transNo = '" & mTransNo & "' "
        ' ExecuteNonQuery needs an open connection, so it is opened just before the command and
        ' closed after.
        Dim cn As MySqlConnection = oBase.GetConnection(Session("dbName"))
        Dim cmd As New MySqlCommand(xSQL, cn)
        cmd.Parameters.AddWithValue("@docEntry", txtDocEntry.Text)
        cn.Open()
        cmd.ExecuteNonQuery()
        cmd.Dispose()
        cn.Close()
    End Sub

    ''' <summary>
    ''' Stages issue lines for a child order's manual-issue components that still have quantity
    ''' left, then opens the raw-material issue page. The link's CommandArgument must hold at least
    ''' three semicolon-separated values: order number, a name, and the product name.
    ''' </summary>
    Protected Sub ViewIssueForProd(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim xSQL As String = ""
        Dim oBase As New BasePage
        Dim tokens As String() = (TryCast(sender, LinkButton).CommandArgument.ToString()).Split(";"c)
        Dim mTransNo As String = tokens(0)
        Dim mCardName As String = HttpUtility.HtmlDecode(tokens(1))
        Dim mItemName As String = HttpUtility.HtmlDecode(tokens(2))

        Dim oDT As New DataTable
        Dim oDataTable As New DataTable

        ' An empty transNo marks an issue document not yet saved. The staged lines below are
        ' written with this same empty number.
        Session("transNo") = ""
        Session("childPO") = mTransNo

        Session("parentPO") = txtDocEntry.Text
        Session("productionOrder") = mTransNo
        Session("product") = mItemName

        ' Only components issued manually with planned minus issued above zero are picked, oldest
        ' first. With 50 planned and 20 issued, 30 remains and becomes the staged quantity.
        xSQL = "select p.itemcd, " &
               "       p.itemnm, " &
               "       p.plannedQty, " &
               "       p.issueMethod, " &
               "       p.issued, " &
               "       ifnull(p.wrhse,'') as wrhse, " &
               "       ifnull(p.unitprice,'0') as unitprice, " &
               "       ifnull(p.ocrCode,'') as ocrCode, " &
               "       ifnull(p.ocrCode2,'') as ocrCode2, " &
               "       ifnull(p.ocrCode3,'') as ocrCode3, " &
               "       ifnull(p.ocrCode4,'') as ocrCode4, " &
               "       ifnull(p.ocrCode5,'') as ocrCode5, " &
               "       (p.plannedQty - p.issued) as remainingQty, " &
               "       ifnull(p.unitPrice,0) as uprice, " &
               "       (ifnull(p.unitPrice,0) * p.plannedqty) as totalPrice " &
               " From productionorderl p where p.transno='" & mTransNo & "' " &
               "   and p.issueMethod= 'Manual' " &
               "   and ((p.plannedQty - p.issued) > 0) " &
               "Order by p.dtAdded "
        oDT = oBase.GetSQLQuery(xSQL, Session("dbName"))
        For Each row In oDT.Rows
            ' Looks for a draft line of the same item already staged by this user in this branch.
            ' If one exists it is kept as is and no second line is added.
            xSQL = "Select * from issueRawMaterialsl where transno=''" &
                   "        and brcode='" & Session("brcode") & "' " &
                   "       and addedByuser='" & Session("usercd") & "' " &
                   "       and itemcd='" & Replace(Trim(row("itemcd")), "'", "''") & "' "
            oDataTable = oBase.GetSQLQuery(xSQL, Session("dbName"))
            If oDataTable.Rows.Count = 0 Then
                ' Quantities and prices go in through CDbl, and text values have single quotes
                ' doubled before being placed between quotes.
                xSQL = "Insert Into issueRawMaterialsl ( " &
                       " transno, " &
                       " brcode, " &
                       " lineType, " &
                       " itemcd, " &
                       " itemnm, " &
                       " issued, " &
                       " issueMethod, " &
                       " wrhse, " &
                       " unitprice, " &
                       " ocrCode, " &
                       " ocrCode2, " &
                       " ocrCode3, " &
                       " ocrCode4, " &
                       " ocrCode5, " &
                       " productionTransNo, " &
                       " isActive, " &
                       " dtAdded, " &
                       " addedByuser " &
                       " ) Values ( " &
                       " '" & Session("transNo") & "', " &
                       " '" & Session("brcode") & "', " &
                       " 'Items', " &
                       " '" & Replace(Trim(row("itemcd")), "'", "''") & "', " &
                       " '" & Replace(Trim(row("itemnm")), "'", "''") & "', " &
                       " '" & CDbl(row("remainingQty")) & "', " &
                       " '" & Replace(Trim(row("issueMethod")), "'", "''") & "', " &
                       " '" & Replace(Trim(row("wrhse")), "'", "''") & "', " &
                       " '" & CDbl(row("unitprice")) & "', " &
                       " '" & Replace(Trim(row("ocrCode")), "'", "''") & "', " &
                       " '" & Replace(Trim(row("ocrCode2")), "'", "''") & "', " &
                       " '" & Replace(Trim(row("ocrCode3")), "'", "''") & "', " &
                       " '" & Replace(Trim(row("ocrCode4")), "'", "''") & "', " &
                       " '" & Replace(Trim(row("ocrCode5")), "'", "''") & "', " &
                       " '" & Replace(Trim(mTransNo), "'", "''") & "', " &
                       " '1', " &
                       " now(), " &
                       " '" & Session("usercd") & "' " &
                       " ) "
                oBase.RunSQL(xSQL, Session("dbName"))
            End If
        Next
        ' The issue page is opened with the session keys set above. Redirect ends the response
        ' here.
        Response.Redirect("issuerawmaterialsForm.aspx")

    End Sub

    ''' <summary>
    ''' For a closed line it opens that line's finished-goods receipt. For an open line it validates
    ''' the row's inputs, then posts a receipt. The receipt adds stock per bucket and updates the
    ''' child order's completed and rejected totals, and the line is marked Closed.
    ''' </summary>
    Protected Sub OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged
        'Returns to ReceiptFG Form
        Dim xSQL As String = ""
        Dim oBase As New BasePage
        Dim mTransNo As String
        Dim mItemCode As String
        Dim mItemName As String
        Dim lblStatus As Label
        Dim lblReceiptFromProduction As Label

        ' Cells 1 to 3 hold the child order, item code and item name. This depends on the gvList
        ' column order, and codes and names are HTML-decoded because bound text is encoded.
        mTransNo = gvList.SelectedRow.Cells(1).Text
        mItemCode = HttpUtility.HtmlDecode(gvList.SelectedRow.Cells(2).Text)
        mItemName = HttpUtility.HtmlDecode(gvList.SelectedRow.Cells(3).Text)

        lblStatus = gvList.SelectedRow.FindControl("lblStatus")
        lblReceiptFromProduction = gvList.SelectedRow.FindControl("lblReceiptFromProduction")

        ' Closed is the text PopulateItems gives status 2, which is the status this method writes
        ' after a receipt.
        If lblStatus.Text = "Closed" Then
            'Go to Receipt FG Form
            Session("transNo") = lblReceiptFromProduction.Text
            ' The receipt page receives the stored receipt number and the child order through
            ' session.
            Session("childPO") = mTransNo
            Response.Redirect("ReceiptFGForm.aspx")
        Else
            ' Everything below posts a receipt for one open line, taking the date, quantities and
            ' warehouses from the controls in the selected row.
            Dim pmTransNo As String = ""

            Dim oDT As New DataTable
            Dim nTransNo As Long = 0

            Dim txtReceiptDate As TextBox
            Dim gvGoodWhse As DropDownList
            Dim txtGoodQty As TextBox
            Dim gvSampleWhse As DropDownList
            Dim txtSampleQty As TextBox
            Dim gvDentedWhse As DropDownList
            Dim txtDentedQty As TextBox

            txtReceiptDate = gvList.SelectedRow.FindControl("txtReceiptDate")
            gvGoodWhse = gvList.SelectedRow.FindControl("cboGvGoodWhse")
            txtGoodQty = gvList.SelectedRow.FindControl("txtGoodQty")
            gvSampleWhse = gvList.SelectedRow.FindControl("cboGvSampleWhse")
            txtSampleQty = gvList.SelectedRow.FindControl("txtSampleQty")
            gvDentedWhse = gvList.SelectedRow.FindControl("cboGvDentedWhse")
            txtDentedQty = gvList.SelectedRow.FindControl("txtDentedQty")

            ' Checks run in order and stop at the first failure with a popup. A bucket with zero
            ' quantity and no warehouse passes. Good 5 with a blank warehouse is refused, while
            ' Good 0 with a blank warehouse is accepted.
            If Not IsDate(txtReceiptDate.Text) Then
                ShowPopupMessage("Invalid Receipt Date for " & mTransNo, "Invalid Entry")
                Exit Sub
            ElseIf Not IsNumeric(txtGoodQty.Text) Then
                ShowPopupMessage("Invalid numeric value for the Good Qty of " & mTransNo, "Invalid Entry")
                Exit Sub
            ElseIf CDbl(txtGoodQty.Text) > 0 And gvGoodWhse.SelectedValue = "" Then
                ShowPopupMessage("Please select a Good Warehouse for " & mTransNo, "No Good Warehouse Selected")
                Exit Sub
            ElseIf Not IsNumeric(txtSampleQty.Text) Then
                ShowPopupMessage("Invalid numeric value for the Sample Qty of " & mTransNo, "Invalid Entry")
                Exit Sub
            ElseIf CDbl(txtSampleQty.Text) > 0 And gvSampleWhse.SelectedValue = "" Then
                ShowPopupMessage("Please select a Sample Warehouse for " & mTransNo, "No Sample Warehouse Selected")
                Exit Sub
            ElseIf Not IsNumeric(txtDentedQty.Text) Then
                ShowPopupMessage("Invalid numeric value for the Dented Qty of " & mTransNo, "Invalid Entry")
                Exit Sub
            ElseIf CDbl(txtDentedQty.Text) > 0 And gvDentedWhse.SelectedValue = "" Then
                ShowPopupMessage("Please select a Dented Warehouse for " & mTransNo, "No Dented Warehouse Selected")
                Exit Sub
            End If

            ' Takes the numeric value of the last six characters of this branch's receipt numbers.
            ' For an empty table the result is 0.
            xSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " &
                   "FROM receiptfromproductionh " &
                   "where brcode='" & Session("brcode") & "'"
            oDT = oBase.GetSQLQuery(xSQL, Session("dbName"))
            For Each row In oDT.Rows
                nTransNo = row("MaxTrans")
                Exit For
            Next
            ' If the highest stored number is 41, the new one is RP-, then the branch code, then a
            ' dash and 000042; an empty table starts at 000001.
            pmTransNo = "RP-" & Session("brcode") & "-" & (nTransNo + 1).ToString.PadLeft(6, "0")

            ' The receipt header links back to the child order and to this parent order. Its
            ' warehouse is left blank, its type is Standard, and bomID and plannedQty are 0.
            xSQL = "Insert Into receiptfromproductionh ( " &
                " transno, " &
                " brcode, " &
                " warehouse, " &
                " transDate, " &
                " productionType, " &
                " productionTransNo, " &
                " productNo, " &
                " bomID, " &
                " childPO, " &
                " parentPO, " &
                " plannedQty, " &
                " isActive, " &
                " dtAdded, " &
                " addedByuser " &
                " ) Values ( " &
                " '" & Trim(pmTransNo) & "', " &
                " '" & Replace(Trim(Session("brcode")), "'", "''") & "', " &
                " '" & Replace(Trim(""), "'", "''") & "', " &
                " '" & Format(CDate(txtReceiptDate.Text), "yyyy-MM-dd") & "', " &
                " '" & Replace(Trim("Standard"), "'", "''") & "', " &
                " '" & Replace(Trim(mTransNo), "'", "''") & "', " &
                " '" & Replace(Trim(mItemCode), "'", "''") & "', " &
                " '" & Replace(Trim(0), "'", "''") & "', " &
                " '" & mTransNo & "', " &
                " '" & txtDocEntry.Text & "', " &
                " '" & 0 & "', " &
                " '1', " &
                " now(), " &
                " '" & Session("usercd") & "' " &
                " ) "
            ' The receipt lines below reuse pmTransNo, so they attach to this header.
            oBase.RunSQL(xSQL, Session("dbName"))


            ' Each bucket with a quantity above zero gets its own receipt line, adds to a child
            ' order total, and adds the quantity to stock in its chosen warehouse.
            If CDbl(txtGoodQty.Text) > 0 Then
                ' The Completed marker is written as transType on every receipt line this method
                ' creates.
                xSQL = "Insert Into receiptfromproductionl ( " &
                    " transno, " &
                    " brcode, " &
                    " lineType, " &
                    " wrhse, " &
                    " itemcd, " &
                    " itemnm, " &
                    " qty, " &
                    " transType, " &
                    " productionTransNo, " &
                    " isActive, " &
                    " dtAdded, " &
                    " addedByuser " &
                    " ) Values ( " &
                    " '" & Trim(pmTransNo) & "', " &
                    " '" & Session("brcode") & "', " &
                    " 'Items', " &
                    " '" & Replace(Trim(gvGoodWhse.SelectedValue), "'", "''") & "', " &
                    " '" & Replace(Trim(mItemCode), "'", "''") & "', " &
                    " '" & Replace(Trim(mItemName), "'", "''") & "', " &
                    " '" & CDbl(txtGoodQty.Text) & "', " &
                    " 'Completed', " &
                    " '" & Replace(Trim(mTransNo), "'", "''") & "', " &
                    " '1', " &
                    " now(), " &
                    " '" & Session("usercd") & "' " &
                    " ) "
                ' The child order header's completedQty grows by the good quantity.
                oBase.RunSQL(xSQL, Session("dbName"))

                '  updated the completedQty in productionOrderh
                xSQL = "Update productionorderh set " &
                       "    completedQty = (completedQty + " & CDbl(txtGoodQty.Text) & ") " &
                       " where transNo='" & Replace(Trim(mTransNo), "'", "''") & "' "
                ' Adds the good quantity to the child order's completedQty.
                oBase.RunSQL(xSQL, Session("dbName"))

                Dim mDS As New DataTable
                ' Checks whether this item already has a stock row for the branch and the chosen
                ' warehouse.
                xSQL = " Select itemcode " &
                       " From itemBranch " &
                       "  where itemcode='" & Replace(Trim(mItemCode), "'", "''") & "' " &
                       "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " &
                       "   and warehouse = '" & Replace(Trim(gvGoodWhse.SelectedValue), "'", "''") & "'"
                mDS = oBase.GetSQLQuery(xSQL, Session("dbName"))
                ' With no stock row, one is created with onHand equal to the received quantity;
                ' otherwise the quantity is added. Receiving 100 into a warehouse holding 40
                ' leaves 140.
                If mDS.Rows.Count = 0 Then
                    ' A newly created stock row starts with nothing committed or on order and stat
                    ' 1.
                    xSQL = "Insert into itemBranch ( " &
                           " itemcode, " &
                           " brcode, " &
                           " warehouse, " &
                           " onHand, " &
                           " isComitted, " &
                           " onOrder, " &
                           " stat " &
                           " ) Values ( " &
                           " '" & Replace(Trim(mItemCode), "'", "''") & "', " &
                           " '" & Session("brcode") & "', " &
                           " '" & Replace(gvGoodWhse.SelectedValue, "'", "''") & "', " &
                           " '" & CDbl(txtGoodQty.Text) & "', " &
                           " '" & 0 & "', " &
                           " '" & 0 & "', " &
                           " '1' " &
                           " ) "
                    ' Creates the stock row with the good quantity as its first onHand value.
                    oBase.RunSQL(xSQL, Session("dbName"))

                Else
                    ' Adds the good quantity to the onHand already held for this item, branch and
                    ' warehouse.
                    xSQL = "Update itemBranch set " &
                           "    onHand = (onHand + " & CDbl(txtGoodQty.Text) & ") " &
                           " where itemcode='" & Replace(Trim(mItemCode), "'", "''") & "' " &
                           "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " &
                           "   and warehouse = '" & Replace(Trim(gvGoodWhse.SelectedValue), "'", "''") & "'"
                    ' Updates the existing stock row in place.
                    oBase.RunSQL(xSQL, Session("dbName"))
                End If

            End If

            ' The sample bucket posts the same way as the good bucket. Its quantity also counts
            ' toward completedQty.
            If CDbl(txtSampleQty.Text) > 0 Then
                ' This receipt line is filed under the sample warehouse and carries the sample
                ' quantity.
                xSQL = "Insert Into receiptfromproductionl ( " &
                    " transno, " &
                    " brcode, " &
                    " lineType, " &
                    " wrhse, " &
                    " itemcd, " &
                    " itemnm, " &
                    " qty, " &
                    " transType, " &
                    " productionTransNo, " &
                    " isActive, " &
                    " dtAdded, " &
                    " addedByuser " &
                    " ) Values ( " &
                    " '" & Trim(pmTransNo) & "', " &
                    " '" & Session("brcode") & "', " &
                    " 'Items', " &
                    " '" & Replace(Trim(gvSampleWhse.SelectedValue), "'", "''") & "', " &
                    " '" & Replace(Trim(mItemCode), "'", "''") & "', " &
                    " '" & Replace(Trim(mItemName), "'", "''") & "', " &
                    " '" & CDbl(txtSampleQty.Text) & "', " &
                    " 'Completed', " &
                    " '" & Replace(Trim(mTransNo), "'", "''") & "', " &
                    " '1', " &
                    " now(), " &
                    " '" & Session("usercd") & "' " &
                    " ) "
                ' Writes the sample receipt line under the receipt header created above.
                oBase.RunSQL(xSQL, Session("dbName"))

                '  updated the completedQty in productionOrderh
                xSQL = "Update productionorderh set " &
                       "    completedQty = (completedQty + " & CDbl(txtSampleQty.Text) & ") " &
                       " where transNo='" & Replace(Trim(mTransNo), "'", "''") & "' "
                ' Sample quantity is added to completedQty, the same total the good quantity
                ' feeds.
                oBase.RunSQL(xSQL, Session("dbName"))

                Dim mDS As New DataTable
                ' Stock lookup for the sample warehouse, using the same item and branch.
                xSQL = " Select itemcode " &
                       " From itemBranch " &
                       "  where itemcode='" & Replace(Trim(mItemCode), "'", "''") & "' " &
                       "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " &
                       "   and warehouse = '" & Replace(Trim(gvSampleWhse.SelectedValue), "'", "''") & "'"
                mDS = oBase.GetSQLQuery(xSQL, Session("dbName"))
                ' Missing stock row means create; existing row means add. Both use the sample
                ' quantity.
                If mDS.Rows.Count = 0 Then
                    xSQL = "Insert into itemBranch ( " &
                           " itemcode, " &
                           " brcode, " &
                           " warehouse, " &
                           " onHand, " &
                           " isComitted, " &
                           " onOrder, " &
                           " stat " &
                           " ) Values ( " &
                           " '" & Replace(Trim(mItemCode), "'", "''") & "', " &
                           " '" & Session("brcode") & "', " &
                           " '" & Replace(gvSampleWhse.SelectedValue, "'", "''") & "', " &
                           " '" & CDbl(txtSampleQty.Text) & "', " &
                           " '" & 0 & "', " &
                           " '" & 0 & "', " &
                           " '1' " &
                           " ) "
                    ' Creates the stock row with the sample quantity as its onHand.
                    oBase.RunSQL(xSQL, Session("dbName"))

                Else
                    xSQL = "Update itemBranch set " &
                           "    onHand = (onHand + " & CDbl(txtSampleQty.Text) & ") " &
                           " where itemcode='" & Replace(Trim(mItemCode), "'", "''") & "' " &
                           "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " &
                           "   and warehouse = '" & Replace(Trim(gvSampleWhse.SelectedValue), "'", "''") & "'"
                    ' Adds the sample quantity to the existing onHand.
                    oBase.RunSQL(xSQL, Session("dbName"))
                End If
            End If

            ' The dented bucket posts its own receipt line and stock just like the others. It adds
            ' to the child order's rejectedQty, not completedQty.
            If CDbl(txtDentedQty.Text) > 0 Then
                ' This receipt line uses the dented warehouse and quantity.
                xSQL = "Insert Into receiptfromproductionl ( " &
                    " transno, " &
                    " brcode, " &
                    " lineType, " &
                    " wrhse, " &
                    " itemcd, " &
                    " itemnm, " &
                    " qty, " &
                    " transType, " &
                    " productionTransNo, " &
                    " isActive, " &
                    " dtAdded, " &
                    " addedByuser " &
                    " ) Values ( " &
                    " '" & Trim(pmTransNo) & "', " &
                    " '" & Session("brcode") & "', " &
                    " 'Items', " &
                    " '" & Replace(Trim(gvDentedWhse.SelectedValue), "'", "''") & "', " &
                    " '" & Replace(Trim(mItemCode), "'", "''") & "', " &
                    " '" & Replace(Trim(mItemName), "'", "''") & "', " &
                    " '" & CDbl(txtDentedQty.Text) & "', " &
                    " 'Completed', " &
                    " '" & Replace(Trim(mTransNo), "'", "''") & "', " &
                    " '1', " &
                    " now(), " &
                    " '" & Session("usercd") & "' " &
                    " ) "
                ' Writes the dented receipt line under the same receipt header.
                oBase.RunSQL(xSQL, Session("dbName"))

                '  updated the rejectedQty in productionOrderh
                xSQL = "Update productionorderh set " &
                       "    rejectedQty = (rejectedQty + " & CDbl(txtDentedQty.Text) & ") " &
                       " where transNo='" & Replace(Trim(mTransNo), "'", "''") & "' "
                ' Dented quantity raises rejectedQty on the child order.
                oBase.RunSQL(xSQL, Session("dbName"))

                Dim mDS As New DataTable
                ' Stock lookup for the dented warehouse.
                xSQL = " Select itemcode " &
                       " From itemBranch " &
                       "  where itemcode='" & Replace(Trim(mItemCode), "'", "''") & "' " &
                       "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " &
                       "   and warehouse = '" & Replace(Trim(gvDentedWhse.SelectedValue), "'", "''") & "'"
                mDS = oBase.GetSQLQuery(xSQL, Session("dbName"))
                ' Creates or increases the stock row for the dented warehouse with the dented
                ' quantity.
                If mDS.Rows.Count = 0 Then
                    xSQL = "Insert into itemBranch ( " &
                           " itemcode, " &
                           " brcode, " &
                           " warehouse, " &
                           " onHand, " &
                           " isComitted, " &
                           " onOrder, " &
                           " stat " &
                           " ) Values ( " &
                           " '" & Replace(Trim(mItemCode), "'", "''") & "', " &
                           " '" & Session("brcode") & "', " &
                           " '" & Replace(gvDentedWhse.SelectedValue, "'", "''") & "', " &
                           " '" & CDbl(txtDentedQty.Text) & "', " &
                           " '" & 0 & "', " &
                           " '" & 0 & "', " &
                           " '1' " &
                           " ) "
                    ' Creates the stock row with the dented quantity as its onHand.
                    oBase.RunSQL(xSQL, Session("dbName"))

                Else
                    xSQL = "Update itemBranch set " &
                           "    onHand = (onHand + " & CDbl(txtDentedQty.Text) & ") " &
                           " where itemcode='" & Replace(Trim(mItemCode), "'", "''") & "' " &
                           "   and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " &
                           "   and warehouse = '" & Replace(Trim(gvDentedWhse.SelectedValue), "'", "''") & "'"
                    ' Adds the dented quantity to the existing onHand.
                    oBase.RunSQL(xSQL, Session("dbName"))
                End If
            End If

            'Update Item's Receipt Status in Parent Production Screen to CLOSED
            xSQL = "Update productionparent1 set " &
                   "    RFP = @rfp, " &
                   "    goodwhscode = @goodWhse, " &
                   "    goodQty = '" & CDbl(txtGoodQty.Text) & "', " &
                   "    samplewhscode = @sampleWhse, " &
                   "    sampleQty = '" & CDbl(txtSampleQty.Text) & "', " &
                   "    dentedwhscode = @dentedWhse, " &
                   "    dentedQty = '" & CDbl(txtDentedQty.Text) & "', " &
                   "    receiptDate = '" & Format(CDate(txtReceiptDate.Text), "yyyy-MM-dd") & "', " &
                   "    `status` = '2' " &
                   " where docentry=@docEntry " &
                   "   and childPO =@childPO "
            ' Stores the new receipt number in RFP, saves the row's quantities, warehouses and
            ' date, and sets status 2. The line then reads as Closed, and a later selection goes
            ' straight to its receipt.
            Dim cnUpd As MySqlConnection = oBase.GetConnection(Session("dbName"))
            Dim cmdUpd As New MySqlCommand(xSQL, cnUpd)
            ' The receipt number and warehouse codes go in as parameters, while the quantities and
            ' date are written into the text.
            cmdUpd.Parameters.AddWithValue("@rfp", pmTransNo)
            cmdUpd.Parameters.AddWithValue("@goodWhse", gvGoodWhse.SelectedValue)
            cmdUpd.Parameters.AddWithValue("@sampleWhse", gvSampleWhse.SelectedValue)
            cmdUpd.Parameters.AddWithValue("@dentedWhse", gvDentedWhse.SelectedValue)
            cmdUpd.Parameters.AddWithValue("@docEntry", txtDocEntry.Text)
            cmdUpd.Parameters.AddWithValue("@childPO", Trim(mTransNo))
            ' Opened explicitly because ExecuteNonQuery needs an open connection.
            cnUpd.Open()
            cmdUpd.ExecuteNonQuery()
            cmdUpd.Dispose()
            cnUpd.Close()

            ' Reloading turns the posted line to Closed, so OnRowDataBound locks its inputs.
            PopulateItems()

        End If

    End Sub

    ''' <summary>
    ''' Opens an existing finished-goods receipt from a link in the grid. The link's CommandArgument
    ''' must split on semicolons into at least three values.
    ''' </summary>
    Protected Sub ViewReceiptFromProd(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim xSQL As String = ""
        Dim oBase As New BasePage
        Dim tokens As String() = (TryCast(sender, LinkButton).CommandArgument.ToString()).Split(";"c)
        Dim mTransNo As String = tokens(0)
        Dim mChildPO As String = tokens(1)
        Dim mProd As String = tokens(2)

        '  tokens(0) is for transNo
        '  tokens(1) is for childPO
        '  tokens(2) is for production transaction
        Session("transNo") = mTransNo
        ' The receipt page receives its document and child order through these two session keys.
        Session("childPO") = mChildPO

        '//Redirect to Receipt FG Page
        Response.Redirect("ReceiptFGForm.aspx")
    End Sub

    ''' <summary>
    ''' Rebuilds the print menu with one link per active layout registered under module 74 and
    ''' document type I. Each link opens the report page in a new window for the document number in
    ''' Session("docEntry").
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim oBase As New BasePage
        Dim oDT As New DataTable
        Dim xSQL As String = ""
        Dim mList As String = ""

        ' Clearing first means repeated calls do not duplicate menu entries.
        ulPrint.Controls.Clear()
        ' Only active layouts for this module and document type are listed.
        xSQL = "SELECT layoutID, " &
               "        layoutName " &
               "FROM RPTLOUT " &
               "Where isActive=1 " &
               "     and moduleID = '" & 74 & "' " &
               "     and docType = 'I' "
        oDT = oBase.GetSQLQuery(xSQL, Session("dbName"))
        For Each row In oDT.Rows
            ' Returning false from the click handler keeps the browser from following the # link
            ' after the report window opens. Query values m, l and t are the module, layout id and
            ' document number.
            mList = "<li style='padding-6'> " &
                    "       <a class='dropdown-item' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & 74 & "&l=" & row("layoutID") & "&t=" & Session("docEntry") & """); return false;'> " &
                    " " &
                    "         <div class='dropdown-message small'>" & row("layoutName") & "</div> " &
                    "       </a> " &
                    "       <div class='dropdown-divider'></div>  " &
                    " </li> "

            ' Each entry is added as raw HTML, so layout names appear exactly as stored.
            ulPrint.Controls.Add(New LiteralControl(mList))
        Next
    End Sub

    ''' <summary>
    ''' Opens the issue page for the parent order as a whole. Both childPO and parentPO carry the
    ''' parent's DocEntry, and an empty transNo means a new issue.
    ''' </summary>
    Protected Sub btnIssueForProduction_Click(sender As Object, e As EventArgs) Handles btnIssueForProduction.Click

        Session("transNo") = ""
        ' childPO is set to the parent's DocEntry here, unlike ViewIssueForProd, which puts the
        ' child order number there.
        Session("childPO") = txtDocEntry.Text

        Session("parentPO") = txtDocEntry.Text

        ' Redirect ends the response, so nothing after it runs.
        Response.Redirect("issuerawmaterialsForm.aspx")

    End Sub

    ''' <summary>
    ''' Lists every raw-material issue line whose issue header names this parent order, newest
    ''' first. The line total is price times issued: 2.5 times 40 is 100.
    ''' </summary>
    Public Sub PopulateGoodsIssueList()
        Dim xSQL As String
        Dim oBase As New BasePage
        Dim oDT As New DataTable

        xSQL = ""
        ' A missing unit price reads as 0, so the total is 0 rather than NULL. The header join is
        ' filtered on parentPO, so lines without a header are not listed.
        xSQL = "select p.itemcd, " &
               "       p.itemnm, " &
               "       p.issued, " &
               "       p.lID, " &
               "       i.manageItemBy, " &
               "       ifnull(p.unitprice,0) as uprice, " &
               "       (ifnull(p.unitprice,0) * issued) as totalprice, " &
               "       ifnull(p.wrhse,'') as wrhse, " &
               "       p.ocrCode as ocrCode, " &
               "       p.ocrCode2 as ocrCode2, " &
               "       p.ocrCode3 as ocrCode3, " &
               "       p.ocrCode4 as ocrCode4, " &
               "       p.ocrCode5 as ocrCode5 " &
               "From issueRawMaterialsl p " &
               "Left Join issueRawMaterialsh h on h.transno = p.transNo " &
               "Left Join Item I on p.itemcd = I.itmcode " &
               "where h.parentPO='" & txtDocEntry.Text & "' " &
               "Order by p.dtAdded desc "
        ' Runs with the current text of txtDocEntry. In new mode that text is empty, which
        ' ClearFields leaves behind.
        oDT = oBase.GetSQLQuery(xSQL, Session("dbName"))

        ' Bound directly from the query result; nothing is kept in view state for this grid.
        gvGoodIssueList.DataSource = oDT
        gvGoodIssueList.DataBind()

    End Sub

End Class
