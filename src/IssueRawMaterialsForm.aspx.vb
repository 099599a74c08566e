Imports System.Data.SqlClient
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls.Expressions
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' The page drafts and posts an issue of raw materials against a production order. Draft lines live
''' in issueRawMaterialsl with an empty transno and are scoped by branch and adding user. Posting in
''' btnPost_Click writes a header, lowers stock, and stamps the new number on those lines and on the
''' user's IR serial rows. Session("transNo") selects the mode: empty means editing a new draft,
''' anything else means viewing a posted issue. Most editing handlers end with SaveSession and a
''' redirect to the same URL, so Page_Load rebuilds the page from the database and session.
''' </summary>
Public Class IssueRawMaterialsForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' lblStatus reads "New" while a draft is open and "Posted" once ViewData has found a stored
    ''' header for the number.
    ''' </summary>
    Protected WithEvents lblStatus As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtProductionOrder As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' lnkSearch is shown inline only while a new draft is open. LoadData and btnAddNew_Click
    ''' switch its CSS display rather than Visible, so the anchor is always rendered and only hidden
    ''' on the client.
    ''' </summary>
    Protected WithEvents lnkSearch As Global.System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents txtTransNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtProduct As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtTransDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboWarehouse As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblParentProduction As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnAddItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents gvList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnApplyChanges As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEditList As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnAddNew As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPrint As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchProduct As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchProduct As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelProduct As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvProductList As Global.System.Web.UI.WebControls.GridView
    ''' <summary>
    ''' txtItemCodePop, txtItemQtyPop and txtItemLineID carry the chosen line's item code, required
    ''' quantity and lID. ActionCommand fills them and btnAddSerialNoPop_Click reads them on the
    ''' next postback.
    ''' </summary>
    Protected WithEvents txtItemCodePop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemNamePop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemQtyPop As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtItemLineID As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSerialPopStat As Global.System.Web.UI.WebControls.Label
    Protected WithEvents gvSerial As Global.System.Web.UI.WebControls.GridView
    ''' <summary>
    ''' lblTotalSelected shows the sum of picked serial/batch quantities with six decimals. It is
    ''' refreshed when the popup loads and on every add attempt.
    ''' </summary>
    Protected WithEvents lblTotalSelected As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnAddSerialNoPop As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' The txtEdit boxes are filled by the View action in ActionCommand and read by
    ''' btnSaveEdit_Click.
    ''' </summary>
    Protected WithEvents txtEditItemCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEditItemDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEditIssued As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSaveEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchItem As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchItem As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelItem As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvItemList As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents btnSelect As Global.System.Web.UI.WebControls.Button


    ''' <summary>
    ''' Formats a quantity with the composite format string kept in Session("Q_FormatQty"). Input
    ''' that is not numeric returns an empty string instead of raising an error.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim Value As String = ""

        If IsNumeric(iValue) Then
            Value = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        DisplayQty = Value
    End Function
    ''' <summary>
    ''' The parameter is already a Double, so the IsNumeric test passes for any argument. The result
    ''' therefore always comes from the Session("Q_FormatPrice") format string.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim Value As String = ""

        If IsNumeric(iValue) Then
            Value = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If

        DisplayPrice = Value
    End Function
    ''' <summary>
    ''' Uses the same pattern for percentages, with Session("Q_FormatPercent") as the format string.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim Value As String = ""

        If IsNumeric(iValue) Then
            Value = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If

        DisplayPercent = Value
    End Function


    ''' <summary>
    ''' Runs on every request, postbacks included, before Load. InitiatePageDisplay sends users
    ''' without a login session to the login page before any data access happens.
    ''' </summary>
    Private Sub IssueRawMaterialsForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Issue for Production ")
    End Sub

    ''' <summary>
    ''' Controls are populated only on the first GET; postbacks keep their state from view state.
    ''' Redirects to the page's own URL produce a fresh GET, which is how handlers force a full
    ''' reload. Warehouses must be loaded before LoadData because ClearFields and ViewData select an
    ''' entry in cboWarehouse.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateWarehouse()
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Fills the header warehouse list with active warehouses sorted by name. Each entry shows
    ''' "code-name" but carries the bare code as its value, and that code is what posting and the
    ''' serial lookups use.
    ''' </summary>
    Public Sub PopulateWarehouse()
        Dim mTable As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""

        mSQL = "select warehouseCode,warehouseName " &
               "from Warehouse " &
               "where isactive=1 " &
               "Order by warehouseName "
        mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))

        cboWarehouse.Items.Clear()
        For Each mRow In mTable.Rows
            cboWarehouse.Items.Add _
                (New System.Web.UI.WebControls.ListItem _
                (mRow("warehouseCode") & "-" & mRow("warehouseName"), _
                mRow("warehouseCode")))
        Next

    End Sub


    ''' <summary>
    ''' Throws away the current user's unposted draft: the draft lines for this branch, and the IR
    ''' serial picks tied to Session("transNo"), which is empty whenever Cancel is visible. The
    ''' serial delete is not limited by branch. The session production order and product are then
    ''' cleared, so the next draft starts blank.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Dim mSQL As String = ""
        Dim mClass As New BasePage


        mSQL = "Delete from issuerawmaterialsl " &
               "Where transNo='' " &
               "       and brCode = '" & Session("brcode") & "'" &
               "       and addedByUser = '" & Session("usercd") & "'"
        mClass.RunSQL(mSQL, Session("dbName"))

        mSQL = "Delete From serialtrans " &
               "Where fromModule='IR'" &
               "      and transno='" & Session("transNo") & "'" &
               "      and addedByUser = '" & Session("usercd") & "' "
        mClass.RunSQL(mSQL, Session("dbName"))

        InitializeSession()

        Response.Redirect("IssueRawMaterialsListForm.aspx")
    End Sub

    ''' <summary>
    ''' An empty or missing Session("usercd") counts as not logged in, because VB compares Nothing
    ''' as equal to an empty string. Response.Redirect ends the response, so the label code below
    ''' does not run in that case. Otherwise the user, branch and department names are copied from
    ''' session into labels on the master page.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = vbNullString Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim myLabel As New Label

        myLabel = DirectCast(Me.Page.Master.FindControl("lblName"), Label)
        myLabel.Text = Session("usernm")

        myLabel = DirectCast(Me.Page.Master.FindControl("lblBranch"), Label)
        myLabel.Text = Session("brnme")

        myLabel = DirectCast(Me.Page.Master.FindControl("lblDepartment"), Label)
        myLabel.Text = Session("departmentName")


        myLabel = DirectCast(Me.Page.Master.FindControl("lblModule"), Label)
        myLabel.Text = mTitle
    End Sub

    ''' <summary>
    ''' Sets up one of two modes based on Session("transNo"). When it is empty, a new draft gets
    ''' today's date, a proposed number and the production order and product restored by GetSession,
    ''' with the grid editable and Apply Changes pending. Otherwise ViewData loads the posted issue,
    ''' and the editing controls are hidden or disabled.
    ''' </summary>
    Public Sub LoadData()
        If Session("transNo") = "" Then

            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            ' The number is only a proposal. btnPost_Click checks it again against
            ' issueRawMaterialsh and generates another one if it was taken in the meantime.
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnAddNew.Visible = False
            btnAddItem.Visible = False
            txtProductionOrder.Focus()
            EnableDisableGvList(True)
            lnkSearch.Style("display") = "inline"
            btnApplyChanges.Enabled = True
            ' Edit List stays disabled while Apply Changes is enabled, so exactly one of the two
            ' grid buttons is usable in draft mode.
            btnEditList.Enabled = False
        Else
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False

            ' InitializeSession runs before ViewData, so production order and product values left
            ' over from a draft are dropped. ViewData reads its key from txtTransNo, which must be
            ' set first, as it is two lines above.
            InitializeSession()
            ViewData()

            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True
            lnkSearch.Style("display") = "none"
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If

        ' The grid rows exist only after this bind, so the editable state is applied again below
        ' to the freshly bound rows.
        PopulateItems()

        If Session("transNo") <> "" Then
            EnableDisableGvList(False)
        Else
            EnableDisableGvList(True)
        End If
    End Sub

    ''' <summary>
    ''' Binds gvList either to the user's draft lines for the branch (empty transno) or to every
    ''' line of a posted issue, newest first. totalprice is the unit price times issued, with a
    ''' missing price read as 0; for example, price 2.5 and issued 4 give 10.
    ''' </summary>
    Public Sub PopulateItems()
        Dim mTable As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""

        If Session("transNo") = "" Then
            mSQL = "select p.itemcd, " &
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
                   "Left Join Item I on p.itemcd = I.itmcode " &
                   "where p.transno='' " &
                   "       and p.brcode='" & Session("brcode") & "'" &
                   "       and p.addedByUser='" & Session("usercd") & "' " &
                   "Order by p.dtAdded desc "
        Else
            mSQL = "select p.itemcd, " &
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
                   "Left Join Item I on p.itemcd = I.itmcode " &
                   "where p.transno='" & Session("transNo") & "' " &
                   "Order by p.dtAdded desc "
        End If

        mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))

        gvList.DataSource = mTable
        gvList.DataBind()

        ' The columns at zero-based positions 8 and 9 are shown only in draft mode.
        ' EnableDisableGvList later also sets column 8 from the grid's editable state.
        If Session("transNo") = "" Then
            gvList.Columns(8).Visible = True
            gvList.Columns(9).Visible = True
        Else
            gvList.Columns(8).Visible = False
            gvList.Columns(9).Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Loads the posted header by the number in txtTransNo and fills the header fields from its
    ''' first row. The status turns "Posted" only when a row is found. The product name comes
    ''' through a left join, so a missing item gives an empty name.
    ''' </summary>
    Public Sub ViewData()
        Dim mClass As New BasePage
        Dim mTable As New DataTable
        Dim mSQL As String = ""

        mSQL = "select " &
               "   transno, " &
               "   brcode, " &
               "   ifnull(wrhse,'') as wrhse, " &
               "   transDate, " &
               "   ifnull(i.itmnme,'') as product, " &
               "   productionTransNo " &
               "From issueRawMaterialsh p " &
               "Left Join item i on p.productNo = i.itmcode " &
               "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))
        For Each mRow In mTable.Rows
            lblStatus.Text = "Posted"
            txtTransDate.Text = Format(CDate(mRow("transDate")), "MM/dd/yyyy")
            txtProductionOrder.Text = mRow("productionTransNo")
            txtProduct.Text = mRow("product")
            ' Assigning SelectedValue requires the stored warehouse code to be among the active
            ' warehouses loaded by PopulateWarehouse; a value not in the list raises an error.
            cboWarehouse.SelectedValue = mRow("wrhse")
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets the header fields for a new draft. SelectedIndex 0 picks the first warehouse in name
    ''' order.
    ''' </summary>
    Public Sub ClearFields()
        lblStatus.Text = ""
        txtTransNo.Text = ""
        txtTransDate.Text = ""
        cboWarehouse.SelectedIndex = 0
        lblParentProduction.Text = ""
        txtProduct.Text = ""
        txtProductionOrder.Text = ""
    End Sub

    Public Sub EnableFields(ByVal mEnable As Boolean)
    End Sub

    ''' <summary>
    ''' Posts the draft once ValidateFields passes. The production order header is read first. The
    ''' proposed number is then regenerated until it is free in issueRawMaterialsh. A single
    ''' transaction writes the header, lowers stock, stamps the number on lines and serial rows,
    ''' reduces OSRI remaining quantities and marks the production order Released. The loop body
    ''' runs that transaction exactly once, whether it succeeds or fails.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields() = True Then
            Dim mClass As New BasePage
            Dim mSQL As String
            Dim mTable As New DataTable

            mSQL = ""

            mSQL = "select " &
                   "   p.transno, " &
                   "   p.brcode, " &
                   "   p.transDate, " &
                   "   p.productionType, " &
                   "   p.productNo, " &
                   "   ifnull(i.itmnme,'') as itmnme, " &
                   "   p.bomID, " &
                   "   p.plannedQty, " &
                   "   p.UoMName, " &
                   "   p.remarks, " &
                   "   p.isActive " &
                   "From productionorderh p " &
                   "Left Join item i on i.itmCode = p.productNo " &
                   "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtProductionOrder.Text)) & "'"
            ' This read, like the number check below, goes through GetSQLQuery and so runs outside
            ' the transaction opened later.
            mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))

            Dim mTable2 As New DataTable
            Dim mIsExists As Boolean = True

            ' Each pass that finds the number taken asks GenerateNewTransNo for the branch's
            ' highest suffix plus one. The loop ends when a free number is found, because
            ' mIsExists is set to False before the transaction runs.
            While mIsExists = True
                mSQL = "Select * From issueRawMaterialsh where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
                mTable2 = mClass.GetSQLQuery(mSQL, Session("dbName"))

                If mTable2.Rows.Count > 0 Then
                    mIsExists = True
                    txtTransNo.Text = GenerateNewTransNo()
                Else
                    mIsExists = False
                    Dim mConnection As New MySqlConnection
                    Dim mTrans As MySqlTransaction
                    Dim mCommand As New MySqlCommand
                    Dim mAdapter As New MySqlDataAdapter
                    Dim mDataSet As New DataSet
                    Dim mAdapter2 As New MySqlDataAdapter
                    Dim mDataSet2 As New DataSet

                    mConnection = mClass.GetConnection(Session("dbName"))
                    mConnection.Open()

                    ' All writes below share this connection and transaction. Any failure
                    ' therefore rolls back the header, stock, line, serial, OSRI and production
                    ' order changes together.
                    mTrans = mConnection.BeginTransaction(IsolationLevel.ReadCommitted)

                    With mCommand
                        .Connection = mConnection
                        .Transaction = mTrans
                    End With

                    Try
                        'Insert Header
                        For Each mRow In mTable.Rows
                            mSQL = "Insert Into issueRawMaterialsh " &
                                   "( " &
                                   "   transno, " &
                                   "   brcode, " &
                                   "   transDate, " &
                                   "   productionType, " &
                                   "   productionTransNo, " &
                                   "   productNo, " &
                                   "   bomID, " &
                                   "   wrhse, " &
                                   "   plannedQty, " &
                                   "   UoMName, " &
                                   "   remarks, " &
                                   "   childPO, " &
                                   "   parentPO, " &
                                   "   isActive, " &
                                   "   dtAdded, " &
                                   "   addedByuser " &
                                   " ) " &
                                   " Values ( " &
                                   "   '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " &
                                   "   '" & Replace(Trim(Session("brcode")), "'", "''") & "', " &
                                   "   '" & Format(CDate(mRow("transDate")), "yyyy-MM-dd") & "', " &
                                   "   '" & Replace(Trim(mRow("productionType")), "'", "''") & "', " &
                                   "   '" & Replace(Trim(txtProductionOrder.Text), "'", "''") & "', " &
                                   "   '" & Replace(Trim(mRow("productNo")), "'", "''") & "', " &
                                   "   '" & Replace(Trim(mRow("bomID")), "'", "''") & "', " &
                                   "   '" & Replace(Trim(cboWarehouse.SelectedValue), "'", "''") & "', " &
                                   "   '" & CDbl(mRow("plannedQty")) & "', " &
                                   "   '" & Replace(Trim(mRow("UoMName")), "'", "''") & "', " &
                                   "   '" & Replace(Trim(mRow("remarks")), "'", "''") & "', " &
                                   "   '" & Session("childPO") & "', " &
                                   "   '" & Session("parentPO") & "', " &
                                   "   '1', " &
                                   "   now(), " &
                                   "   '" & Session("usercd") & "' " &
                                   "  ) "
                            Exit For
                        Next
                        mCommand.CommandText = mSQL
                        mCommand.CommandType = CommandType.Text
                        mCommand.ExecuteNonQuery()

                        Dim mDetailTable As New DataTable
                        Dim mHeaderTable As New DataTable

                        ' Draft line quantities are read inside the transaction, with a null
                        ' issued value counted as 0.
                        mSQL = " Select ifnull(t.issued,0) as qty, " &
                               "        t.itemcd  " &
                               "From issueRawMaterialsl t  " &
                               "where t.transno='' " &
                               "       and t.brcode='" & Session("brcode") & "'" &
                               "       and t.addedByUser='" & Session("usercd") & "'"
                        mCommand.CommandText = mSQL
                        ' The 360-second timeout is set on the shared command object, so it also
                        ' applies to every later statement run through mCommand.
                        mCommand.CommandTimeout = 360
                        mAdapter = New MySqlDataAdapter(mCommand)
                        mAdapter.Fill(mDataSet)
                        mHeaderTable = mDataSet.Tables(0)

                        ' Stock is taken from the header warehouse in cboWarehouse for every line.
                        ' If no itemBranch row exists for the item, branch and warehouse, one is
                        ' created with a negative on-hand; for example, qty 5 gives onHand -5.
                        ' Otherwise the existing onHand is lowered.
                        For Each rw In mHeaderTable.Rows
                            Dim mDs As New DataSet
                            Dim mDt As New DataTable

                            mSQL = " Select itemcode " &
                                   " From itemBranch  " &
                                   " where itemcode='" & Replace(Trim(rw("itemcd")), "'", "''") & "' " &
                                   "    and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " &
                                   "    and warehouse = '" & Replace(Trim(cboWarehouse.SelectedValue), "'", "''") & "'"
                            mCommand.CommandText = mSQL
                            mCommand.CommandTimeout = 360
                            mAdapter = New MySqlDataAdapter(mCommand)
                            mAdapter.Fill(mDs)
                            mDt = mDs.Tables(0)

                            If mDt.Rows.Count = 0 Then
                                mSQL = "Insert into itemBranch " &
                                       "( " &
                                       "   itemcode, " &
                                       "   brcode, " &
                                       "   warehouse, " &
                                       "   onHand, " &
                                       "   isComitted, " &
                                       "   onOrder, " &
                                       "   stat " &
                                       " ) " &
                                       " Values ( " &
                                       "   '" & Replace(Trim(rw("itemcd")), "'", "''") & "', " &
                                       "   '" & Session("brcode") & "', " &
                                       "   '" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "', " &
                                       "   '-" & CDbl(rw("qty")) & "', " &
                                       "   '0', " &
                                       "   '0', " &
                                       "   '1' " &
                                       " ) "
                                mCommand.CommandText = mSQL
                                mCommand.CommandType = CommandType.Text
                                mCommand.ExecuteNonQuery()
                            Else
                                mSQL = "Update itemBranch set    " &
                                       "   onHand = (onHand - " & CDbl(rw("qty")) & ") " &
                                       " where itemcode='" & Replace(Trim(rw("itemcd")), "'", "''") & "' " &
                                       "    and brcode ='" & Replace(Trim(Session("brcode")), "'", "''") & "' " &
                                       "    and warehouse = '" & Replace(Trim(cboWarehouse.SelectedValue), "'", "''") & "'"
                                mCommand.CommandText = mSQL
                                mCommand.CommandType = CommandType.Text
                                mCommand.ExecuteNonQuery()
                            End If

                            ' The item-level onHand is lowered by the same quantity across all
                            ' warehouses; for example, 20 becomes 15 for qty 5.
                            mSQL = "Update item set    " &
                                       "   onHand = (onHand - " & CDbl(rw("qty")) & ") " &
                                       " where itmcode='" & Replace(Trim(rw("itemcd")), "'", "''") & "' "
                            mCommand.CommandText = mSQL
                            mCommand.CommandType = CommandType.Text
                            mCommand.ExecuteNonQuery()
                        Next

                        ' One multi-table UPDATE stamps the new number on the draft lines and adds
                        ' each line's issued quantity to the matching production order line; for
                        ' example, 4 already issued plus 6 gives 10. Because this is an inner join
                        ' on item and production order number, only draft lines whose item appears
                        ' on that order's lines are stamped.
                        mSQL = "Update issueRawMaterialsl irl " &
                               "Join productionorderl pl on irl.itemcd = pl.itemcd and irl.productionTransNo = pl.transNo " &
                               " SET    " &
                               "   irl.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "', " &
                               "   pl.issued = (pl.issued + irl.issued) " &
                               "where irl.transno='' " &
                               "       and irl.brcode='" & Session("brcode") & "'" &
                               "       and irl.addedByuser='" & Session("usercd") & "'"
                        mCommand.CommandText = mSQL
                        mCommand.CommandType = CommandType.Text
                        mCommand.ExecuteNonQuery()

                        ' Attaches the user's active IR serial picks that have no number yet to
                        ' this issue. The filter is by user only, not by branch.
                        mSQL = "Update serialtrans set    " &
                               "   transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' " &
                               "where transno='' " &
                               "       and fromModule = 'IR' " &
                               "       and isActive = '1' " &
                               "       and addedByUser='" & Session("usercd") & "'"
                        mCommand.CommandText = mSQL
                        mCommand.CommandType = CommandType.Text
                        mCommand.ExecuteNonQuery()

                        '''''update OSRI
                        mSQL = "Update OSRI O LEFT JOIN serialtrans S on O.serialNo=S.serialNo and O.itemcode=S.itemCode SET    " &
                            "   O.`status`= (case (O.`remQty` - S.qty) when 0 then '1' else '0'  end), " &
                            "   O.`remQty`= (O.`remQty` - S.qty) " &
                                "where S.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' " &
                                "       and S.fromModule = 'IR' " &
                                "       and S.isActive = '1' " &
                                "       and O.warehouseCode ='" & MySqlHelper.EscapeString(cboWarehouse.SelectedValue) & "'" &
                                "      and S.addedByUser='" & Session("usercd") & "'"
                        ' Subtracts each stamped serial row's qty from the OSRI remaining quantity
                        ' in the header warehouse. Status becomes '1' when the result is exactly 0
                        ' and '0' otherwise; for example, remQty 10 minus 4 leaves 6 with status
                        ' '0', and minus 10 leaves 0 with status '1'. The conditions on S in the
                        ' where clause make the left join act as an inner join.
                        mCommand.CommandText = mSQL
                        mCommand.CommandType = CommandType.Text
                        mCommand.ExecuteNonQuery()

                        ''Update Production Order
                        mSQL = "Update productionorderh SET    " &
                               "   productionStat ='Released'" &
                               "where transno='" & MySqlHelper.EscapeString(Trim(txtProductionOrder.Text)) & "' "
                        ' Marks the production order header Released, which is the status
                        ' btnSearchProduct_Click filters on.
                        mCommand.CommandText = mSQL
                        mCommand.CommandType = CommandType.Text
                        mCommand.ExecuteNonQuery()

                        ' The commit happens before the UI switch, so the posted view built below
                        ' reflects data that is already saved.
                        mTrans.Commit()
                        mAdapter.Dispose()
                        mCommand.Dispose()
                        mConnection.Close()

                        ' Setting Session("transNo") flips the page to posted mode for later
                        ' requests. It also makes PopulateItems below list the lines under the new
                        ' number.
                        Session("transNo") = txtTransNo.Text

                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        lblStatus.Text = "Posted"

                        ' Clears the draft's session production order and product, since the
                        ' header is now read back from the database by ViewData.
                        InitializeSession()
                        ViewData()

                        btnPost.Visible = False
                        btnCancel.Visible = False
                        btnPrint.Visible = True
                        btnAddNew.Visible = True

                        PopulateItems()

                        ShowPopupMessage("Record Successfully Saved!", "Saved!")
                    Catch ex As Exception
                        mTrans.Rollback()
                        mAdapter.Dispose()
                        mCommand.Dispose()
                        mConnection.Close()

                        ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Not Saved!")
                    End Try
                End If
            End While


        End If
    End Sub

    ''' <summary>
    ''' Runs its checks in order and stops at the first failure, each with its own popup. The checks
    ''' are: a production order is chosen; Apply Changes has been clicked (its button is disabled);
    ''' at least one line exists; serial/batch lines have matching picks; and no line issues more
    ''' than the branch stock in its warehouse.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Trim(txtProductionOrder.Text) = "" Then
            ShowPopupMessage("Please select a production order.", "No Production Order Selected")
            Return False
        End If

        If btnApplyChanges.Enabled = True Then
            ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")
            Return False
        End If

        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mClass As New BasePage

        ' availableQty is the itemBranch onHand for the branch and the line's own warehouse, or 0
        ' when there is no such row.
        If Session("transNo") = "" Then
            mSQL = "select p.itemcd, " &
                   "       p.lid, " &
                   "       p.itemnm, " &
                   "       p.issued, " &
                   "       Ifnull((select onhand from itembranch where itemcode=i.itmcode and brcode = '" & Session("brcode") & "' and warehouse=p.wrhse),0) as availableQty, " &
                   "       i.manageItemBy " &
                   "From issueRawMaterialsl p " &
                   "Left Join Item I on p.itemcd = I.itmcode " &
                   "where p.transno='' " &
                   "       and p.brcode='" & Session("brcode") & "'" &
                   "       and p.addedbyUser='" & Session("usercd") & "' " &
                   "Order by p.dtAdded desc "
        Else
            mSQL = "select p.itemcd, " &
                   "       p.lid, " &
                   "       p.itemnm, " &
                   "       p.issued, " &
                   "       Ifnull((select onhand from itembranch where itemcode=i.itmcode and brcode = '" & Session("brcode") & "' and warehouse=p.wrhse),0) as availableQty, " &
                   "       i.manageItemBy " &
                   "From issueRawMaterialsl p " &
                   "Left Join Item I on p.itemcd = I.itmcode " &
                   "where p.transno='" & Session("transNo") & "' "
        End If

        mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))

        If mTable.Rows.Count = 0 Then
            ShowPopupMessage("Please add an item first before posting.", "No Item found!")
            Return False
        End If

        For Each mRow In mTable.Rows
            ' Lines whose item is managed by anything other than NONE need serial/batch picks.
            ' Their summed serialtrans qty for the lID must be nonzero and equal the issued
            ' quantity; for example, issued 5 with picks totalling 3 fails, while picks of 3 plus
            ' 2 pass.
            If UCase(mRow("manageItemBy")) <> "NONE" Then
                Dim mTable2 As New DataTable
                Dim mTable3 As New DataTable
                ' Serial rows are matched by Session("transNo"), which is empty for a draft, so
                ' only the user's unposted picks count.
                mSQL = "select ifnull(sum(qty),0) as serialCount " &
                       "From serialtrans p " &
                       "where p.transno='" & Session("transNo") & "' " &
                       "       and p.isActive = '1' " &
                       "       and p.fromModule = 'IR' " &
                       "       and p.LID ='" & Replace(mRow("lid"), "'", "''") & "' " &
                       "       and p.itemcode ='" & Replace(mRow("itemcd"), "'", "''") & "' " &
                       "       and p.addedByUser='" & Session("usercd") & "' "
                mTable2 = mClass.GetSQLQuery(mSQL, Session("dbName"))

                If mTable2.Rows.Count > 0 Then
                    For Each mRow2 In mTable2.Rows
                        If CDbl(mRow2("serialCount")) = 0 Then
                            ShowPopupMessage("Please enter a serial/batch no for item " & mRow("itemnm"), "No serial/batch no found!")
                            Return False
                        End If

                        If CDbl(mRow2("serialCount")) <> CDbl(mRow("issued")) Then
                            ShowPopupMessage("The serial/batch no entered is not equal to the qty of item " & mRow("itemnm"), "Serial/batch no not equal to item qty")
                            Return False
                        End If
                    Next

                    '''''Check if serial no exists
                    mSQL = "select itemCode, serialNo From serialtrans p " &
                       "where p.transno='" & Session("transNo") & "' " &
                       "       and p.isActive = '1' " &
                       "       and p.fromModule = 'IR' " &
                       "       and p.LID ='" & Replace(mRow("lid"), "'", "''") & "' " &
                       "       and p.itemcode ='" & Replace(mRow("itemcd"), "'", "''") & "' " &
                       "       and p.addedByUser='" & Session("usercd") & "' "
                    mTable3 = mClass.GetSQLQuery(mSQL, Session("dbName"))
                    ' Each picked serial number must still exist in OSRI for the item; a single
                    ' missing number stops validation.
                    For Each mRow3 In mTable3.Rows
                        Dim mTable4 As New DataTable
                        mSQL = "select serialNo From OSRI where itemcode ='" & Replace(mRow("itemcd"), "'", "''") & "'" & _
                                "        and serialNo ='" & mRow3("serialNo") & "' "
                        mTable4 = mClass.GetSQLQuery(mSQL, Session("dbName"))
                        If mTable4.Rows.Count = 0 Then
                            ShowPopupMessage("Serial no " & mRow3("serialNo") & " does not exists for item " & mRow("itemnm") & ". Kindly double check if this is correct.", "Serial no does not exists")
                            Return False
                        End If
                    Next
                Else
                    ShowPopupMessage("Please enter a serial/batch no", "No serial/batch no found!")
                    Return False
                End If
            End If


            ' For example, availableQty 4 with issued 5 fails. This check runs for every line,
            ' whether or not the item is managed by serial or batch.
            If CDbl(mRow("availableQty")) < CDbl(mRow("issued")) Then
                ShowPopupMessage("The issued qty for item " & Replace(mRow("itemnm"), "'", "") & " is greater than the available qty. This will result to a negative inventory.", "No of issued is greater than the available qty")
                Return False
            End If
        Next

        Return True
    End Function

    Public Sub GetItem(ByVal mItemCode As String)
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mClass As New BasePage

        mSQL = "SELECT " &
               " o.itemcode, " &
               "        i.itmnme, " &
               "        i.onhold, " &
               "        o.`status`, " &
               "        i.invntitem, " &
               "        i.itmsgrpcod, " &
               "        i.itmsgrpnam, " &
               "        i.firmname " &
               "FROM osri o " &
               "Left Join item i on i.itmcode=o.itemcode " &
               "where o.itemcode='" & Trim(mItemCode) & "' "
        mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))

        If mTable.Rows.Count = 0 Then Exit Sub

        For Each mrow In mTable.Rows
            Exit For
        Next
    End Sub


    Public Sub GetItemBySerial(ByVal serialNo As String)
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mClass As New BasePage

        mSQL = "SELECT " &
               " o.itemcode, " &
               "        i.itmnme, " &
               "        i.onhold, " &
               "        o.`status`, " &
               "        i.invntitem, " &
               "        i.itmsgrpcod, " &
               "        i.itmsgrpnam, " &
               "        i.firmname " &
               "FROM osri o " &
               "Left Join item i on i.itmcode=o.itemcode " &
               "where o.serialNo='" & Trim(serialNo) & "' "
        mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))

        If mTable.Rows.Count = 0 Then Exit Sub

        For Each mrow In mTable.Rows
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Builds "IR-", the branch code, "-" and a six-digit counter, with one counter per branch. The
    ''' counter is the highest numeric value of the last six characters of the branch's existing
    ''' header numbers, plus one. For example, a maximum of 41 gives suffix 000042, and a branch
    ''' with no headers gets 000001. PadLeft never shortens the text, so a counter past 999999 has
    ''' seven digits.
    ''' </summary>
    Public Function GenerateNewTransNo() As String
        Dim mTable As New DataTable
        Dim mSQL As String = ""
        Dim mNewTransNo As Long = 0
        Dim mClass As New BasePage

        mSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " &
               "FROM issueRawMaterialsh " &
               "where brcode='" & Session("brcode") & "'"
        mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))

        For Each mRow In mTable.Rows
            mNewTransNo = CLng(mRow("MaxTrans"))
            Exit For
        Next

        GenerateNewTransNo = "IR-" & Session("brcode") & "-" & (mNewTransNo + 1).ToString.PadLeft(6, "0"c)
    End Function

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("IssueRawMaterialsListForm.aspx")
    End Sub

    ''' <summary>
    ''' Removes every draft line with the clicked item code for the current number and user, along
    ''' with that item's IR serial picks, then reloads. Because the match is by item code rather
    ''' than lID, duplicate lines of one item are removed together.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As EventArgs)
        Dim mSQL As String = ""
        Dim mClass As New BasePage
        Dim mString As String = TryCast(sender, LinkButton).CommandArgument

        mSQL = "Delete From issuerawmaterialsl " &
               "Where itemcd='" & Replace(Trim(mString), "'", "''") & "'" &
               "       and transno='" & Session("transNo") & "'" &
               "      and addedByUser = '" & Session("usercd") & "' "
        mClass.RunSQL(mSQL, Session("dbName"))

        mSQL = "Delete From serialtrans " &
               "Where itemcode='" & Replace(Trim(mString), "'", "''") & "'" &
               "       and fromModule='IR'" &
               "      and transno='" & Session("transNo") & "'" &
               "      and addedByUser = '" & Session("usercd") & "' "
        mClass.RunSQL(mSQL, Session("dbName"))

        ' SaveSession keeps the production order and product, so LoadData can restore them after
        ' the redirect.
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Registers a client call to AlertMessage. Single quotes are stripped from the message so it
    ''' cannot end the script string. The heading is inserted unchanged, so headings passed here
    ''' must not contain a single quote. With the fixed key "Alert", only the first popup registered
    ''' in a request is emitted.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" & Replace(message, "'", "") & "', '" & messageHeading & "');", True)
    End Sub


    ''' <summary>
    ''' Switches to a new draft without redirecting. PopulateItems runs after the session number is
    ''' cleared, so any unposted lines the user left in this branch reappear in the grid.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""
        InitializeSession()
        PopulateItems()
        ClearFields()
        EnableFields(True)
        txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        txtTransNo.Text = GenerateNewTransNo()
        lblStatus.Text = "New"
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False
        lnkSearch.Style("display") = "inline"
    End Sub

    ''' <summary>
    ''' Clears the production order and product that SaveSession keeps between requests.
    ''' </summary>
    Public Sub InitializeSession()
        Session("productionOrder") = ""
        Session("product") = ""
    End Sub

    ''' <summary>
    ''' Restores the kept production order and product into the header after a redirect. It is
    ''' called only from LoadData in draft mode.
    ''' </summary>
    Public Sub GetSession()
        txtProductionOrder.Text = Session("productionOrder")
        txtProduct.Text = Session("product")
    End Sub

    ''' <summary>
    ''' Stores the trimmed header values before a handler redirects, because the redirect discards
    ''' the posted form values.
    ''' </summary>
    Public Sub SaveSession()
        Session("productionOrder") = Trim(txtProductionOrder.Text)
        Session("product") = Trim(txtProduct.Text)
    End Sub

    ''' <summary>
    ''' Lists Released production orders whose product name contains the search text. Each typed
    ''' backslash becomes four in the SQL literal, which MySQL reads as an escaped backslash for
    ''' LIKE, so "A\B" matches a literal A\B. Single quotes are doubled. The popup is reopened by
    ''' script because the postback closed it.
    ''' </summary>
    Protected Sub btnSearchProduct_Click(sender As Object, e As EventArgs) Handles btnSearchProduct.Click
        Dim mTable As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""

        mSQL = "select i.itmnme as product, " &
               "       p.transNo, " &
               "       p.warehouse, " &
               "       p.productionType, " &
               "       date_format(p.transdate,'%m/%d/%Y') as transdate " &
               "From productionorderh P  " &
               "Left Join Item i on p.productNo = i.itmcode  " &
               "where i.itmnme like '%" & Replace(Replace(Trim(txtSearchProduct.Text), "\", "\\\\"), "'", "''") & "%' " &
               "       and (/*p.`productionStat` = 'Planned' or*/ p.`productionStat` = 'Released') Order by product "
        mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))
        gvProductList.DataSource = mTable
        gvProductList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchProduct();", True)
    End Sub

    ''' <summary>
    ''' Takes the picked production order from the search grid by cell position and rebuilds the
    ''' draft lines from it. RemoveMaterials clears the existing lines first. Each new line is then
    ''' inserted unless the user already has a draft line for the same item in this branch.
    ''' Production types other than the four handled here add no lines.
    ''' </summary>
    Protected Sub OnSelectedProductIndexChanged(sender As Object, e As EventArgs) Handles gvProductList.SelectedIndexChanged
        Dim mProductionCode As String = gvProductList.SelectedRow.Cells(0).Text
        Dim mProduct As String = gvProductList.SelectedRow.Cells(2).Text
        Dim mWarehouse As String = gvProductList.SelectedRow.Cells(3).Text
        Dim mProductionType As String = gvProductList.SelectedRow.Cells(4).Text

        txtProductionOrder.Text = mProductionCode
        txtProduct.Text = mProduct
        cboWarehouse.SelectedValue = mWarehouse

        Dim mSQL As String = ""
        Dim mClass As New BasePage
        Dim mTable As New DataTable
        Dim mTable2 As New DataTable


        RemoveMaterials()

        ' Standard, Rework and By-Product orders copy their manual-issue component lines that
        ' still have quantity left. The new issued quantity is the remainder; for example, planned
        ' 10 with 4 issued gives 6.
        If mProductionType = "Standard" Or mProductionType = "Rework" Or mProductionType = "By-Product" Then
            mSQL = "select p.itemcd, " &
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
                   " From productionorderl p " &
                   "where p.transno='" & MySqlHelper.EscapeString(mProductionCode) & "' " &
                   "    and p.issueMethod= 'Manual' " &
                   "    and ((p.plannedQty - p.issued) > 0) " &
                   "Order by p.dtAdded "
            mTable2 = mClass.GetSQLQuery(mSQL, Session("dbName"))

            For Each mRow In mTable2.Rows
                mSQL = "Select * from issueRawMaterialsl where transno=''" &
                       "        and brcode='" & Session("brcode") & "' " &
                       "       and addedByuser='" & Session("usercd") & "' " &
                       "       and itemcd='" & Replace(Trim(mRow("itemcd")), "'", "''") & "' "
                mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))

                If mTable.Rows.Count = 0 Then
                    mSQL = "Insert Into issueRawMaterialsl " &
                           "( " &
                           "   transno, " &
                           "   brcode, " &
                           "   lineType, " &
                           "   itemcd, " &
                           "   itemnm, " &
                           "   issued, " &
                           "   issueMethod, " &
                           "   wrhse, " &
                           "   unitprice, " &
                           "   ocrCode, " &
                           "   ocrCode2, " &
                           "   ocrCode3, " &
                           "   ocrCode4, " &
                           "   ocrCode5, " &
                           "   productionTransNo, " &
                           "   isActive, " &
                           "   dtAdded, " &
                           "   addedByuser " &
                           " ) " &
                           " Values ( " &
                           "  '" & Session("transNo") & "', " &
                           "  '" & Session("brcode") & "', " &
                           "  'Items', " &
                           "  '" & Replace(Trim(mRow("itemcd")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mRow("itemnm")), "'", "''") & "', " &
                           "  '" & CDbl(mRow("remainingQty")) & "', " &
                           "  '" & Replace(Trim(mRow("issueMethod")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mRow("wrhse")), "'", "''") & "', " &
                           "  '" & CDbl(mRow("unitprice")) & "', " &
                           "  '" & Replace(Trim(mRow("ocrCode")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mRow("ocrCode2")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mRow("ocrCode3")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mRow("ocrCode4")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mRow("ocrCode5")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mProductionCode), "'", "''") & "', " &
                           "  '1', " &
                           "  now(), " &
                           "  '" & Session("usercd") & "' " &
                           "  ) "
                    mClass.RunSQL(mSQL, Session("dbName"))
                End If
            Next
        ElseIf mProductionType = "Disassembly" Then
            ' A Disassembly order issues the finished product itself. It becomes one line with the
            ' header's product, planned quantity and warehouse, unit price 0 and issue method
            ' Manual.
            mSQL = "select p.productNo, " &
                    "       i.itemnm, " &
                    "       p.plannedQty, " &
                    "       p.UoMName, " &
                    "       ifnull(p.warehouse,'') as wrhse, " &
                    "       0 as unitprice, " &
                    "       ifnull(p.ocrCode,'') as ocrCode, " &
                    "       ifnull(p.ocrCode2,'') as ocrCode2, " &
                    "       ifnull(p.ocrCode3,'') as ocrCode3, " &
                    "       ifnull(p.ocrCode4,'') as ocrCode4, " &
                    "       ifnull(p.ocrCode5,'') as ocrCode5 " &
                    "From productionorderh p " &
                    "Left Join item i on i.itmcode=p.productNo " &
                    "where p.transno='" & MySqlHelper.EscapeString(mProductionCode) & "' "
            mTable2 = mClass.GetSQLQuery(mSQL, Session("dbName"))

            For Each mRow In mTable2.Rows
                mSQL = "Select * from issueRawMaterialsl where transno=''" &
                       "        and brcode='" & Session("brcode") & "' " &
                       "       and addedByuser='" & Session("usercd") & "' " &
                       "       and itemcd='" & Replace(Trim(mRow("productNo")), "'", "''") & "' "
                mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))

                If mTable.Rows.Count = 0 Then
                    mSQL = "Insert Into issueRawMaterialsl " &
                           "( " &
                           "   transno, " &
                           "   brcode, " &
                           "   lineType, " &
                           "   itemcd, " &
                           "   itemnm, " &
                           "   issued, " &
                           "   issueMethod, " &
                           "   wrhse, " &
                           "   unitprice, " &
                           "   ocrCode, " &
                           "   ocrCode2, " &
                           "   ocrCode3, " &
                           "   ocrCode4, " &
                           "   ocrCode5, " &
                           "   productionTransNo, " &
                           "   isActive, " &
                           "   dtAdded, " &
                           "   addedByuser " &
                           " ) " &
                           " Values ( " &
                           "  '" & Session("transNo") & "', " &
                           "  '" & Session("brcode") & "', " &
                           "  'Items', " &
                           "  '" & Replace(Trim(mRow("productNo")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mRow("itemnm")), "'", "''") & "', " &
                           "  '" & CDbl(mRow("plannedQty")) & "', " &
                           "  'Manual', " &
                           "  '" & Replace(Trim(mRow("wrhse")), "'", "''") & "', " &
                           "  '" & CDbl(mRow("unitprice")) & "', " &
                           "  '" & Replace(Trim(mRow("ocrCode")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mRow("ocrCode2")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mRow("ocrCode3")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mRow("ocrCode4")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mRow("ocrCode5")), "'", "''") & "', " &
                           "  '" & Replace(Trim(mProductionCode), "'", "''") & "', " &
                           "  '1', " &
                           "  now(), " &
                           "  '" & Session("usercd") & "' " &
                           "  ) "
                    mClass.RunSQL(mSQL, Session("dbName"))

                End If
            Next
        End If

        ' Keeps the selection in session and reloads, so LoadData shows the newly inserted lines.
        SaveSession()

        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Handles commands from gvList rows. CommandArgument is the row index, and cell positions 1, 2
    ''' and 6 hold the item code, name and manage-by value. Select opens the serial/batch popup,
    ''' View opens the quantity edit popup, and Remove deletes the line and its picks.
    ''' </summary>
    Protected Sub ActionCommand(sender As Object, e As GridViewCommandEventArgs)
        Dim mAction As String = e.CommandName.ToString.Trim
        Dim row As GridViewRow = gvList.Rows(CInt(e.CommandArgument))

        Dim mItemCode As String = row.Cells(1).Text
        Dim mItemName As String = row.Cells(2).Text
        Dim mTxtIssued As TextBox = DirectCast(row.FindControl("txtItemQty"), TextBox)
        Dim mItemIssued As String = mTxtIssued.Text
        Dim mManageBy As String = UCase(row.Cells(6).Text)
        Dim mLineID As Label = DirectCast(row.FindControl("lblLineID"), Label)
        Dim mWarehouse As DropDownList = DirectCast(row.FindControl("cboGvWarehouse"), DropDownList)

        If mAction = "Select" Then
            ' Serial picking needs applied changes, because the popup's required quantity comes
            ' from the row's text box. That value must match what ValidateFields later reads from
            ' the database.
            If btnApplyChanges.Enabled = True Then
                ShowPopupMessage("Kindly click the Apply Changes button before posting.", "List not Finalized!")

                Exit Sub
            End If

            If mManageBy = "NONE" Then
                ShowPopupMessage("There is no serial/batch for this item.", "Not Manage by Serial / Batch")

                Exit Sub
            End If

            ' These popup fields survive to the next postback, where btnAddSerialNoPop_Click uses
            ' them to know which line it is saving.
            txtItemCodePop.Text = mItemCode
            txtItemNamePop.Text = mItemName
            txtItemQtyPop.Text = mItemIssued
            txtItemLineID.Text = mLineID.Text
            ' The row's own warehouse dropdown, not the header warehouse, decides which OSRI stock
            ' is listed.
            PopulateSerialAndBatches(mItemCode, Session("transNo"), mManageBy, mLineID.Text, mWarehouse.SelectedValue)
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
        ElseIf mAction = "View" Then

            txtEditItemCode.Text = mItemCode
            txtEditItemDescription.Text = mItemName
            txtEditIssued.Text = mItemIssued
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialEditPopup", "ShowEditPop();", True)
        ElseIf mAction = "Remove" Then
            Dim mSQL As String = ""
            Dim mClass As New BasePage

            ' Performs the same deletes as DeleteRecord: all lines with this item code for the
            ' current number and user, and their IR serial picks.
            mSQL = "Delete From issuerawmaterialsl " &
                   "Where itemcd='" & Replace(Trim(mItemCode), "'", "''") & "'" &
                   "       and transno='" & Session("transNo") & "'" &
                   "      and addedByUser = '" & Session("usercd") & "' "
            mClass.RunSQL(mSQL, Session("dbName"))

            mSQL = "Delete From serialtrans " &
                   "Where itemcode='" & Replace(Trim(mItemCode), "'", "''") & "'" &
                   "       and fromModule='IR'" &
                   "      and transno='" & Session("transNo") & "'" &
                   "      and addedByUser = '" & Session("usercd") & "' "
            mClass.RunSQL(mSQL, Session("dbName"))

            SaveSession()
            Response.Redirect(Request.Url.AbsoluteUri)
        End If
    End Sub

    Protected Sub lnkBtnDelete_Click(sender As Object, e As EventArgs)

    End Sub


    ''' <summary>
    ''' Fills the serial/batch grid for one line. In draft mode it lists OSRI rows for the item in
    ''' the given warehouse with status '0' and remaining quantity above 0, earliest expiry first.
    ''' Each row carries the quantity the user has already picked for this lID, or 0 if none. In
    ''' posted mode it lists the issue's stored picks instead.
    ''' </summary>
    Public Sub PopulateSerialAndBatches(mItemCode, mTransNo, mManageItemBy, mLiD, mWrhse)
        Dim mTable As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""
        Dim mCriteria As String = ""

        lblSerialPopStat.Text = ""
        lblTotalSelected.Text = ""

        If Trim(mTransNo) = "" Then
            mSQL = "select serialNo, " &
                   "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
                   "       ifNull(remqty, 0) as remqty, " &
                   "       ifNull((Select qty " &
                   "               From serialtrans  " &
                   "               where itemcode = '" & Replace(mItemCode, "'", "''") & "' " &
                   "                  and serialNo = O.serialNo " &
                   "                  and addedByUser = '" & Session("usercd") & "' " &
                   "                  and LID ='" & Replace(mLiD, "'", "''") & "' " &
                   "                  and isActive = '1' " &
                   "                  and fromModule = 'IR' " &
                   "                  and transNo = '' " &
                   "             ), 0) as qty " &
                   "From OSRI O " &
                   "where itemcode = '" & Replace(mItemCode, "'", "''") & "' " &
                   "  and `warehousecode` = '" & MySqlHelper.EscapeString(mWrhse) & "' " &
                   "  and `status` = '0' " &
                   "  and ifNull(remqty, 0) > 0 " &
                   "  " & mCriteria & "Order by expirationdate, dtAdded"
            ' Only a draft can change its picks, so the add button and the grid are active here
            ' and locked in the posted branch below.
            btnAddSerialNoPop.Visible = True
            gvSerial.Enabled = True
        Else
            mSQL = "select serialNo, " &
               "       date_format(expirationdate,'%m/%d/%Y') as expirationdate, " &
               "       ifNull(remqty, 0) as remqty, " &
               "       ifNull(qty, 0) as qty " &
               "From serialtrans  " &
               "where itemcode = '" & Replace(mItemCode, "'", "''") & "' " &
               "   and isActive = '1' " &
               "   and LID ='" & Replace(mLiD, "'", "''") & "' " &
               "   and fromModule = 'IR' " &
               "   and transNo = '" & Trim(mTransNo) & "' " &
               "Order by serialNo, dtAdded"
            btnAddSerialNoPop.Visible = False
            gvSerial.Enabled = False
        End If

        mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))
        gvSerial.DataSource = mTable
        gvSerial.DataBind()

        ' Rows with a picked quantity are pre-checked and summed; for example, stored picks of 3
        ' and 2 show 5.000000. For SERIAL items the quantity box is then locked at 1, after the
        ' sum is taken. BATCH items stay editable.
        Dim mTotalSelectedQty As Double = 0
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim mSelectedQty As String = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox).Text
                If CDbl(mSelectedQty) > 0 Then
                    Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                    chkRow.Checked = True
                    mTotalSelectedQty += CDbl(mSelectedQty)
                End If

                Dim mTextQty As TextBox = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox)
                If UCase(mManageItemBy) = "SERIAL" Then
                    mTextQty.Enabled = False
                    mTextQty.Text = "1"
                ElseIf UCase(mManageItemBy) = "BATCH" Then
                    mTextQty.Enabled = True
                End If
            End If
        Next

        lblTotalSelected.Text = FormatNumber(mTotalSelectedQty, 6)
    End Sub

    ''' <summary>
    ''' Lists the stored IR picks for a number, item and lID. Column 1 shows only in draft mode. The
    ''' add button is disabled once the number of rows equals the required quantity text; for
    ''' example, 3 rows against "3".
    ''' </summary>
    Public Sub PopulateSerial(ByVal mTransNo As String, ByVal mItemCode As String, ByVal mLID As String)
        Dim mTable As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""

        mSQL = "select serialNo, " &
               "       date_format(expirationdate,'%m/%d/%Y') as expirationdate " &
               "From serialtrans  " &
               "where itemcode = '" & Replace(mItemCode, "'", "''") & "' " &
               "   and isActive = '1' " &
               "   and fromModule = 'IR' " &
               "   and LID ='" & Replace(mLID, "'", "''") & "' " &
               "   and transNo = '" & Trim(mTransNo) & "' " &
               "Order by serialNo, dtAdded"
        mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))
        gvSerial.DataSource = mTable
        gvSerial.DataBind()

        If Session("transNo") = "" Then
            gvSerial.Columns(1).Visible = True
        Else
            gvSerial.Columns(1).Visible = False
        End If

        If mTable.Rows.Count = txtItemQtyPop.Text Then
            btnAddSerialNoPop.Enabled = False
        Else
            btnAddSerialNoPop.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Saves the checked serial/batch rows for the popup's line. A first pass checks each checked
    ''' row: its quantity must be numeric and not above the remaining quantity in cell 3. The total
    ''' must then be above 0 and exactly the required quantity; for example, with 5 required, 3+2
    ''' passes, 3+3 is over-selected and 3 alone is not equal. Each failure reopens the popup with a
    ''' message.
    ''' </summary>
    Protected Sub btnAddSerialNoPop_Click(sender As Object, e As EventArgs) Handles btnAddSerialNoPop.Click
        lblSerialPopStat.Text = ""
        Dim mTotalSelectedQty As Double = 0
        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                If chkRow.Checked Then
                    Dim mSerialNo As String = row.Cells(1).Text
                    Dim mSystemQty As String = row.Cells(3).Text
                    Dim mTextQty As String = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox).Text

                    If Not IsNumeric(mTextQty) Then

                        lblSerialPopStat.Text = "Please enter a valid numeric value in the selected qty of serial/batch no " & mSerialNo
                        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub

                    End If

                    ' Both sides are converted to Double, so "2" against "10" compares as numbers
                    ' rather than as text.
                    If CDbl(mTextQty) > CDbl(mSystemQty) Then
                        lblSerialPopStat.Text = "Invalid Selected Qty! The selected qty for serial/batch no " & mSerialNo & " is greater than the remaining qty."
                        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
                        Exit Sub
                    End If


                    mTotalSelectedQty = mTotalSelectedQty + CDbl(mTextQty)
                End If
            End If
        Next

        lblTotalSelected.Text = FormatNumber(mTotalSelectedQty, 6)

        ' The three total checks run in order and stop at the first failure, so only one message
        ' shows at a time.
        If mTotalSelectedQty = 0 Then
            lblSerialPopStat.Text = "No selected qty! Kindly select and input a qty."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If
        If mTotalSelectedQty > CDbl(txtItemQtyPop.Text) Then
            lblSerialPopStat.Text = "Over Selected! The total selected qty is greater than the qty required."
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If
        If mTotalSelectedQty <> CDbl(txtItemQtyPop.Text) Then
            lblSerialPopStat.Text = "Selected Qty not Equal to the qty required!"
            ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "SerialPopup", "ShowSerialPop();", True)
            Exit Sub
        End If

        Dim mTable As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""

        mSQL = ""
        ' The user's earlier unposted picks for this item and lID are deleted first, so saving
        ' replaces the selection rather than adding to it.
        mSQL = "Delete From serialtrans  " &
               "Where itemcode = '" & Replace(txtItemCodePop.Text, "'", "''") & "' " &
               "   and addedByUser = '" & Session("usercd") & "' " &
               "   and LID = '" & MySqlHelper.EscapeString(txtItemLineID.Text) & "' " &
               "   and isActive = '1' " &
               "   and fromModule = 'IR' " &
               "   and transNo = '' "
        mClass.RunSQL(mSQL, Session("dbName"))

        For Each row As GridViewRow In gvSerial.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
                If chkRow.Checked Then
                    Dim mSerialNo As String = row.Cells(1).Text
                    Dim mSystemQty As String = row.Cells(3).Text
                    Dim mTextQty As String = TryCast(row.Cells(4).FindControl("txtSelected"), TextBox).Text

                    ' A blank or non-date expiration cell is stored as null.
                    Dim mExpDate As Date?
                    If IsDate(row.Cells(2).Text) Then
                        mExpDate = CDate(row.Cells(2).Text)
                    Else
                        mExpDate = Nothing
                    End If

                    ' remQty records the remaining quantity shown at pick time. transNo comes from
                    ' the session and is empty for a draft, so btnPost_Click can stamp it later.
                    mSQL = "Insert Into serialtrans ( " &
                           "   fromModule, " &
                           "   transNo, " &
                           "   itemCode, " &
                           "   serialNo, " &
                           "   LID, " &
                           "   qty, " &
                           "   remQty, " &
                           "   expirationdate, " &
                           "   isActive, " &
                           "   addedByUser, " &
                           "   dtAdded " &
                           " ) Values ( " &
                           "    'IR', " &
                           "   '" & Trim(Session("transNo")) & "', " &
                           "   '" & Replace(Trim(txtItemCodePop.Text), "'", "''") & "', " &
                           "   '" & Replace(Trim(mSerialNo), "'", "''") & "', " &
                           "   '" & MySqlHelper.EscapeString(txtItemLineID.Text) & "', " &
                           "   '" & CDbl(mTextQty) & "', " &
                           "   '" & CDbl(mSystemQty) & "', " &
                           "    " & IIf(Not IsNothing(mExpDate), "'" & Format(mExpDate, "yyyy-MM-dd") & "'", "null") & ", " &
                           "   '1', " &
                           "   '" & Trim(Session("usercd")) & "', " &
                           "   now() " &
                           "  )"
                    mClass.RunSQL(mSQL, Session("dbName"))
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Non-numeric input does nothing and the popup stays closed. Otherwise the method sets issued
    ''' on the matching active lines of the current number and production order, then reloads. The
    ''' update is limited to the user's own lines only in draft mode.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(sender As Object, e As EventArgs) Handles btnSaveEdit.Click
        Dim mTable As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""
        Dim mExpDate As Date? = Nothing

        If IsNumeric(txtEditIssued.Text) Then

            mSQL = "Update issuerawmaterialsl SET    " &
                   "   issued = '" & CDbl(txtEditIssued.Text) & "' " &
                   "where itemcd = '" & Replace(Trim(txtEditItemCode.Text), "'", "''") & "' " &
                   "   and isActive = '1' " &
                   "   and transNo = '" & Trim(Session("transNo")) & "' " &
                   "   and productionTransNo = '" & MySqlHelper.EscapeString(Trim(txtProductionOrder.Text)) & "'" &
                   If(Trim(Session("transNo")) = "", "   and addedByUser = '" & Session("usercd") & "' ", "")
            mClass.RunSQL(mSQL, Session("dbName"))

            SaveSession()
            Response.Redirect(Request.Url.AbsoluteUri)
        End If


    End Sub

    ''' <summary>
    ''' In draft mode this hard-deletes all of the user's unnumbered lines, in any branch. In posted
    ''' mode it instead marks every line of the issue inactive and records the deletion time and
    ''' user.
    ''' </summary>
    Public Sub RemoveMaterials()
        Dim mSQL As String = ""
        Dim mClass As New BasePage

        If Session("transNo") = "" Then
            mSQL = "Delete From issuerawmaterialsl " &
                   "Where transno='" & Session("transNo") & "'" &
                   "      and addedByuser = '" & Session("usercd") & "' "
        Else
            mSQL = "Update issuerawmaterialsl Set   " &
               " isActive = 0, " &
               " dtDeleted = now(), " &
               " deletedByUser = '" & Session("usercd") & "' " &
               "Where transno='" & Session("transNo") & "'"
        End If

        mClass.RunSQL(mSQL, Session("dbName"))
    End Sub

    Protected Sub gvList_OnSelectedItemIndexChanged(sender As Object, e As EventArgs) Handles gvList.SelectedIndexChanged


    End Sub

    ''' <summary>
    ''' Each data row binds its own warehouse dropdown with a separate query: active warehouses
    ''' whose name does not contain "variance", main ones first, codes upper-cased. The code stored
    ''' in the row's lblWrhse label is then selected. It must match one of these codes exactly, or
    ''' the assignment raises an error. The header row goes to ShowAndHideDimension.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim mTable As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim mtxtIssuedQty As TextBox = DirectCast(e.Row.FindControl("txtItemQty"), TextBox)
            Dim mlblIssuedQty As Label = DirectCast(e.Row.FindControl("lblItemQty"), Label)

            Dim mTxtUnitPrice As TextBox = DirectCast(e.Row.FindControl("txtUnitPrice"), TextBox)
            Dim mLblUnitPrice As Label = DirectCast(e.Row.FindControl("lblUnitPrice"), Label)

            Dim mlblLineID As Label = DirectCast(e.Row.FindControl("lblLineID"), Label)

            Dim mcboWarehouse As DropDownList = DirectCast(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim mTxtOcrCode As TextBox = DirectCast(e.Row.FindControl("txtOcrCode"), TextBox)
            Dim mTxtOcrCode2 As TextBox = DirectCast(e.Row.FindControl("txtOcrCode2"), TextBox)
            Dim mTxtOcrCode3 As TextBox = DirectCast(e.Row.FindControl("txtOcrCode3"), TextBox)
            Dim mTxtOcrCode4 As TextBox = DirectCast(e.Row.FindControl("txtOcrCode4"), TextBox)
            Dim mTxtOcrCode5 As TextBox = DirectCast(e.Row.FindControl("txtOcrCode5"), TextBox)
            Dim mlblWarehouse As Label = DirectCast(e.Row.FindControl("lblWrhse"), Label)


            Dim mTable2 As New DataTable
            mSQL = "select ucase(warehouseCode) as warehouseCode " &
                   "from warehouse " &
                   "where isactive=1 " &
                   "   and (not warehousename like '%variance%' ) " &
                   "Order by isMain desc, warehouseCode "
            mTable2 = mClass.GetSQLQuery(mSQL, Session("dbName"))
            mcboWarehouse.DataSource = mTable2
            mcboWarehouse.DataTextField = "warehouseCode"
            mcboWarehouse.DataValueField = "warehouseCode"
            mcboWarehouse.DataBind()

            mcboWarehouse.SelectedValue = mlblWarehouse.Text

        ElseIf e.Row.RowType = DataControlRowType.Header Then
            Call ShowAndHideDimension(e.Row, gvList)


        End If

    End Sub
    ''' <summary>
    ''' Reads the five dimension settings, then walks the header cells. A cell titled "Dimension N"
    ''' gets the configured description when its dimActive is "1"; otherwise the grid column at the
    ''' same index is hidden. index counts cells, so cell positions must line up with gv.Columns. A
    ''' missing dimension row leaves its flag empty, which also hides the column.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim mTable As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""

        Dim mDim1Active As String = ""
        Dim mDim2Active As String = ""
        Dim mDim3Active As String = ""
        Dim mDim4Active As String = ""
        Dim mDim5Active As String = ""

        Dim mDim1Desc As String = ""
        Dim mDim2Desc As String = ""
        Dim mDim3Desc As String = ""
        Dim mDim4Desc As String = ""
        Dim mDim5Desc As String = ""

        mSQL = "Select dimName, " &
               "       ifnull(dimActive,0) as dimActive, " &
               "       ifnull(DimDesc,'') as DimDesc " &
               "From dimension Order by dimcode "
        mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))

        For Each mRow In mTable.Rows
            Select Case mRow("dimName")
                Case "Dimension 1"
                    mDim1Active = mRow("dimActive")
                    mDim1Desc = mRow("DimDesc")
                Case "Dimension 2"
                    mDim2Active = mRow("dimActive")
                    mDim2Desc = mRow("DimDesc")
                Case "Dimension 3"
                    mDim3Active = mRow("dimActive")
                    mDim3Desc = mRow("DimDesc")
                Case "Dimension 4"
                    mDim4Active = mRow("dimActive")
                    mDim4Desc = mRow("DimDesc")
                Case "Dimension 5"
                    mDim5Active = mRow("dimActive")
                    mDim5Desc = mRow("DimDesc")
            End Select
        Next

        'Check the status of the setting
        Dim index As Integer = 0
        ' Header cells still carry the column titles at this point, so matching on cell.Text finds
        ' the dimension columns wherever they sit.
        For Each cell As DataControlFieldCell In gvRow.Cells
            Select Case cell.Text
                Case "Dimension 1"
                    If mDim1Active = "1" Then
                        cell.Text = mDim1Desc
                    Else
                        gv.Columns(index).Visible = False
                    End If
                Case "Dimension 2"
                    If mDim2Active = "1" Then
                        cell.Text = mDim2Desc
                    Else
                        gv.Columns(index).Visible = False
                    End If
                Case "Dimension 3"
                    If mDim3Active = "1" Then
                        cell.Text = mDim3Desc
                    Else
                        gv.Columns(index).Visible = False
                    End If
                Case "Dimension 4"
                    If mDim4Active = "1" Then
                        cell.Text = mDim4Desc
                    Else
                        gv.Columns(index).Visible = False
                    End If
                Case "Dimension 5"
                    If mDim5Active = "1" Then
                        cell.Text = mDim5Desc
                    Else
                        gv.Columns(index).Visible = False
                    End If
            End Select
            index += 1
        Next
    End Sub

    ''' <summary>
    ''' Searches sales items whose name contains the text or whose code matches it exactly,
    ''' returning at most 20 rows. LIKE needs four backslashes per typed one, while the equality
    ''' needs two, because MySQL unescapes once for the string literal and LIKE unescapes again. For
    ''' example, "A\B" becomes 'A\\B' for the code test.
    ''' </summary>
    Protected Sub btnSearchItem_Click(sender As Object, e As EventArgs) Handles btnSearchItem.Click

        Dim mTable As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""
        Dim mCriteria As String = ""

        mSQL = "select itmnme, " &
               "       itmcode " &
               "From Item i " &
               "where (itmnme like '%" & Replace(Replace(Trim(txtSearchItem.Text), "\", "\\\\"), "'", "''") & "%' " &
               "        or itmcode = '" & Replace(Replace(Trim(txtSearchItem.Text), "\", "\\"), "'", "''") & "') " &
               "   and ( (i.salesItem = 1) ) " &
               "" & mCriteria & "Order by itmnme Limit 20 "
        mTable = mClass.GetSQLQuery(mSQL, Session("dbName"))
        gvItemList.DataSource = mTable
        gvItemList.DataBind()

        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Grid cell text is HTML-encoded, so codes are decoded first; for example, &amp;amp; turns
    ''' back into &amp;. Afterwards the search box is cleared and the page reloads with the session
    ''' values kept.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each row In gvItemList.Rows
            Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            Dim mItemCode As String = System.Web.HttpUtility.HtmlDecode(row.Cells(1).Text)

            If chkRow.Checked Then
                AddItem(mItemCode)
            End If
        Next

        txtSearchItem.Text = ""
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Public Sub AddItem(ByVal itemCode As String)
        Dim mTable As New DataTable
        Dim mClass As New BasePage
        Dim mSQL As String = ""
    End Sub

    ''' <summary>
    ''' Saves every row's quantity, price, warehouse and dimension codes by lID, then locks the grid
    ''' and swaps the buttons. ValidateFields and the Select action treat a disabled Apply button as
    ''' meaning changes are applied. Rows are validated one at a time, so when a later row has a bad
    ''' number, the rows before it are already saved.
    ''' </summary>
    Protected Sub btnApplyChanges_Click(sender As Object, e As EventArgs) Handles btnApplyChanges.Click
        Dim mSQL As String = ""
        Dim mClass As New BasePage

        If gvList.Rows.Count = 0 Then
            ShowPopupMessage("Kindly add an item before applying any changes.", "No Items in the list")

            Exit Sub
        End If

        For Each row As GridViewRow In gvList.Rows
            If row.RowType = DataControlRowType.DataRow Then
                Dim mItemName As String = row.Cells(1).Text
                Dim mTextIssuedQty As TextBox = (TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox))
                Dim mLabelIssuedQty As Label = (TryCast(row.Cells(0).FindControl("lblItemQty"), Label))
                Dim mTextUnitPrice As TextBox = (TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox))
                Dim mLabelUnitPrice As Label = (TryCast(row.Cells(0).FindControl("lblUnitPrice"), Label))
                Dim mLabelLineID As Label = (TryCast(row.Cells(0).FindControl("lblLineID"), Label))
                Dim mWarehouse As DropDownList = (TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList))
                Dim mOcrCode As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox))
                Dim mOcrCode2 As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox))
                Dim mOcrCode3 As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox))
                Dim mOcrCode4 As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox))
                Dim mOcrCode5 As TextBox = (TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox))

                If Not IsNumeric(mTextIssuedQty.Text) Then
                    ShowPopupMessage("You have entered an invalid quantity for item code " & Replace(mItemName, "'", ""), "Invalid quantity")
                    Exit Sub
                End If

                If Not IsNumeric(mTextUnitPrice.Text) Then
                    ShowPopupMessage("You have entered an invalid Unit Price for item code " & Replace(mItemName, "'", ""), "Invalid unit price")
                    Exit Sub
                End If

                ' Quantity and price are parsed with CDbl, which accepts the group separators
                ' added by EnableDisableGvList, such as "1,234.5".
                mSQL = "Update issuerawmaterialsl set   " &
                       "issued = '" & CDbl(mTextIssuedQty.Text) & "', " &
                       "unitPrice = '" & CDbl(mTextUnitPrice.Text) & "', " &
                       "wrhse = '" & Trim(Replace(mWarehouse.SelectedValue, "'", "''")) & "', " &
                       "ocrCode = '" & Trim(Replace(mOcrCode.Text, "'", "''")) & "', " &
                       " ocrCode2 = '" & Trim(Replace(mOcrCode2.Text, "'", "''")) & "', " &
                       " ocrCode3 = '" & Trim(Replace(mOcrCode3.Text, "'", "''")) & "', " &
                       " ocrCode4 = '" & Trim(Replace(mOcrCode4.Text, "'", "''")) & "', " &
                       " ocrCode5 = '" & Trim(Replace(mOcrCode5.Text, "'", "''")) & "' " &
                       "where lID = '" & MySqlHelper.EscapeString(mLabelLineID.Text) & "' "
                mClass.RunSQL(mSQL, Session("dbName"))
            End If
        Next

        PopulateItems()
        EnableDisableGvList(False)
        btnEditList.Enabled = True
        btnApplyChanges.Enabled = False
    End Sub

    ''' <summary>
    ''' Reopens the grid for editing. Apply Changes must be clicked again before posting or picking
    ''' serials.
    ''' </summary>
    Protected Sub btnEditList_Click(sender As Object, e As EventArgs) Handles btnEditList.Click
        EnableDisableGvList(True)
        btnEditList.Enabled = False
        btnApplyChanges.Enabled = True
    End Sub

    ''' <summary>
    ''' Enables or locks the editable controls in every gvList row, and shows column 8 only while
    ''' the grid is editable. The CSS class switches between gvTextEdit and gvText to match.
    ''' </summary>
    Public Sub EnableDisableGvList(ByVal mEnable As Boolean)
        For Each row In gvList.Rows
            Dim mTxtItemQty As TextBox = TryCast(row.Cells(0).FindControl("txtItemQty"), TextBox)
            Dim mLblItemQty As Label = TryCast(row.Cells(0).FindControl("lblItemQty"), Label)
            Dim mTxtUnitPrice As TextBox = TryCast(row.Cells(0).FindControl("txtUnitPrice"), TextBox)
            Dim mLblUnitPrice As Label = TryCast(row.Cells(0).FindControl("lblUnitPrice"), Label)
            Dim mLblLineID As Label = TryCast(row.Cells(0).FindControl("lblLineID"), Label)
            Dim mWarehouse As DropDownList = TryCast(row.Cells(0).FindControl("cboGvWarehouse"), DropDownList)
            Dim mOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim mOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim mOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim mOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim mOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)


            mTxtItemQty.Enabled = mEnable
            mLblItemQty.Enabled = mEnable
            mTxtUnitPrice.Enabled = mEnable
            mLblUnitPrice.Enabled = mEnable
            mWarehouse.Enabled = mEnable
            mOcrCode.Enabled = mEnable
            mOcrCode2.Enabled = mEnable
            mOcrCode3.Enabled = mEnable
            mOcrCode4.Enabled = mEnable
            mOcrCode5.Enabled = mEnable

            If mEnable Then
                ' On enable, quantity and price are reformatted with group separators and up to
                ' six decimals; for example, 1234.5 shows as "1,234.5" and 0.1234567 as
                ' "0.123457". The text must be numeric, or CDbl raises an error.
                mTxtItemQty.Text = String.Format("{0:###,##0.######}", CDbl(mTxtItemQty.Text))
                mTxtUnitPrice.Text = String.Format("{0:###,##0.######}", CDbl(mTxtUnitPrice.Text))
                mTxtItemQty.CssClass = "gvTextEdit"
                mTxtUnitPrice.CssClass = "gvTextEdit"
                mWarehouse.CssClass = "gvTextEdit"
                mOcrCode.CssClass = "gvTextEdit"
                mOcrCode2.CssClass = "gvTextEdit"
                mOcrCode3.CssClass = "gvTextEdit"
                mOcrCode4.CssClass = "gvTextEdit"
                mOcrCode5.CssClass = "gvTextEdit"
            Else
                mTxtItemQty.CssClass = "gvText"
                mTxtUnitPrice.CssClass = "gvText"
                mWarehouse.CssClass = "gvText"
                mOcrCode.CssClass = "gvText"
                mOcrCode2.CssClass = "gvText"
                mOcrCode3.CssClass = "gvText"
                mOcrCode4.CssClass = "gvText"
                mOcrCode5.CssClass = "gvText"
            End If

        Next

        gvList.Columns(8).Visible = mEnable
    End Sub


End Class
