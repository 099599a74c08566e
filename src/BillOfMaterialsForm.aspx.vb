Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Maintains bills of materials for a product: a header row in bomproduct and component rows in
''' bomrawmaterials, all read and written through BasePage.GetSQLQuery and RunSQL against the
''' database named in Session("dbName"). Init checks the login and fills the master page labels; the
''' first load fills the warehouse and price-list dropdowns and then runs LoadData, which either
''' restores an in-progress entry from session or starts fresh. Picking a product fills the BOM
''' dropdown, and picking a BOM loads its header (LoadBOM) and components (PopulateItems). A new
''' BOM's components are staged under bomID '0' and tagged with the current user; posting inserts
''' the header and then moves those staged rows to the new bomID. Actions that end in a redirect
''' back to this page call SaveSession first, so that LoadData and GetSession can put the form back
''' as it was.
''' </summary>
Public Class BillOfMaterialsForm
    Inherits System.Web.UI.Page
    Private Property txtTransDate As Object

    'Displaying Integer/Quantity Value
    Function DisplayQty(iValue As String) As String
        ' Returns an empty string for non-numeric input; otherwise converts to Double and applies
        ' the format pattern held in Session("Q_FormatQty"), so the pattern must contain a {0}
        ' placeholder.
        DisplayQty = ""

        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function

    'Formatting Price Value
    Function DisplayPrice(iValue As Double) As String
        ' Same pattern as DisplayQty but uses Session("Q_FormatPrice"); the caller's value is
        ' converted to Double before the call.
        DisplayPrice = ""

        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
        End If
    End Function

    'Formatting Percentage Value
    Function DisplayPercent(iValue As Double) As String
        ' Formats with Session("Q_FormatPercent"); LoadBOM passes percentYield, which the query
        ' defaults to 0 when null.
        DisplayPercent = ""

        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
        End If
    End Function

    ''' <summary>
    ''' Without a user code the request is redirected to the login page; Response.Redirect(url) ends
    ''' the response by default, so the label assignments below run only for a logged-in user.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim mLabel As New Label
        ' The Label created above is replaced at once by the master page's control; the master
        ' must contain lblName, lblBranch, lblDepartment and lblModule, because a missing control
        ' gives Nothing and setting Text then throws.
        mLabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        mLabel.Text = Session("usernm")

        mLabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        mLabel.Text = Session("brnme")

        mLabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        mLabel.Text = Session("departmentName")

        mLabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        mLabel.Text = mTitle
    End Sub

    ''' <summary>
    ''' Init runs before Load, so the login check and header labels are in place before any data is
    ''' queried.
    ''' </summary>
    Private Sub BillOfMaterialsForm_Init(sender As Object, e As EventArgs) Handles Me.Init

        InitiatePageDisplay("Bill of Materials")

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Dropdowns and data are loaded only on the first request; postbacks rely on the controls
        ' keeping their items between requests. Warehouse and price-list items must exist before
        ' LoadData, because GetSession and ClearFields select values and indexes in those lists.
        If Not IsPostBack Then
            PopulateWarehouse()
            PopulatePriceList()
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Fills cboWarehouse with active warehouses sorted by name, using the code as the item value;
    ''' ClearFields and btnAddNew_Click select index 0, so at least one active warehouse is
    ''' expected.
    ''' </summary>
    Public Sub PopulateWarehouse()
        Dim dt As New DataTable
        Dim basePage As New BasePage
        Dim strSQL As String = ""

        strSQL = "select warehouseCode,warehouseName " &
                    "from Warehouse where isactive=1 Order by warehouseName "
        dt = basePage.GetSQLQuery(strSQL, Session("dbName"))

        cboWarehouse.Items.Clear()

        For Each dr In dt.Rows
            cboWarehouse.Items.Add(New ListItem(dr("warehouseName"), dr("warehouseCode")))
        Next

    End Sub

    ''' <summary>
    ''' The first SELECT adds a blank entry with value 0, which stands for "no price list" and
    ''' matches the 0 that LoadBOM substitutes for a null listnum.
    ''' </summary>
    Public Sub PopulatePriceList()
        Dim dt As New DataTable
        Dim basePage As New BasePage
        Dim strSQL As String = ""

        strSQL = "(select 0 as listnum, '' as listName) UNION " &
                    "(select ifnull(listNum,0) as listNum, ifnull(listName,'') as listName " &
                    "from pricelist where isactive=1 Order by listNum) "
        dt = basePage.GetSQLQuery(strSQL, Session("dbName"))

        cboPricelist.Items.Clear()

        For Each dr In dt.Rows
            cboPricelist.Items.Add(New ListItem(dr("listName"), dr("listNum")))
        Next

    End Sub

    ''' <summary>
    ''' Resets the header inputs to blanks, except percent yield, which becomes "0". Setting
    ''' cboBoMType.SelectedValue to "Production" requires that value in the list, or the setter
    ''' throws.
    ''' </summary>
    Public Sub ClearFields()
        txtBoMName.Text = ""
        txtXQty.Text = ""
        cboWarehouse.SelectedIndex = 0
        cboBoMType.SelectedValue = "Production"
        txtProductionStdCost.Text = ""
        txtPlannedAverageProductionSize.Text = ""
        cboPricelist.SelectedIndex = 0
        txtdistRule.Text = ""
        txtPercentYield.Text = "0"
        txtByProductNo.Text = ""
        cboYield.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The flag drives every header input except production standard cost, which stays disabled in
    ''' both modes. The by-product search button is hidden rather than disabled.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtBoMName.Enabled = mEnable
        txtXQty.Enabled = mEnable
        cboWarehouse.Enabled = mEnable
        cboBoMType.Enabled = mEnable
        txtProductionStdCost.Enabled = False
        txtPlannedAverageProductionSize.Enabled = mEnable
        cboPricelist.Enabled = mEnable
        txtdistRule.Enabled = mEnable
        cboYield.Enabled = mEnable
        txtPercentYield.Enabled = mEnable
        txtByProductNo.Enabled = mEnable

        btnSearchByProduct.Visible = mEnable
    End Sub

    ''' <summary>
    ''' The list value is a string and is converted to Double for LoadBOM; the placeholder item has
    ''' value "0".
    ''' </summary>
    Protected Sub cboBoMName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboBoMName.SelectedIndexChanged
        LoadBOM(cboBoMName.SelectedValue)
    End Sub

    ''' <summary>
    ''' A zero id is the placeholder item: the header is cleared and locked. Otherwise the header is
    ''' read into locked fields, and btnEdit unlocks it. Both paths end in PopulateItems, which
    ''' filters by cboBoMName.SelectedValue rather than by this parameter.
    ''' </summary>
    Public Sub LoadBOM(ByVal bomID As Double)
        If bomID = 0 Then
            ClearFields()
            EnableFields(False)
            btnRemoved.Visible = False
            btnEdit.Visible = False
        Else
            EnableFields(False)
            Dim basePage As New BasePage
            Dim dt As New DataTable
            Dim strSQL As String = ""

            ' ifnull defaults give the listnum, distRule, percentYield, yieldUoM, byProductNo and
            ' warehouse columns a value the controls below can accept when the column is null.
            strSQL = "select " &
                        "   b.bomType, " &
                        "   b.xQty, " &
                        "   b.brcode, " &
                        "   ifnull(b.listnum,0) as listnum, " &
                        "   ifnull(b.distRule,'') as distRule, " &
                        "   ifnull(b.percentYield,0) as percentYield, " &
                        "   ifnull(b.yieldUoM,'Percentage') as yieldUoM, " &
                        "   ifnull(b.byProductNo,'') as byProductNo, " &
                        "   b.prodStandardCost, " &
                        "   ifnull(b.warehouse,'') as warehouse, " &
                        "   ifnull(w.warehouseName,'') as warehouseName, " &
                        "   b.plannedAverageProductionSize " &
                        "From bomproduct b Left Join Warehouse w on b.warehouse=w.wareHouseCode " &
                        "Where b.bomID='" & bomID & "'"

            dt = basePage.GetSQLQuery(strSQL, Session("dbName"))

            ' Remove and Edit are offered only when the header row exists. Apply Changes is
            ' disabled in both branches, but PopulateItems at the end resets it from
            ' btnPost.Visible.
            If dt.Rows.Count > 0 Then
                btnRemoved.Visible = True
                btnEdit.Visible = True
                btnApplyChanges.Enabled = False
            Else
                btnRemoved.Visible = False
                btnEdit.Visible = False
                btnApplyChanges.Enabled = False
            End If

            ' Only the first row is used. Each SelectedValue assignment needs the stored value to
            ' be present in its dropdown, or the setter throws.
            For Each dr In dt.Rows
                txtXQty.Text = DisplayQty(dr("xQty"))
                cboWarehouse.SelectedValue = dr("warehouse")
                cboBoMType.SelectedValue = dr("bomType")
                txtProductionStdCost.Text = DisplayPrice(dr("prodStandardCost"))
                txtPlannedAverageProductionSize.Text = dr("plannedAverageProductionSize")
                cboPricelist.SelectedValue = dr("listnum")
                txtdistRule.Text = dr("distRule")
                txtPercentYield.Text = DisplayPercent(dr("percentYield"))
                cboYield.SelectedValue = dr("YieldUoM")
                txtByProductNo.Text = dr("byProductNo")
                Exit For
            Next
        End If

        PopulateItems()
    End Sub

    ''' <summary>
    ''' Loads the selected BOM's components. When the placeholder "0" is selected, the second
    ''' condition limits the rows to those staged by the current user, so two users building new
    ''' BOMs at once each see only their own rows. Rows are shown in the order they were added.
    ''' </summary>
    Public Sub PopulateItems()
        Dim basePage As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""

        strSQL = "select " &
                    "b.itemcode, " &
                    "       i.itmnme, " &
                    "       b.qty, " &
                    "       b.rawID, " &
                    "       b.UoM, " &
                    "       b.issueMethod, " &
                    "       ifnull(b.unitPrice,0) as unitprice, " &
                    "       b.brcode, " &
                    "       ifnull(b.warehouse,'') as warehouseCode, " &
                    "       ifnull(w.warehousename,'') as warehousename, " &
                    "       ifnull(i.UnitPrice,0) as UnitPrice " &
                    "From bomrawmaterials b Left Join Item I on b.itemCode = i.itmcode " &
                    "Left Join Warehouse w on b.warehouse = w.warehousecode " &
                    "where b.bomID='" & SqlLiteral(cboBoMName.SelectedValue) & "' " &
                    "   and (b.bomID <> '0' or b.addedByUser = '" & Session("usercd") & "')  Order by b.dtAdded "
        dt = basePage.GetSQLQuery(strSQL, Session("dbName"))
        gvList.DataSource = dt
        gvList.DataBind()

        ' btnPost.Visible serves as the entry/edit-mode flag: the grid is editable only while a
        ' post is pending.
        If btnPost.Visible Then
            EnableDisableGvList(True)
            btnApplyChanges.Enabled = True
        Else
            EnableDisableGvList(False)
            btnApplyChanges.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Every data row must contain the four template controls, because TryCast yields Nothing and
    ''' the Enabled assignment would throw. The grid column at index 7, the add-item button and the
    ''' serial-number entry follow the same flag.
    ''' </summary>
    Public Sub EnableDisableGvList(ByVal mEnable As Boolean)
        For Each dr In gvList.Rows
            Dim mUnitPrice As TextBox = TryCast(dr.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim mQty As TextBox = TryCast(dr.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim mIssueMethod As DropDownList = TryCast(dr.Cells(0).FindControl("cboIssueMethod"), DropDownList)
            Dim mWarehouse As DropDownList = TryCast(dr.Cells(0).FindControl("cboGvWarehouse"), DropDownList)

            mQty.Enabled = mEnable
            mUnitPrice.Enabled = mEnable
            mIssueMethod.Enabled = mEnable
            mWarehouse.Enabled = mEnable
        Next

        gvList.Columns(7).Visible = mEnable
        btnAddItem.Visible = mEnable
        txtItemSerialNo.Enabled = mEnable
        btnAddItemBySerial.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Resets to the placeholder so that btnPost inserts a new header. Defaults are quantity 1,
    ''' standard cost 0.00 and planned size 1. The name textbox replaces the dropdown, the product
    ''' number is locked, and PopulateItems then shows this user's staged rows in an editable grid
    ''' because btnPost is now visible.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        cboBoMName.SelectedIndex = 0
        txtProductNo.Enabled = False
        ClearFields()
        EnableFields(True)
        txtXQty.Text = "1"
        cboWarehouse.SelectedIndex = 0
        txtProductionStdCost.Text = "0.00"
        txtPlannedAverageProductionSize.Text = "1"

        txtBoMName.Visible = True
        cboBoMName.Visible = False

        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnRemoved.Visible = False
        btnAddNew.Visible = False

        PopulateItems()
    End Sub

    ''' <summary>
    ''' Accepts only active inventory items of type 'Items'. When no row matches, nothing changes:
    ''' the product name label and the BOM list keep their previous content. When a row is found,
    ''' the label takes the last row's name and the BOM list is rebuilt.
    ''' </summary>
    Protected Sub txtProductNo_TextChanged(sender As Object, e As EventArgs) Handles txtProductNo.TextChanged
        Dim basePage As New BasePage
        Dim strSQL As String = ""
        Dim dt As New DataTable

        strSQL = "Select distinct    i.itmcode as itmcode,    i.itmnme as itmnme from Item i where i.itemType = 'Items'" &
                            "        and i.isActive = 1        and i.invntItem = 1" &
                            "        and  i.itmcode = '" & SqlLiteral(txtProductNo.Text) & "'" &
                            "order by itmnme "
        dt = basePage.GetSQLQuery(strSQL, Session("dbName"))

        If dt.Rows.Count > 0 Then
            For Each dr In dt.Rows
                lblProductName.Text = dr("itmnme")
            Next

            PopulateProductBOM(txtProductNo.Text)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the BOM dropdown with a placeholder of value "0" at index 0. The placeholder reads
    ''' "Please add a new BOM" and the name textbox is shown when the product has no active BOMs;
    ''' otherwise the dropdown is shown with the product's BOMs sorted by name.
    ''' </summary>
    Public Sub PopulateProductBOM(ByVal productNo As String)
        Dim basePage As New BasePage
        Dim strSQL As String = ""
        Dim dt As New DataTable

        cboBoMName.Items.Clear()

        strSQL = "Select distinct    i.bomID as bomID,    i.bomName as bomName " &
                    "from bomproduct i where i.isActive = 1 " &
                    "   and i.productNo = '" & SqlLiteral(productNo) & "'" &
                    "order by bomName "
        dt = basePage.GetSQLQuery(strSQL, Session("dbName"))

        If dt.Rows.Count = 0 Then
            txtBoMName.Visible = True
            cboBoMName.Visible = False

            cboBoMName.Items.Add(New ListItem("Please add a new BOM", "0"))
        Else
            txtBoMName.Visible = False
            cboBoMName.Visible = True

            cboBoMName.Items.Add(New ListItem("Select a BOM", "0"))
            For Each dr In dt.Rows
                cboBoMName.Items.Add(New ListItem(dr("bomName"), dr("bomID")))
            Next
        End If

        ' Add New visibility follows the product textbox, not the productNo argument; LoadData
        ' passes Session("productNo"), which can differ from the textbox.
        If Trim(txtProductNo.Text) = "" Then
            btnAddNew.Visible = False
        Else
            btnAddNew.Visible = True
        End If

        ' The string "0" is converted implicitly to index 0, which selects the placeholder before
        ' the component grid is refreshed.
        cboBoMName.SelectedIndex = "0"
        PopulateItems()
    End Sub

    ''' <summary>
    ''' Deletes only the current user's staged rows (bomID '0'), so components left over from an
    ''' abandoned new BOM do not appear when a fresh one is started.
    ''' </summary>
    Public Sub InitializeRawMaterials()
        Dim basePage As New BasePage
        Dim strSQL As String = ""

        strSQL = "Delete from bomrawmaterials Where bomID='0' " &
                        "   and addedByUser = '" & Session("usercd") & "'"
        basePage.RunSQL(strSQL, Session("dbName"))
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Dim basePage As New BasePage
        Dim strSQL As String = ""

        ' Staged rows are discarded only while the placeholder is selected; changes already
        ' written to an existing BOM's components stay in place.
        If CDbl(cboBoMName.SelectedValue) = 0 Then
            strSQL = "Delete from bomrawmaterials Where bomID='0' " &
                            "   and addedByUser = '" & Session("usercd") & "'"
            basePage.RunSQL(strSQL, Session("dbName"))
        End If

        InitializeSession()
        Response.Redirect("../default.aspx")
    End Sub

    Public Sub LoadData()
        ' SaveSession stores a Boolean, and True becomes "True" as a string, which UCase turns
        ' into "TRUE". InitializeSession's empty string or a False value takes the fresh-start
        ' branch.
        If UCase(Session("isEntry")) = "TRUE" Then
            ClearFields()
            EnableFields(True)
            txtProductNo.Enabled = False
            txtProductNo.Text = ""

            ' The BOM list must be rebuilt before GetSession, because GetSession selects the saved
            ' BOM by value and also sets btnPost.Visible from Session("isEntry").
            PopulateProductBOM(Session("productNo"))
            GetSession()

            ' After the restore, the saved selection decides whether a new name is being typed or
            ' an existing BOM is being edited; Add New is hidden either way.
            If CDbl(cboBoMName.SelectedValue) = 0 Then
                txtBoMName.Visible = True
                btnAddNew.Visible = False
                cboBoMName.Visible = False
            Else
                txtBoMName.Visible = False
                btnAddNew.Visible = False
                cboBoMName.Visible = True
            End If

            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnRemoved.Visible = False
            btnAddNew.Visible = False
        Else
            ' Fresh start: session keys are cleared and staged rows deleted. Session("productNo")
            ' is not among the keys InitializeSession clears, so the BOM list of the last product
            ' is loaded again.
            EnableFields(False)
            InitializeSession()
            InitializeRawMaterials()
            PopulateProductBOM(Session("productNo"))
            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = False
            btnRemoved.Visible = False
        End If

        PopulateItems()
    End Sub

    Public Sub ViewData()
        Dim basePage As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""

        strSQL = "select " &
                    "   transno, " &
                    "   brcode, " &
                    "   status, " &
                    "   transDate, " &
                    "   remarks, " &
                    "   ttlqty, " &
                    "   nobox, " &
                    "   prfno " &
                    "From trin " &
                    "Where transno='" & SqlLiteral(Trim(txtBoMName.Text)) & "'"
        dt = basePage.GetSQLQuery(strSQL, Session("dbName"))

        For Each dr In dt.Rows
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Soft-deletes the header and its active components by setting isActive to 0 with a deletion
    ''' time and user. SaveSession followed by a redirect to the same URL makes Page_Load run as a
    ''' first request, and LoadData then restores the form from session.
    ''' </summary>
    Protected Sub btnRemoved_Click(sender As Object, e As EventArgs) Handles btnRemoved.Click
        Dim strSQL As String = ""
        Dim basepage As New BasePage

        strSQL = "Update bomproduct SET " & _
                "   isActive = 0, " & _
                "   dtDeleted = now(), " & _
                "   deletedByUser = '" & Session("usercd") & "' " & _
                "WHERE bomID = '" & SqlLiteral(cboBoMName.SelectedValue) & "'"
        basepage.RunSQL(strSQL, Session("dbName"))

        strSQL = "Update bomrawmaterials SET " & _
                "    isActive = 0, " & _
                "  dtDeleted = now(), " & _
                "   deletedByUser = '" & Session("usercd") & "' " & _
                "where bomID='" & SqlLiteral(cboBoMName.SelectedValue) & "' " & _
                "       and isActive = 1 "
        basepage.RunSQL(strSQL, Session("dbName"))

        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields() = True Then
            Dim strSQL As String = ""
            Dim basePage As New BasePage
            Dim dt As New DataTable
            Dim bomID As Long = 0

            ' A blank or non-numeric yield is stored as 0 instead of failing validation.
            If IsNumeric(txtPercentYield.Text) = False Then
                txtPercentYield.Text = 0
            End If

            ' The placeholder selection means a new BOM, so a header row is inserted. Otherwise
            ' the selected header is updated; its name and product number are not changed on that
            ' path.
            If CDbl(cboBoMName.SelectedValue) = 0 Then
                strSQL = "Insert Into bomproduct ( " &
                            "bomName, " &
                            " productNo, " &
                            " bomType, " &
                            " xQty, " &
                            " brcode, " &
                            " warehouse, " &
                            " prodStandardCost, " &
                            " plannedAverageProductionSize, " &
                            " listNum, " &
                            " distRule, " &
                            " percentYield, " &
                            " yieldUoM, " &
                            " byProductNo, " &
                            " isActive, " &
                            " dtAdded, " &
                            " addedByUser " &
                            " ) Values ( " &
                            " '" & Trim(SqlLiteral(txtBoMName.Text)) & "', " &
                            " '" & Trim(SqlLiteral(txtProductNo.Text)) & "', " &
                            " '" & Trim(SqlLiteral(cboBoMType.SelectedValue)) & "', " &
                            " '" & CDbl(txtXQty.Text) & "', " &
                            " '" & Trim(SqlLiteral(Session("brcode"))) & "', " &
                            " '" & Trim(SqlLiteral(cboWarehouse.SelectedValue)) & "', " &
                            " '" & CDbl(txtProductionStdCost.Text) & "', " &
                            " '" & CDbl(txtPlannedAverageProductionSize.Text) & "', " &
                            " '" & Trim(SqlLiteral(cboPricelist.SelectedValue)) & "', " &
                            " '" & Trim(SqlLiteral(txtdistRule.Text)) & "', " &
                            " '" & CDbl(txtPercentYield.Text) & "', " &
                            " '" & SqlLiteral(cboYield.SelectedValue) & "', " &
                            " '" & Trim(SqlLiteral(txtByProductNo.Text)) & "', " &
                            " '" & "1" & "', " &
                            " now(), " &
                            " '" & Session("usercd") & "' " &
                            " ) "
                basePage.RunSQL(strSQL, Session("dbName"))

                ' The new id is read back by the name and user, newest first. ValidateFields has
                ' already rejected a name that exists anywhere in bomproduct, so this finds the
                ' row just inserted.
                strSQL = "Select bomID " &
                            "From bomproduct " &
                            "Where bomName  = '" & Trim(SqlLiteral(txtBoMName.Text)) & "' " &
                            "   and addedByUser = '" & Session("usercd") & "' " &
                            "Order by dtAdded desc " &
                            "Limit 1"
                dt = basePage.GetSQLQuery(strSQL, Session("dbName"))

                ' If no row comes back, bomID stays 0 and the update below leaves the staged rows
                ' under '0'.
                For Each dr In dt.Rows
                    bomID = dr("bomID")
                Next

                ' Moves this user's staged components onto the new header. Without this step they
                ' would stay under '0' and be deleted by the next InitializeRawMaterials or
                ' Cancel.
                strSQL = "Update bomrawmaterials SET " &
                                "    bomID = '" & bomID & "' " &
                                " where bomID='0' " &
                                "       and addedByUser='" & Session("usercd") & "'"
                basePage.RunSQL(strSQL, Session("dbName"))
            Else
                strSQL = "Update bomproduct SET " &
                            "   bomType = '" & Trim(SqlLiteral(cboBoMType.SelectedValue)) & "', " &
                            "   xQty = '" & CDbl(txtXQty.Text) & "', " &
                            "   brcode = '" & Trim(SqlLiteral(Session("brcode"))) & "', " &
                            "   warehouse = '" & Trim(SqlLiteral(cboWarehouse.SelectedValue)) & "', " &
                            "   listNum = '" & Trim(SqlLiteral(cboPricelist.SelectedValue)) & "', " &
                            "   distRule = '" & Trim(SqlLiteral(txtdistRule.Text)) & "', " &
                            "   percentYield = '" & CDbl(txtPercentYield.Text) & "', " &
                            "   yieldUoM = '" & SqlLiteral(cboYield.SelectedValue) & "', " &
                            "   byProductNo = '" & Trim(SqlLiteral(txtByProductNo.Text)) & "', " &
                            "   prodStandardCost = '" & CDbl(txtProductionStdCost.Text) & "', " &
                            "   plannedAverageProductionSize = '" & CDbl(txtPlannedAverageProductionSize.Text) & "', " &
                            "   dtLastModified = now(), " &
                            "   lastModifiedByUser = '" & Session("usercd") & "' " &
                            "WHERE bomID = '" & SqlLiteral(cboBoMName.SelectedValue) & "'"
                basePage.RunSQL(strSQL, Session("dbName"))

                ' The existing id is taken from the dropdown so the sales-BOM update below can use
                ' it on both paths.
                bomID = CLng(cboBoMName.SelectedValue)
            End If

            ' Any type other than "Production" flags the product item as a sales BOM and stores
            ' this bomID on it. Saving the BOM later as Production does not clear the flag.
            If cboBoMType.SelectedValue <> "Production" Then
                'meaning it is a salesBOM, need to update the table items
                strSQL = "update item set " & _
                            "    isSalesBOM = '1', " & _
                            "  bomID = '" & bomID & "', " & _
                            "   dtlastmodified = now(), " & _
                            "   lastmodifiedbyuser = '" & Session("usercd") & "' " & _
                            "where itmcode = '" & SqlLiteral(txtProductNo.Text) & "' "
                basePage.RunSQL(strSQL, Session("dbname"))
            End If

            ' Leaves entry mode and clears the saved form state before redirecting to a fresh copy
            ' of the page.
            Session("isEntry") = False
            InitializeSession()
            ClearFields()

            EnableFields(False)
            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = False
            btnRemoved.Visible = False
            btnAddNew.Visible = False

            ShowPopupMessage("Record Successfully Saved!", "Saved!")
            Response.Redirect("BillofMaterialsForm.aspx")
        End If
    End Sub

    ''' <summary>
    ''' A name is required only for a new BOM, and quantity and planned size must be numeric.
    ''' Percent yield is not checked here because btnPost_Click replaces a non-numeric value with 0.
    ''' </summary>
    Function ValidateFields() As Boolean
        If CDbl(cboBoMName.SelectedValue) = 0 Then
            If Trim(txtBoMName.Text) = "" Then
                ShowPopupMessage("Please enter a BOM name", "Invalid Entry!")
                Return False
            End If
        End If

        If IsNumeric(txtXQty.Text) = False Then
            ShowPopupMessage("Please enter a valid numeric value in the no of quantity.", "Invalid Entry!")
            Return False
        End If

        If IsNumeric(txtPlannedAverageProductionSize.Text) = False Then
            ShowPopupMessage("Please enter a valid numeric value in the Planned Average Production Size.", "Invalid Entry!")
            Return False
        End If

        If CDbl(cboBoMName.SelectedValue) = 0 Then
            Dim dt As New DataTable
            Dim strSQL As String = ""
            Dim basePage As New BasePage

            ' The uniqueness check has no isActive filter, so the name of a removed BOM still
            ' counts as taken.
            strSQL = "select bomID " &
                        "From bomproduct where bomName='" & Trim(SqlLiteral(txtBoMName.Text)) & "' "
            dt = basePage.GetSQLQuery(strSQL, Session("dbName"))

            If dt.Rows.Count > 0 Then
                ShowPopupMessage("BOM name already exists. Kindly enter a new BOM name", "Already Exists!")
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Bound from the grid markup. The LinkButton's CommandArgument is matched against the itemcode
    ''' column, so every matching active row for that item is affected.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim basePage As New BasePage
        Dim strSQL As String = ""
        Dim rawID As String = TryCast(sender, LinkButton).CommandArgument

        ' For a new BOM the staged rows are deleted outright, limited to this user's rows. For a
        ' saved BOM the rows are soft-deleted with a modification time and user.
        If cboBoMName.SelectedIndex = 0 Then
            strSQL = "Delete From bomrawmaterials " &
                        "Where bomID = '" & SqlLiteral(cboBoMName.SelectedValue) & "' " &
                        "   and isActive = 1 " &
                        "   and addedByUser = '" & Session("usercd") & "' " &
                        "   and itemcode = '" & Trim(SqlLiteral(rawID)) & "' "
            basePage.RunSQL(strSQL, Session("dbName"))
        Else
            strSQL = "Update bomrawmaterials Set " &
                        "   isActive=0, " &
                        "    dtLastModified=now(), " &
                        "    lastModifiedByUser='" & Session("usercd") & "' " &
                        "Where bomID = '" & SqlLiteral(cboBoMName.SelectedValue) & "' " &
                        "   and isActive = 1 " &
                        "   and itemcode = '" & Trim(SqlLiteral(rawID)) & "' "
            basePage.RunSQL(strSQL, Session("dbName"))
        End If

        ' Saves the form state before reloading the page so LoadData can restore the header
        ' fields.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Resets every form key that GetSession reads, except productNo, to an empty string. The empty
    ''' isEntry sends the next LoadData into the fresh-start branch.
    ''' </summary>
    Sub InitializeSession()
        Session("xQty") = ""
        Session("warehouse") = ""
        Session("warehouseName") = ""
        Session("bomType") = ""
        Session("prodStandardCost") = ""
        Session("plannedAverageProductionSize") = ""
        Session("productName") = ""
        Session("cboBoMName") = ""
        Session("textBoMName") = ""
        Session("isEntry") = ""
        Session("listnum") = ""
        Session("distRule") = ""
        Session("PercentYield") = ""
        Session("byProductNo") = ""
        Session("yieldUom") = ""
    End Sub

    ''' <summary>
    ''' Mirror of SaveSession. btnPost.Visible converts the stored isEntry value to Boolean, which
    ''' works for the Boolean SaveSession stores; LoadData calls this only after isEntry has tested
    ''' as "TRUE".
    ''' </summary>
    Sub GetSession()
        txtXQty.Text = Session("xQty")
        cboWarehouse.SelectedValue = Session("warehouse")
        cboBoMType.SelectedValue = Session("bomType")
        txtProductionStdCost.Text = Session("prodStandardCost")
        txtPlannedAverageProductionSize.Text = Session("plannedAverageProductionSize")
        btnPost.Visible = Session("isEntry")
        txtProductNo.Text = Session("productNo")
        lblProductName.Text = Session("productName")
        cboBoMName.SelectedValue = Session("cboBoMName")
        txtBoMName.Text = Session("textBoMName")
        cboPricelist.SelectedValue = Session("listnum")
        txtdistRule.Text = Session("distRule")
        txtPercentYield.Text = Session("PercentYield")
        cboYield.SelectedValue = Session("yieldUom")
        txtByProductNo.Text = Session("byProductNo")
    End Sub

    ''' <summary>
    ''' Snapshot taken before each self-redirect. isEntry records whether a post was pending, so
    ''' LoadData knows to restore edit mode after the reload.
    ''' </summary>
    Sub SaveSession()
        Session("isEntry") = btnPost.Visible
        Session("productNo") = txtProductNo.Text
        Session("productName") = lblProductName.Text
        Session("cboBoMName") = cboBoMName.SelectedValue
        Session("textBoMName") = txtBoMName.Text

        Session("xQty") = txtXQty.Text
        Session("warehouse") = cboWarehouse.SelectedValue
        Session("bomType") = cboBoMType.SelectedValue
        Session("prodStandardCost") = txtProductionStdCost.Text
        Session("plannedAverageProductionSize") = txtPlannedAverageProductionSize.Text
        Session("yieldUom") = cboYield.SelectedValue
        Session("listnum") = cboPricelist.SelectedValue
        Session("distRule") = Trim(txtdistRule.Text)
        Session("PercentYield") = Trim(txtPercentYield.Text)
        Session("byProductNo") = Trim(txtByProductNo.Text)
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("../default.aspx")
    End Sub

    ''' <summary>
    ''' Text is placed inside single-quoted JavaScript string arguments. The fixed key "Alert" means
    ''' that only the first message registered in a request is emitted.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    ''' <summary>
    ''' Doubles backslashes and then single quotes for use inside a single-quoted SQL literal. For
    ''' example, a\b'c becomes a\\b''c.
    ''' </summary>
    Private Function SqlLiteral(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    Protected Sub btnSearchProduct_Click(sender As Object, e As EventArgs) Handles btnSearchProduct.Click
        Dim dt As New DataTable
        Dim basePage As New BasePage
        Dim strSQL As String = ""

        strSQL = "select itmnme," &
                        "        itmcode " &
                        "From Item i where i.itemType = 'Items'" &
                        "        and i.isActive = 1" &
                        "        /*and i.invntItem = 1" &
                        "        and i.procurementMethod = 'MAKE'*/ " &
                        "        and (i.itmnme like '%" & SqlLiteral(Trim(txtSearchProduct.Text).Replace("\", "\\")) & "%'" &
                        "        or i.itmcode like '%" & SqlLiteral(Trim(txtSearchProduct.Text).Replace("\", "\\")) & "%') " &
                        "Order by itmnme Limit 25 "
        dt = basePage.GetSQLQuery(strSQL, Session("dbName"))
        gvProductList.DataSource = dt
        gvProductList.DataBind()

        ' The grid has already been bound on the server; this script only opens the search popup
        ' on the client.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchProduct();", True)
    End Sub

    Protected Sub btnSearchByProduct_Click(sender As Object, e As EventArgs) Handles btnSearchByProduct.Click
        Dim dt As New DataTable
        Dim basePage As New BasePage
        Dim strSQL As String = ""

        ' By-product candidates are limited to active inventory items of type 'Items' and are
        ' matched on name only.
        strSQL = "select itmnme," &
                        "        itmcode " &
                        "From Item i where (" &
                        "        (i.itemType = 'Items' and i.invntItem = 1)" &
                        "       )" &
                        "        and i.isActive = 1" &
                        "        and i.itmnme like '%" & SqlLiteral(Trim(txtSearchByProduct.Text).Replace("\", "\\")) & "%' " &
                        "Order by itmnme Limit 25 "
        dt = basePage.GetSQLQuery(strSQL, Session("dbName"))
        gvByProductList.DataSource = dt
        gvByProductList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchByProduct();", True)
    End Sub

    ''' <summary>
    ''' Cell 0 holds the item code and cell 1 the name in the product search grid. Rebuilding the
    ''' BOM list also resets the selection to the placeholder and refreshes the component grid.
    ''' </summary>
    Protected Sub OnSelectedProductIndexChanged(sender As Object, e As EventArgs) Handles gvProductList.SelectedIndexChanged
        Dim selproductNo As String = gvProductList.SelectedRow.Cells(0).Text
        Dim selproductName As String = gvProductList.SelectedRow.Cells(1).Text

        txtProductNo.Text = selproductNo
        lblProductName.Text = selproductName

        PopulateProductBOM(txtProductNo.Text)

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchProduct();", True)
    End Sub

    ''' <summary>
    ''' Only the code is copied into the by-product field. The script called on the client is the
    ''' same HideSearchProduct used for the product popup.
    ''' </summary>
    Protected Sub OnSelectedByProductIndexChanged(sender As Object, e As EventArgs) Handles gvByProductList.SelectedIndexChanged
        Dim selProductNo As String = gvByProductList.SelectedRow.Cells(0).Text
        Dim selProductName As String = gvByProductList.SelectedRow.Cells(1).Text

        txtByProductNo.Text = selProductNo

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchProduct();", True)
    End Sub

    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click
        Dim dt As New DataTable
        Dim basePage As New BasePage
        Dim strSQL As String = ""

        ' Component candidates are inventory 'Items' or non-inventory 'Labor' and 'Travel'
        ' entries, matched on name or code and capped at 25 rows. Unlike the product search, there
        ' is no isActive filter.
        strSQL = "select itmnme," &
                        "        itmcode " &
                        "From Item i WHERE (" &
                        "        (i.itemType = 'Items' and i.invntItem = 1)" &
                        "        or" &
                        "        (i.itemType = 'Labor' and i.invntItem = 0)" &
                        "        or" &
                        "        (i.itemType = 'Travel' and i.invntItem = 0)" &
                        "       )" &
                        " AND (itmnme like '%" & SqlLiteral(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%'" &
                        "      or itmcode like '%" & SqlLiteral(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%') " &
                        "Order by itmnme Limit 25 "
        dt = basePage.GetSQLQuery(strSQL, Session("dbName"))
        gvItemList.DataSource = dt
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Unlocks the header of an already-loaded BOM. Because btnPost becomes visible, the
    ''' PopulateItems call also makes the component grid editable and enables Apply Changes.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)

        btnEditList.Enabled = False

        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnRemoved.Visible = False
        btnAddNew.Visible = False
        btnEdit.Visible = False

        PopulateItems()
    End Sub

    ''' <summary>
    ''' Runs for each grid row during DataBind and queries the database twice for every data row.
    ''' The quantity text must be numeric for the CDbl comparison.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs)
        Dim dt As New DataTable
        Dim basePage As New BasePage
        Dim strSQL As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim vqty As TextBox = CType(e.Row.FindControl("txtItemQty"), TextBox)
            Dim ddlWarehouse As DropDownList = CType(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim ddlIssueMethod As DropDownList = CType(e.Row.FindControl("cboIssueMethod"), DropDownList)

            ' A negative quantity, such as -2, locks the warehouse to a single blank entry and
            ' leaves the issue-method list unfilled.
            If CDbl(vqty.Text) < 0 Then
                ddlWarehouse.Enabled = False

                ddlWarehouse.Items.Add(New ListItem("", ""))
                ddlWarehouse.Items.FindByValue("").Selected = True

            Else
                Dim dtwrhse As New DataTable

                ' The list starts with a blank row (grp 0), then shows main warehouses first, then
                ' the others by name. Warehouses whose name contains "variance" are excluded.
                strSQL = "select warehousecode, warehousename from ((select '' as warehousecode, '' as warehousename, 0 as grp, 0 as isMain) UNION " &
                    "(select warehouseCode, warehouseName, 1, isMain from warehouse where isactive=1 and (not warehousename like '%variance%' ))) t Order by grp, isMain desc, warehousename "
                dtwrhse = basePage.GetSQLQuery(strSQL, Session("dbName"))
                ddlWarehouse.DataSource = dtwrhse
                ddlWarehouse.DataTextField = "warehouseName"
                ddlWarehouse.DataValueField = "warehouseCode"
                ddlWarehouse.DataBind()

                ' lblWrhse holds the stored warehouse code. A code that is missing from the list
                ' is appended, so the row still shows its saved value instead of failing to
                ' select.
                Dim estrWhrse As String = CType(e.Row.FindControl("lblWrhse"), Label).Text
                Dim wItem As ListItem = ddlWarehouse.Items.FindByValue(estrWhrse)
                If wItem Is Nothing Then
                    wItem = New ListItem(estrWhrse, estrWhrse)
                    ddlWarehouse.Items.Add(wItem)
                End If
                wItem.Selected = True

                Dim dtIssueMethod As New DataTable

                strSQL = "(select 'Manual' as code) Union (select 'Backflush' as code) "
                dtIssueMethod = basePage.GetSQLQuery(strSQL, Session("dbName"))
                ddlIssueMethod.DataSource = dtIssueMethod
                ddlIssueMethod.DataTextField = "code"
                ddlIssueMethod.DataValueField = "code"
                ddlIssueMethod.DataBind()

                Dim eStrIssueMethod As String = CType(e.Row.FindControl("lblIssueMethod"), Label).Text
                ' The stored issue method must be "Manual" or "Backflush", the only two values the
                ' union query returns, or the SelectedValue setter throws.
                ddlIssueMethod.SelectedValue = eStrIssueMethod
            End If
        End If
    End Sub

    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each dr In gvItemList.Rows
            Dim chk As CheckBox = TryCast(dr.Cells(0).FindControl("chkRow"), CheckBox)
            ' Bound cell text is HTML-encoded, so decoding restores codes that contain characters
            ' such as & before they reach SQL.
            Dim mItemcode As String = HttpUtility.HtmlDecode(CType(dr.Cells(1).Text, String))

            If chk.Checked = True Then
                AddItem(mItemcode)
            End If
        Next

        ' The selections are already saved to the database; the redirect reloads the page through
        ' LoadData with the header restored from session.
        txtSearchItem.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Adds one component with quantity 1, the item's inventory UoM, issue method Manual, type Item
    ''' and the header's warehouse. If the code is not found in Item, the name and UoM stay empty
    ''' strings.
    ''' </summary>
    Public Sub AddItem(ByVal mItemcode As String)
        Dim basePage As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim existsBomID As String = ""
        Dim existsItemcode As String = ""
        Dim dtExist As New DataTable

        Dim mItmnme As String = ""
        Dim mUoM As String = ""
        Dim mQty As Double = 1

        strSQL = "Select itmcode, " &
                    "       itmnme, " &
                    "       inventoryUoM " &
                    "From Item " &
                    "Where  itmcode = '" & SqlLiteral(mItemcode) & "'"
        dtExist = basePage.GetSQLQuery(strSQL, Session("dbName"))

        For Each dr In dtExist.Rows
            mItmnme = dr("itmnme")
            mUoM = dr("inventoryUoM")
        Next

        ' Index 0 is the placeholder with value "0", matching the CDbl(SelectedValue) = 0 test
        ' used elsewhere. Staged rows are inserted without a duplicate check, so picking the same
        ' item twice gives two rows.
        If cboBoMName.SelectedIndex = 0 Then
            strSQL = "Insert Into bomrawmaterials ( " &
                            "bomID, " &
                            " itemcode, " &
                            " qty, " &
                            " UoM, " &
                            " brcode, " &
                            " warehouse, " &
                            " issueMethod, " &
                            " rawType, " &
                            " isActive, " &
                            " dtAdded, " &
                            " addedByUser " &
                            " ) Values ( " &
                            " '" & "0" & "', " &
                            " '" & Trim(SqlLiteral(mItemcode)) & "', " &
                            " '" & mQty & "', " &
                            " '" & Trim(SqlLiteral(mUoM)) & "', " &
                            " '" & Trim(SqlLiteral(Session("brcode"))) & "', " &
                            " '" & Trim(SqlLiteral(cboWarehouse.SelectedValue)) & "', " &
                            " '" & "Manual" & "', " &
                            " '" & "Item" & "', " &
                            " '" & "1" & "', " &
                            " now(), " &
                            " '" & Session("usercd") & "' " &
                            " ) "
            basePage.RunSQL(strSQL, Session("dbName"))
        Else
            ' For a saved BOM, an existing active row for the same item is refreshed instead of
            ' duplicated.
            strSQL = "Select rawID " &
                        "From bomrawmaterials Where bomID = '" & SqlLiteral(cboBoMName.SelectedValue) & "' " &
                        "   and isActive = 1 " &
                        "   and itemcode = '" & Trim(SqlLiteral(mItemcode)) & "' "
            dt = basePage.GetSQLQuery(strSQL, Session("dbName"))

            If dt.Rows.Count = 0 Then
                strSQL = "Insert Into bomrawmaterials ( " &
                                "bomID, " &
                                " itemcode, " &
                                " qty, " &
                                " UoM, " &
                                " brcode, " &
                                " warehouse, " &
                                " issueMethod, " &
                                " rawType, " &
                                " isActive, " &
                                " dtAdded, " &
                                " addedByUser " &
                                " ) Values ( " &
                                " '" & SqlLiteral(cboBoMName.SelectedValue) & "', " &
                                " '" & Trim(SqlLiteral(mItemcode)) & "', " &
                                " '" & mQty & "', " &
                                " '" & Trim(SqlLiteral(mUoM)) & "', " &
                                " '" & Trim(SqlLiteral(Session("brcode"))) & "', " &
                                " '" & Trim(SqlLiteral(cboWarehouse.SelectedValue)) & "', " &
                                " '" & "Manual" & "', " &
                                " '" & "Item" & "', " &
                                " '" & "1" & "', " &
                                " now(), " &
                                " '" & Session("usercd") & "' " &
                                " ) "
                basePage.RunSQL(strSQL, Session("dbName"))
            Else
                ' The refresh overwrites UoM, warehouse, issue method and type but leaves qty and
                ' unitPrice as the user last set them.
                strSQL = "Update bomrawmaterials Set " &
                            " UoM = '" & Trim(SqlLiteral(mUoM)) & "', " &
                            " brcode = '" & Trim(SqlLiteral(Session("brcode"))) & "', " &
                            " warehouse = '" & Trim(SqlLiteral(cboWarehouse.SelectedValue)) & "', " &
                            " issueMethod = '" & "Manual" & "', " &
                            " rawType = '" & "Item" & "', " &
                            " dtLastModified = now(), " &
                            " lastModifiedByUser = '" & Session("usercd") & "' " &
                            "Where bomID = '" & SqlLiteral(cboBoMName.SelectedValue) & "' " &
                            "   and isActive = 1 " &
                            "   and itemcode = '" & Trim(SqlLiteral(mItemcode)) & "' "
                basePage.RunSQL(strSQL, Session("dbName"))
            End If
        End If
    End Sub

    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim strSQL As String = ""
        Dim basePage As New BasePage

        ' Rows are processed in order and written one at a time. A validation failure returns at
        ' once, so rows before the bad one are already saved and later rows are not.
        For Each dr As GridViewRow In gvList.Rows
            If dr.RowType <> DataControlRowType.DataRow Then
                Continue For
            End If

            Dim mItemcode As String = dr.Cells(1).Text
            Dim txtUnitPrice As TextBox = TryCast(dr.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim lblUnitPrice As Label = TryCast(dr.Cells(0).FindControl("lblUnitPrice"), Label)
            Dim txtItemQty As TextBox = TryCast(dr.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim lblItemQty As Label = TryCast(dr.Cells(0).FindControl("lblItemQty"), Label)
            Dim ddlWarehouse As DropDownList = TryCast(dr.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
            Dim lblWrhse As Label = TryCast(dr.Cells(0).FindControl("lblWrhse"), Label)
            Dim ddlIssueMethod As DropDownList = TryCast(dr.Cells(0).FindControl("cboIssueMethod"), DropDownList)
            Dim lblIssueMet As Label = TryCast(dr.Cells(0).FindControl("lblIssueMethod"), Label)
            Dim lblLineID As Label = TryCast(dr.Cells(0).FindControl("lblLineID"), Label)
            Dim mLineID As String = lblLineID.Text

            If IsNumeric(txtItemQty.Text) = False Then
                ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mItemcode, "'", ""), "Invalid quantity")
                Return
            End If

            Dim dt As New DataTable
            ' Rows whose quantity is zero or negative, for example "0" or "-1", are skipped
            ' entirely and none of their edits are written.
            If CDbl(txtItemQty.Text) > 0 Then
                ' Each edited value is compared with the hidden label holding the value loaded
                ' from the database; only rows with a difference are written, and they are matched
                ' by the rawID in lblLineID.
                If txtItemQty.Text <> lblItemQty.Text Or _
                      txtUnitPrice.Text <> lblUnitPrice.Text Or _
                      ddlIssueMethod.SelectedValue <> lblIssueMet.Text Or _
                      ddlWarehouse.SelectedValue <> lblWrhse.Text Then
                    If IsNumeric(txtItemQty.Text) = False Then
                        ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mItemcode, "'", ""), "Invalid quantity")
                        Return
                    End If

                    If IsNumeric(txtUnitPrice.Text) = False Then
                        ShowPopupMessage("You have entered an invalid price for item code " & Replace(mItemcode, "'", ""), "Invalid quantity")
                        Return
                    End If

                    strSQL = "Update bomrawmaterials set " & _
                                "   qty  = '" & CDbl(txtItemQty.Text) & "', " & _
                                "   unitPrice = '" & CDbl(txtUnitPrice.Text) & "', " & _
                                "  warehouse = '" & Trim(SqlLiteral(ddlWarehouse.SelectedValue)) & "', " & _
                                "  issueMethod = '" & Trim(SqlLiteral(ddlIssueMethod.SelectedValue)) & "' " & _
                                "Where rawID = '" & SqlLiteral(mLineID) & "'"
                    basePage.RunSQL(strSQL, Session("dbName"))
                End If
            End If
        Next

        ' PopulateItems re-enables the grid whenever btnPost is visible, so
        ' EnableDisableGvList(False) must come after it to leave the list locked.
        PopulateItems()
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
        btnAddItem.Visible = False
    End Sub

    ''' <summary>
    ''' Enables editing of the component grid without touching the header fields;
    ''' btnApplyChanges_Click writes the edits and locks the grid again.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
        btnAddItem.Visible = True
    End Sub
End Class
