Imports System.Web.UI
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls


''' <summary>
''' Runs the create, view and edit screen for a production order: a header row in productionorderh
''' and its material lines in productionorderl. Session("transNo") picks the mode. When it is empty
''' the page builds a new order, and its lines are stored with an empty transno and this user's code
''' until btnPost_Click inserts the header and stamps those lines in one database transaction. When
''' it is set, the page loads that order read-only until btnEdit_Click unlocks the fields its status
''' allows. Adding or deleting a line saves the header fields to Session and redirects to the same
''' URL, and LoadData then restores them through GetSession.
''' </summary>
Public Class ProductionOrderForm
    Inherits System.Web.UI.Page

#Region "Basic Codes"

    ''' <summary>
    ''' Returns "" for text that is not numeric, so an empty quantity box shows as empty rather than
    ''' raising an error. Otherwise the value goes through CDbl and the Session("Q_FormatQty")
    ''' composite format string.
    ''' </summary>
    Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String
        mValue = ""
        If IsNumeric(iValue) = True Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mValue
    End Function

    ''' <summary>
    ''' Formats with Session("Q_FormatPrice"). The parameter is already a Double, so a caller
    ''' passing text relies on VB's implicit conversion before this runs.
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim mValue As String
        mValue = ""
        If IsNumeric(iValue) = True Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mValue
    End Function

    ''' <summary>
    ''' Uses Session("Q_FormatPercent"). ViewData passes the percentYield column here, which the SQL
    ''' defaults to '0' when it is NULL, so a missing yield still formats as a number.
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String
        mValue = ""
        If IsNumeric(iValue) = True Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mValue
    End Function

    ''' <summary>
    ''' Redirects to the login page when no user code is in Session. Response.Redirect with one
    ''' argument ends the request, so the label code below never runs for an anonymous user.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim ctl As New Label
        ' CType returns Nothing when the master page has no control with this ID, so setting Text
        ' would then throw; the master must define all four labels.
        ctl = CType(Page.Master.FindControl("lblName"), Label)
        ctl.Text = Session("usernm")
        ctl = CType(Page.Master.FindControl("lblBranch"), Label)
        ctl.Text = Session("brnme")
        ctl = CType(Page.Master.FindControl("lblDepartment"), Label)
        ctl.Text = Session("departmentName")
        ctl = CType(Page.Master.FindControl("lblModule"), Label)
        ctl.Text = mTitle


    End Sub
#End Region

    ''' <summary>
    ''' Runs in Init, before Page_Load and any control event, so an expired session is redirected
    ''' before any query touches Session("dbName").
    ''' </summary>
    Private Sub ProductionOrderForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Production Order Details")
    End Sub

    ''' <summary>
    ''' Only the first GET builds the page. Postbacks keep control state through ViewState. The
    ''' redirects in btnSaveEdit_Click and DeleteRecord arrive as fresh GETs, so they pass through
    ''' here again and rebuild the form from Session and the database.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulatePlant()
            LoadData()

        End If
    End Sub

    ''' <summary>
    ''' Fills the plant drop-down from q_plant. The first item has value "", so ClearFields'
    ''' SelectedIndex = 0 and a header whose plantCode is empty both select the blank entry.
    ''' </summary>
    Sub PopulatePlant()
        Dim dtData As New DataTable
        Dim dbCon As New BasePage
        Dim mQuery As String = ""

        mQuery = "select plantcode,plantName from q_plant Order by plantcode "
        dtData = dbCon.GetSQLQuery(mQuery, Session("dbName"))
        cboPlant.Items.Clear()
        cboPlant.Items.Add(New ListItem(" ", ""))

        ' Both the text and the value are plantcode; plantName is selected but not shown in the
        ' list.
        For Each dataRow In dtData.Rows
            cboPlant.Items.Add(New ListItem(dataRow("plantcode"), dataRow("plantcode")))
        Next
    End Sub


    ''' <summary>
    ''' Fires when the product code box changes. The lookup is limited to active inventory items
    ''' whose itemType is 'Items'. A code that matches nothing leaves the name, UoM, warehouse and
    ''' BOM list as they were.
    ''' </summary>
    Protected Sub txtProductNo_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProductNo.TextChanged
        Dim dbCon As New BasePage
        Dim mSQL As String = ""
        Dim dtData As New DataTable

        mSQL = "Select distinct    i.itmcode as itmcode,    ifnull(i.inventoryUoM,'') as inventoryUoM,    i.itmnme as itmnme " _
            & "from Item i where i.itemType = 'Items'" _
            & "        and i.isActive = 1" _
            & "        and i.invntItem = 1" _
            & "        /*and i.procurementMethod = 'MAKE'*/ " _
            & "        and  i.itmcode = @productNo " _
            & "order by itmnme "
        ' The product number is bound as a parameter, so the typed text is matched as-is, with no
        ' escaping needed.
        Using conn = dbCon.GetConnection(Session("dbName")), da As New MySqlDataAdapter(mSQL, conn)
            da.SelectCommand.Parameters.AddWithValue("@productNo", txtProductNo.Text)
            da.Fill(dtData)
        End Using

        If dtData.Rows.Count > 0 Then
            ' DISTINCT on itmcode normally yields one row; if several came back, the last row's
            ' values would be the ones left in the fields.
            For Each dataRow In dtData.Rows
                Me.lblProductName.Text = dataRow("itmnme")
                txtUoMName.Text = dataRow("inventoryUoM")
                ' The header warehouse defaults to the user's branch code from Session until a BOM
                ' selection replaces it in LoadBOM.
                txtWareHouse.Text = Session("brcode")
            Next
            ' Rebuilding the BOM list resets the selection to "Free Entry", so any previously
            ' chosen BOM for another product is dropped.
            PopulateProductBOM(txtProductNo.Text)
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds cboBoMName with "Free Entry" (value "0") always first, followed by the product's
    ''' active BOMs sorted by name. With no BOMs the list holds only "Free Entry".
    ''' cboBoMName_SelectedIndexChanged treats the value "0" as "no BOM to load".
    ''' </summary>
    Sub PopulateProductBOM(ByVal productNo As String)

        Dim dbCon As New BasePage
        Dim mSQL As String = ""
        Dim dtData As New DataTable

        cboBoMName.Items.Clear()

        mSQL = "Select distinct    i.bomID as bomID,    i.bomName as bomName " _
            & "from bomproduct i where i.isActive = 1" _
            & "    and i.productNo = @productNo " _
            & "order by bomName "
        Using conn = dbCon.GetConnection(Session("dbName")), da As New MySqlDataAdapter(mSQL, conn)
            da.SelectCommand.Parameters.AddWithValue("@productNo", productNo)
            da.Fill(dtData)
        End Using

        If dtData.Rows.Count = 0 Then
            cboBoMName.Items.Add(New ListItem("Free Entry", "0"))
        Else
            cboBoMName.Items.Add(New ListItem("Free Entry", "0"))
            For Each dataRow In dtData.Rows
                cboBoMName.Items.Add(New ListItem(dataRow("bomName"), dataRow("bomID")))
            Next
        End If

        ' Index 0 is always "Free Entry", so every caller that sets SelectedValue afterwards, such
        ' as ViewData and GetSession, must call this first to have the right items present.
        cboBoMName.SelectedIndex = "0"

    End Sub


    ''' <summary>
    ''' Discards the new order: the header has not been written before Post, so only this user's
    ''' draft lines (empty transno) need deleting. In edit mode it also removes any draft lines the
    ''' user left behind, but never touches lines already stamped with an order number.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Dim mSQL As String = ""
        Dim dbCon As New BasePage

        mSQL = "Delete from productionorderl " _
            & "Where transNo='' " _
            & "       and addedByUser = '" & Session("usercd") & "'"
        dbCon.RunSQL(mSQL, Session("dbName"))
        ' The one-argument Redirect ends the request, so nothing after this line runs.
        Response.Redirect("ProductionOrderListForm.aspx")
    End Sub


    ''' <summary>
    ''' Builds the form for a GET. With no transNo it starts a new order, optionally restoring a
    ''' header saved before an add/delete redirect. With a transNo it shows the stored order
    ''' read-only and sets the buttons by status.
    ''' </summary>
    Sub LoadData()

        ' An unset Session key is Nothing, and in VB Nothing = "" is True, so a first visit with
        ' no transNo stored also takes the new-order branch.
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            ' An add or delete saves the header to the session before it reloads the page; its
            ' unsaved lines are kept then, and removed on a fresh open.
            If Session("txtTransDate") = "" Then RemoveMaterials()

            ' Dates are shown as MM/dd/yyyy. Post later reads them back with CDate and writes them
            ' as yyyy-MM-dd for MySQL.
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
            txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

            ' This is only a proposed number. btnPost_Click checks it again and generates another
            ' while the number already exists in productionorderh.
            txtTransNo.Text = GenerateNewTransNo()

            ' A new order always starts at the first status item and the user cannot change it
            ' until the order is saved and edited.
            cboStatus.SelectedIndex = 0
            cboStatus.Enabled = False

            ' Session("txtProductNo") is only non-empty after SaveSession ran with a product
            ' chosen. If a line was added before any product was entered, the saved header is
            ' discarded by InitializeSession and the form keeps its cleared defaults.
            If Session("txtProductNo") <> "" Then
                GetSession()
            Else
                InitializeSession()
            End If

            lnkSearchCustomer.Style("display") = "inline"
            lnkSearchSO.Style("display") = "inline"

            btnPost.Visible = True
            btnClose.Visible = False
            btnCancel.Visible = True
            btnEdit.Visible = False
            btnAddNew.Visible = False
            btnApply.Visible = False
            cboProductionType.Focus()

            ' The grid must be bound before EnableDisableGvList, which walks gvList.Rows and would
            ' find no rows otherwise.
            PopulateItems()
            EnableDisableGvList(True)
        Else
            ' Existing order: the header fields are locked and the transaction number and date
            ' stay fixed.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            ' Clearing the saved header here means a later switch to a new order does not restore
            ' stale values from an earlier add/delete.
            InitializeSession()
            ' ViewData must run before PopulateItems, because PopulateItems reads
            ' cboStatus.SelectedValue, which ViewData sets from productionStat, to decide column
            ' and button visibility.
            ViewData()
            PopulateItems()
            ' PopulateItems may have shown column 7, the add link and Apply for a Planned or
            ' Released order. These lines override that so the order opens read-only until Edit is
            ' pressed.
            gvList.Columns(7).Visible = False
            AddItemLink.Visible = False

            lnkSearchCustomer.Style("display") = "none"
            lnkSearchSO.Style("display") = "none"

            ' Only Planned and Released orders can be edited; Closed, Cancelled or any other
            ' status leaves the Edit button hidden.
            If cboStatus.SelectedValue = "Planned" Then
                btnEdit.Visible = True
            ElseIf cboStatus.SelectedValue = "Released" Then
                btnEdit.Visible = True
            Else
                btnEdit.Visible = False
            End If

            btnApply.Visible = False
            btnPost.Visible = False
            btnClose.Visible = False
            btnCancel.Visible = False
            btnAddNew.Visible = True

            If cboStatus.SelectedValue = "Closed" Then
                btnClose.Visible = False
            End If

            ' The per-line dimension text boxes are read-only in view mode and are switched back
            ' on by btnEdit_Click.
            EnableDisableGvList(False)
        End If


    End Sub

    ''' <summary>
    ''' Binds gvList to the active lines of the current order, newest first. In new mode these are
    ''' the rows with an empty transno added by this user; otherwise they are the rows stamped with
    ''' Session("transNo"). The visibility of column 7, the add link and Apply then follows the mode
    ''' and status.
    ''' </summary>
    Sub PopulateItems()
        Dim dtData As New DataTable
        Dim dbCon As New BasePage
        Dim mSQL As String = ""

        ' Draft lines have no order number yet, so the user code is the only thing that separates
        ' one user's unsaved lines from another's.
        If Session("transNo") = "" Then
            mSQL = "select p.itemcd, " _
                            & "       i.itmnme, " _
                            & "       p.polID, " _
                            & "       ifnull(p.BasedQty,0) as BasedQty, " _
                            & "       ifnull(p.plannedQty,0) as plannedQty, " _
                            & "       ifnull(p.issued,0) as issued, " _
                            & "       ifnull(p.available,0) as available,  " _
                            & "       ifnull(p.UoM,0) as UoM,  " _
                            & "       ifnull(p.wrhse,0) as wrhse,  " _
                            & "       ifnull(ocrCode,'') as ocrCode, " _
                            & "       ifnull(ocrCode2, '') as ocrCode2, " _
                            & "       ifnull(ocrCode3,'') as ocrCode3, " _
                            & "       ifnull(ocrCode4,'') as ocrCode4, " _
                            & "       ifnull(ocrCode5,'') as ocrCode5 " _
                        & "From productionorderl p " _
                        & "Left Join Item I on p.itemcd = I.itmcode " _
                        & "where p.transno='' and p.isActive=1 " _
                        & "       and p.addedByUser='" & Session("usercd") & "' " _
                        & "Order by p.dtAdded desc "
        Else
            mSQL = "select p.itemcd, " _
                            & "       i.itmnme, " _
                            & "       p.polID, " _
                            & "       ifnull(p.BasedQty,0) as BasedQty, " _
                            & "       ifnull(p.plannedQty,0) as plannedQty, " _
                            & "       ifnull(p.issued,0) as issued, " _
                            & "       ifnull(p.available,0) as available,  " _
                            & "       ifnull(p.UoM,0) as UoM,  " _
                            & "       ifnull(p.wrhse,0) as wrhse,  " _
                            & "       ifnull(ocrCode,'') as ocrCode, " _
                            & "       ifnull(ocrCode2, '') as ocrCode2, " _
                            & "       ifnull(ocrCode3,'') as ocrCode3, " _
                            & "       ifnull(ocrCode4,'') as ocrCode4, " _
                            & "       ifnull(ocrCode5,'') as ocrCode5 " _
                        & "From productionorderl p " _
                        & "Left Join Item I on p.itemcd = I.itmcode " _
                        & "where p.transno='" & Session("transNo") & "' " _
                        & " and p.isActive=1 " _
                        & "Order by p.dtAdded desc "
        End If

        ' The ifnull defaults in both queries mean a missing quantity binds as 0 and missing
        ' dimension codes bind as "".
        dtData = dbCon.GetSQLQuery(mSQL, Session("dbName"))
        gvList.DataSource = dtData
        gvList.DataBind()

        ' New order: full editing. Planned: full editing. Released: lines can be added and
        ' re-planned but column 7 is hidden. Any other status: the grid is read-only.
        If Session("transNo") = "" Then
            gvList.Columns(7).Visible = True
            AddItemLink.Visible = True
            btnApply.Visible = True
        Else
            If cboStatus.SelectedValue = "Planned" Then
                gvList.Columns(7).Visible = True
                AddItemLink.Visible = True
                btnApply.Visible = True

            ElseIf cboStatus.SelectedValue = "Released" Then
                gvList.Columns(7).Visible = False
                AddItemLink.Visible = True
                btnApply.Visible = True
            Else
                gvList.Columns(7).Visible = False
                AddItemLink.Visible = False
                btnApply.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the header whose transno equals txtTransNo, so callers set txtTransNo first. The Left
    ''' Joins give empty names when the product, by-product or warehouse no longer exists. Only the
    ''' first row is used, and with no row the controls keep their current values.
    ''' </summary>
    Sub ViewData()
        Dim dbCon As New BasePage
        Dim dtData As New DataTable
        Dim mSQL As String = ""

        mSQL = "select    p.transno,    p.brcode,    p.transDate,    p.startDate,    p.endDate,    p.productionType,    p.productionStat,    p.productNo," _
            & "    ifnull(i.itmnme,'') as itmnme,    ifnull(w.warehouseCode,'') as warehouseCode,    ifnull(w.warehousename,'') as warehousename,    p.bomID," _
            & "    p.plannedQty,    p.UoMName,    ifnull(p.completedQty,0) as completedQty,    ifnull(p.rejectedQty,0) as rejectedQty,    ifnull(p.reworkedQty,0) as reworkedQty,    ifnull(p.byProductQty,0) as byProductQty," _
            & "    p.remarks,    p.isActive,    ifnull(p.salesOrderNo,'') as salesOrderNo,    ifnull(p.soCustomerNo,'') as soCustomerNo,    ifnull(p.soCustomerName,'') as soCustomerName,    ifnull(p.distributionRule,'') as distributionRule,    ifnull(p.projectcode,'') as projectcode," _
            & "    ifnull(p.percentYield,'0') as percentYield,    ifnull(p.byProductNo,'') as byProductNo,    ifnull(byProd.itmnme,'') as byProductName,    ifnull(p.plantCode,'') as plantCode,    ifnull(p.ocrCode,'') as ocrCode,    ifnull(p.ocrCode2,'') as ocrCode2,    ifnull(p.ocrCode3,'') as ocrCode3,    ifnull(p.ocrCode4,'') as ocrCode4,    ifnull(p.ocrCode5,'') as ocrCode5 " _
        & "From productionorderh p " _
        & "Left Join Item I on p.productNo = I.itmcode " _
        & "Left Join Item byProd on p.byproductNo = byProd.itmcode " _
        & "Left Join warehouse w on p.warehouse = w.warehouseCode " _
        & "Where p.transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"
        ' remarks, UoMName, plannedQty and the three dates are read without ifnull, so the header
        ' row is expected to hold values in them.
        dtData = dbCon.GetSQLQuery(mSQL, Session("dbName"))

        For Each dataRow In dtData.Rows
            txtTransDate.Text = Format(CDate(dataRow("transDate")), "MM/dd/yyyy")
            txtRemarks.Text = dataRow("remarks")
            txtStartDate.Text = Format(CDate(dataRow("startDate")), "MM/dd/yyyy")
            txtEndDate.Text = Format(CDate(dataRow("endDate")), "MM/dd/yyyy")
            ' Setting SelectedValue on a drop-down requires the value to be one of its items;
            ' production type and status values stored in the header must match the markup's list
            ' items.
            cboProductionType.SelectedValue = dataRow("productionType")
            cboStatus.SelectedValue = dataRow("productionStat")
            txtProductNo.Text = dataRow("productNo")
            ' The BOM list has to be rebuilt for this product before cboBoMName.SelectedValue is
            ' set a few lines below, since that value must already be in the list.
            PopulateProductBOM(txtProductNo.Text)
            lblProductName.Text = dataRow("itmnme")
            cboBoMName.SelectedValue = dataRow("bomID")
            txtPlannedQty.Text = DisplayQty(CDbl(dataRow("plannedQty")))
            txtUoMName.Text = dataRow("UoMName")
            txtWareHouse.Text = dataRow("warehouseCode")
            txtWareHouseName.Text = dataRow("warehousename")
            txtCompletedQty.Text = DisplayQty(CDbl(dataRow("completedQty")))
            txtRejectedQty.Text = DisplayQty(CDbl(dataRow("rejectedQty")))
            txtReworkedQty.Text = DisplayQty(CDbl(dataRow("reworkedQty")))
            txtByProductQty.Text = DisplayQty(CDbl(dataRow("byProductQty")))
            txtSalesOrder.Text = dataRow("salesOrderNo")
            txtSOCustomerCode.Text = dataRow("soCustomerNo")
            txtSOCustomerName.Text = dataRow("soCustomerName")
            txtDistrRule.Text = dataRow("distributionRule")
            txtProject.Text = dataRow("projectcode")
            txtPercentYield.Text = DisplayPercent(dataRow("percentYield"))
            txtByProductNo.Text = dataRow("byProductNo")
            txtByProductName.Text = dataRow("byProductName")
            txtPopOcrCode.Text = dataRow("ocrCode")
            txtPopOcrCode2.Text = dataRow("ocrCode2")
            txtPopOcrCode3.Text = dataRow("ocrCode3")
            txtPopOcrCode4.Text = dataRow("ocrCode4")
            txtPopOcrCode5.Text = dataRow("ocrCode5")
            ' The blank first plant item makes an empty plantCode select cleanly.
            cboPlant.SelectedValue = dataRow("plantCode")
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets the header controls for a new order. PopulateProductBOM(0) passes the code "0", which
    ''' rebuilds the BOM list so that at least "Free Entry" exists for SelectedIndex = 0. The
    ''' warehouse, header dimension and by-product quantity boxes are not reset here.
    ''' </summary>
    Sub ClearFields()

        txtTransNo.Text = ""
        txtTransDate.Text = ""
        txtStartDate.Text = ""
        txtEndDate.Text = ""
        cboProductionType.SelectedIndex = 0
        cboStatus.SelectedIndex = 0
        txtProductNo.Text = ""
        PopulateProductBOM(0)
        lblProductName.Text = ""
        cboBoMName.SelectedIndex = 0
        txtPlannedQty.Text = ""
        txtUoMName.Text = ""
        txtRemarks.Text = ""
        txtCompletedQty.Text = ""
        txtRejectedQty.Text = ""
        txtReworkedQty.Text = ""
        txtSalesOrder.Text = ""
        txtSOCustomerCode.Text = ""
        txtSOCustomerName.Text = ""
        txtDistrRule.Text = ""
        txtProject.Text = ""
        txtPercentYield.Text = ""
        txtByProductNo.Text = ""
        txtByProductName.Text = ""
        cboPlant.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Locks or unlocks the header controls together. txtUoMName is always disabled and
    ''' txtDistrRule always enabled, whatever mEnable is.
    ''' </summary>
    Sub EnableFields(mEnable As Boolean)
        txtTransDate.Enabled = mEnable
        txtStartDate.Enabled = mEnable
        txtEndDate.Enabled = mEnable
        cboProductionType.Enabled = mEnable
        cboStatus.Enabled = mEnable
        lblProductName.Enabled = mEnable
        cboBoMName.Enabled = mEnable
        txtPlannedQty.Enabled = mEnable
        txtUoMName.Enabled = False
        txtDistrRule.Enabled = True
        ' The five header dimension boxes are toggled through the HTML disabled attribute rather
        ' than Enabled, so their server-side Enabled property is unaffected. btnEdit_Click sets
        ' Enabled on them separately after this attribute has been removed.
        If mEnable = False Then
            txtPopOcrCode.Attributes.Add("disabled", "disabled")
            txtPopOcrCode2.Attributes.Add("disabled", "disabled")
            txtPopOcrCode3.Attributes.Add("disabled", "disabled")
            txtPopOcrCode4.Attributes.Add("disabled", "disabled")
            txtPopOcrCode5.Attributes.Add("disabled", "disabled")
        Else
            txtPopOcrCode.Attributes.Remove("disabled")
            txtPopOcrCode2.Attributes.Remove("disabled")
            txtPopOcrCode3.Attributes.Remove("disabled")
            txtPopOcrCode4.Attributes.Remove("disabled")
            txtPopOcrCode5.Attributes.Remove("disabled")
        End If

        txtProject.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        cboPlant.Enabled = mEnable

    End Sub

    ''' <summary>
    ''' mEnable has no declared type, so it arrives as Object and VB compares it to True at run
    ''' time. Every data row is expected to contain all five dimension text boxes; a missing one
    ''' leaves TryCast returning Nothing and the property set throws.
    ''' </summary>
    Sub EnableDisableGvList(mEnable)

        For Each gvRow As GridViewRow In gvList.Rows()
            If gvRow.RowType = DataControlRowType.DataRow Then
                Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

                txtOcrCode.Enabled = mEnable
                txtOcrCode2.Enabled = mEnable
                txtOcrCode3.Enabled = mEnable
                txtOcrCode4.Enabled = mEnable
                txtOcrCode5.Enabled = mEnable

                ' The CSS class follows the enabled state: editable cells get "gvTextEdit" and
                ' locked ones "gvText".
                If mEnable = True Then
                    txtOcrCode.CssClass = "gvTextEdit"
                    txtOcrCode2.CssClass = "gvTextEdit"
                    txtOcrCode3.CssClass = "gvTextEdit"
                    txtOcrCode4.CssClass = "gvTextEdit"
                    txtOcrCode5.CssClass = "gvTextEdit"
                Else
                    txtOcrCode.CssClass = "gvText"
                    txtOcrCode2.CssClass = "gvText"
                    txtOcrCode3.CssClass = "gvText"
                    txtOcrCode4.CssClass = "gvText"
                    txtOcrCode5.CssClass = "gvText"
                End If
            End If
        Next

    End Sub

#Region "Button Functions"

    ''' <summary>
    ''' Saves a new order once ValidateFields passes. The loop retries only when the proposed number
    ''' already exists. In the other branch bNewID becomes False before the insert, so the loop ends
    ''' after one attempt whether the insert succeeds or fails.
    ''' </summary>
    Protected Sub btnPost_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPost.Click
        Dim dbCon As New BasePage

        If ValidateFields() = True Then
            Dim mSQL As String = ""
            Dim dtData As New DataTable
            Dim bNewID As Boolean = True

            ' Example: if the branch's highest suffix becomes 000041 while the form is open and
            ' the box still shows that number, the check finds it, GenerateNewTransNo returns the
            ' 000042 number, and the loop checks that one.
            While bNewID = True
                mSQL = "Select * From productionorderh " _
                & "where transNo = '" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "'"

                dtData = dbCon.GetSQLQuery(mSQL, Session("dbName"))

                If dtData.Rows.Count > 0 Then
                    bNewID = True
                    'Generate a new Trans No.
                    txtTransNo.Text = GenerateNewTransNo()
                Else
                    bNewID = False

                    Dim conn As New MySqlConnection
                    Dim comm As New MySqlCommand
                    Dim transM As MySqlTransaction
                    Dim adp As New MySqlDataAdapter
                    Dim ds As New DataSet

                    conn = dbCon.GetConnection(Session("dbName"))
                    conn.Open()
                    ' Read-committed transaction on one connection: the header insert and the
                    ' stamping of the draft lines commit together or are rolled back together.
                    transM = conn.BeginTransaction(IsolationLevel.ReadCommitted)

                    With comm
                        .Connection = conn
                        .Transaction = transM
                    End With

                    Try

                        ' Yield is optional. Non-numeric text becomes "0" so the CDbl in the
                        ' insert below cannot fail on it.
                        If IsNumeric(txtPercentYield.Text) = False Then
                            txtPercentYield.Text = "0"
                        End If

                        ' Typed text goes in as @ parameters. Dates are reformatted to yyyy-MM-dd.
                        ' The status, BOM ID and numbers come from list values or from CDbl on
                        ' input already checked by ValidateFields. txtTransDate is not checked
                        ' there, so a bad date throws inside this Try and is rolled back.
                        mSQL = "Insert Into productionorderh ( " _
                            & " transno,  " _
                            & " brcode,  " _
                            & " warehouse,  " _
                            & " transDate,  " _
                            & " startDate,  " _
                            & " endDate,  " _
                            & " productionType,  " _
                            & " productionStat,  " _
                            & " productNo,  " _
                            & " bomID,  " _
                            & " plannedQty,  " _
                            & " UoMName,  " _
                            & " remarks,  " _
                            & " salesOrderNo,  " _
                            & " soCustomerNo,  " _
                            & " soCustomerName,  " _
                            & " distributionRule,  " _
                            & " projectcode,  " _
                            & " percentYield,  " _
                            & " byProductNo,  " _
                            & " plantCode,  " _
                            & " ocrCode,  " _
                            & " ocrCode2,  " _
                            & " ocrCode3,  " _
                            & " ocrCode4,  " _
                            & " ocrCode5,  " _
                            & " isActive,  " _
                            & " dtAdded,  " _
                            & " addedByuser  " _
                            & ") Values (  " _
                            & "'" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "',  " _
                            & "'" & Replace(Trim(Session("brcode")), "'", "''") & "',  " _
                            & "@warehouse,  " _
                            & "'" & Format(CDate(txtTransDate.Text), "yyyy-MM-dd") & "',  " _
                            & "'" & Format(CDate(txtStartDate.Text), "yyyy-MM-dd") & "',  " _
                            & "'" & Format(CDate(txtEndDate.Text), "yyyy-MM-dd") & "',  " _
                            & "@productionType,  " _
                            & "'" & cboStatus.SelectedValue & "',  " _
                            & "@productNo,  " _
                            & "'" & cboBoMName.SelectedValue & "',  " _
                            & "'" & CDbl(txtPlannedQty.Text) & "',  " _
                            & "@UoMName,  " _
                            & "@remarks,  " _
                            & "@salesOrderNo,  " _
                            & "@soCustomerNo,  " _
                            & "@soCustomerName,  " _
                            & "@distributionRule,  " _
                            & "@projectcode,  " _
                            & "'" & CDbl(txtPercentYield.Text) & "',  " _
                            & "@byProductNo,  " _
                            & "@plantCode,  " _
                            & "@ocrCode,  " _
                            & "@ocrCode2,  " _
                            & "@ocrCode3,  " _
                            & "@ocrCode4,  " _
                            & "@ocrCode5,  " _
                            & "'1',  " _
                            & "now(),  " _
                            & "'" & Session("usercd") & "' " _
                            & " ) "

                        comm.CommandText = mSQL
                        comm.CommandType = CommandType.Text
                        comm.Parameters.AddWithValue("@warehouse", Trim(txtWareHouse.Text))
                        comm.Parameters.AddWithValue("@productionType", Trim(cboProductionType.SelectedValue))
                        comm.Parameters.AddWithValue("@productNo", Trim(txtProductNo.Text))
                        comm.Parameters.AddWithValue("@UoMName", Trim(txtUoMName.Text))
                        comm.Parameters.AddWithValue("@remarks", Trim(txtRemarks.Text))
                        comm.Parameters.AddWithValue("@salesOrderNo", Trim(txtSalesOrder.Text))
                        comm.Parameters.AddWithValue("@soCustomerNo", Trim(txtSOCustomerCode.Text))
                        comm.Parameters.AddWithValue("@soCustomerName", Trim(txtSOCustomerName.Text))
                        comm.Parameters.AddWithValue("@distributionRule", Trim(txtDistrRule.Text))
                        comm.Parameters.AddWithValue("@projectcode", Trim(txtProject.Text))
                        comm.Parameters.AddWithValue("@byProductNo", Trim(txtByProductNo.Text))
                        comm.Parameters.AddWithValue("@plantCode", Trim(cboPlant.SelectedValue))
                        comm.Parameters.AddWithValue("@ocrCode", Trim(txtPopOcrCode.Text))
                        comm.Parameters.AddWithValue("@ocrCode2", Trim(txtPopOcrCode2.Text))
                        comm.Parameters.AddWithValue("@ocrCode3", Trim(txtPopOcrCode3.Text))
                        comm.Parameters.AddWithValue("@ocrCode4", Trim(txtPopOcrCode4.Text))
                        comm.Parameters.AddWithValue("@ocrCode5", Trim(txtPopOcrCode5.Text))
                        comm.ExecuteNonQuery()

                        ' Turns every draft line of this user into a line of the new order by
                        ' writing the order number into their empty transno; this is the only step
                        ' that links lines made before Post to the header.
                        mSQL = "Update productionorderl set " _
                            & "   transno='" & MySqlHelper.EscapeString(Trim(txtTransNo.Text)) & "' " _
                            & "where transno='' " _
                            & "       and addedByUser='" & Session("usercd") & "'"
                        comm.CommandText = mSQL
                        comm.CommandType = CommandType.Text
                        comm.ExecuteNonQuery()

                        ' Session("transNo") is set only after the commit succeeds, so a failed
                        ' post leaves the page in new-order mode with the drafts intact.
                        transM.Commit()
                        adp.Dispose()
                        comm.Dispose()
                        conn.Close()
                        Session("transNo") = txtTransNo.Text

                        ' Switches the page to the same read-only view LoadData builds for an
                        ' existing order, reloading the header from the database so it shows the
                        ' stored values.
                        EnableFields(False)
                        txtTransNo.Enabled = False
                        txtTransDate.Enabled = False
                        InitializeSession()
                        ViewData()


                        btnPost.Visible = False
                        btnCancel.Visible = False
                        btnClose.Visible = False
                        btnAddNew.Visible = True
                        btnSave.Visible = False
                        btnApply.Visible = False
                        btnBack.Visible = True
                        PopulateItems()
                        gvList.Columns(7).Visible = False
                        AddItemLink.Visible = False
                        If cboStatus.SelectedValue = "Planned" Then
                            btnEdit.Visible = True
                        ElseIf cboStatus.SelectedValue = "Released" Then
                            btnEdit.Visible = True
                        Else
                            btnEdit.Visible = False
                        End If

                        ' Reached only after the commit, so the success message always describes
                        ' data that is already saved.
                        ShowPopupMessage("Record Successfully Saved!", "Saved!")

                    Catch ex As Exception
                        ' Rolling back keeps the drafts unstamped, so the user can correct the
                        ' form and post again. Apostrophes are removed from the error text because
                        ' ShowPopupMessage embeds it inside a single-quoted script string.
                        transM.Rollback()
                        adp.Dispose()
                        comm.Dispose()
                        conn.Close()
                        ShowPopupMessage("Error" & Replace(ex.Message, "'", ""), "An error occurred")
                    End Try


                End If
            End While
        End If
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure, which shows its own popup: start date,
    ''' end date, product code, a numeric planned quantity, and then at least one line. New orders
    ''' count this user's draft lines; existing orders count the stamped lines, inactive ones
    ''' included.
    ''' </summary>
    Function ValidateFields() As Boolean

        If IsDate(txtStartDate.Text) = False Then
            ShowPopupMessage("Please enter a valid start date.", "Invalid Entry!")
            Return False
        End If
        If IsDate(txtEndDate.Text) = False Then
            ShowPopupMessage("Please enter a valid end date.", "Invalid Entry!")
            Return False
        End If

        ' Only emptiness is checked; the code is not looked up in Item here.
        If Trim(txtProductNo.Text) = "" Then
            ShowPopupMessage("Please select a product no.", "No Product No")
            Return False
        End If

        If IsNumeric(txtPlannedQty.Text) = False Then
            ShowPopupMessage("Please select a valid number in the planned qty.", "Invalid Qty")
            Return False
        End If

        Dim dtData As New DataTable
        Dim mSQL As String = ""
        Dim dbcon As New BasePage

        If Session("transNo") = "" Then
            mSQL = "select polID From productionorderl where transno='' " _
                & "       and addedByUser='" & Session("usercd") & "'"
        Else
            mSQL = "select polID From productionorderl where transno='" & Session("transNo") & "' "
        End If
        dtData = dbcon.GetSQLQuery(mSQL, Session("dbName"))

        ' An order cannot be saved with no materials; this is the last rule and needs one query.
        If dtData.Rows.Count = 0 Then
            ShowPopupMessage("Please add a raw materials first before saving.", "No raw materials found!")
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Looks up one item by exact code and fills the line popup's description, with a default
    ''' quantity of 1. An unknown code still sets the quantity to 1 but clears the description.
    ''' Focus moves to the quantity only when the item is found.
    ''' </summary>
    Sub GetItem(mItemCode As String)
        Dim dtData As New DataTable
        Dim dbcon As New BasePage
        Dim sSQL As String = ""

        sSQL = "SELECT " _
            & " i.itmcode, " _
            & " i.itmnme, " _
            & " i.onhold, " _
            & " i.invntitem, " _
            & " i.inventoryUoM, " _
            & " i.itmsgrpcod, " _
            & " i.itmsgrpnam, " _
            & " i.firmname " _
            & "FROM item i where i.itmcode='" & MySqlHelper.EscapeString(Trim(mItemCode)) & "' "
        dtData = dbcon.GetSQLQuery(sSQL, Session("dbName"))

        If dtData.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
        Else
            For Each dataRow In dtData.Rows
                txtQty.Text = 1
                txtDescription.Text = dataRow("itmnme")
                txtQty.Focus()
                Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs the same exact itmcode lookup as GetItem with the same default of 1 but does not move
    ''' focus.
    ''' </summary>
    Sub GetItemBySerial(serialNo As String)
        Dim dtData As New DataTable
        Dim dbcon As New BasePage
        Dim sSQL As String = ""

        sSQL = "SELECT " _
            & " i.itmcode, " _
            & " i.itmnme, " _
            & " i.onhold, " _
            & " i.invntitem, " _
            & " i.inventoryUoM, " _
            & " i.itmsgrpcod, " _
            & " i.itmsgrpnam, " _
            & " i.firmname " _
            & "FROM item i where i.itmcode ='" & MySqlHelper.EscapeString(Trim(serialNo)) & "' "
        dtData = dbcon.GetSQLQuery(sSQL, Session("dbName"))

        If dtData.Rows.Count = 0 Then
            txtQty.Text = 1
            txtDescription.Text = ""
        Else
            For Each dataRow In dtData.Rows
                txtQty.Text = 1
                txtDescription.Text = dataRow("itmnme")
                Exit For
            Next
        End If
    End Sub
    ''' <summary>
    ''' Numbers are per branch: the highest numeric value of the last six characters of this
    ''' branch's transnos, plus one, left-padded to six digits. Example: highest "PROD-X-000041"
    ''' gives 41 and returns "PROD-X-000042". With no orders, ifnull yields 0 and the result ends in
    ''' 000001.
    ''' </summary>
    Function GenerateNewTransNo() As String
        Dim dtData As New DataTable
        Dim strSQL As String = ""
        Dim intMaxTrans As Int64 = 0
        Dim dbCon As New BasePage

        strSQL = "SELECT  ifnull(max(cast(right(transNo,6) as unsigned)),0) as MaxTrans " _
                    & "FROM productionorderh " _
                    & "where brcode='" & Session("brcode") & "'"

        dtData = dbCon.GetSQLQuery(strSQL, Session("dbName"))

        For Each dataRow In dtData.Rows
            intMaxTrans = CLng(dataRow("MaxTrans"))
            Exit For
        Next

        ' The number reflects the table at the moment of the call, which is why btnPost_Click
        ' checks it again before inserting.
        Return "PROD-" & Session("brcode") & "-" & (intMaxTrans + 1).ToString().PadLeft(6, "0"c)
    End Function

    ''' <summary>
    ''' Adds one line from the item popup. The line is stamped with Session("transNo"): empty for a
    ''' new order, which makes it a draft, or the order number in edit mode, which adds it straight
    ''' to the saved order.
    ''' </summary>
    Protected Sub btnSaveEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveEdit.Click
        Dim mSQL As String = ""
        Dim dbCon As New BasePage
        Dim dtData As New DataTable
        Dim mIsActive As String = ""

        ' The duplicate check covers only this user's rows with an empty transno. When a matching
        ' draft exists, nothing is inserted and no message is shown.
        mSQL = "Select * from productionorderl where transno='' " _
            & "       and addedByUser='" & Session("usercd") & "' " _
            & "       and itemcd=@itemcd "
        Using conn = dbCon.GetConnection(Session("dbName")), da As New MySqlDataAdapter(mSQL, conn)
            da.SelectCommand.Parameters.AddWithValue("@itemcd", Trim(txtItemCode.Text))
            da.Fill(dtData)
        End Using
        If dtData.Rows.Count = 0 Then
            ' basedqty and plannedQty both start as the entered quantity. Example: 2 entered gives
            ' 2 and 2. A later Apply with a header quantity of 10 recomputes plannedQty as 2 × 10
            ' = 20. The issued quantity and unit price start at 0.
            mSQL = "Insert Into productionorderl ( " _
                & " transno,  " _
                & " brcode,  " _
                & " lineType,  " _
                & " itemcd,  " _
                & " itemnm,  " _
                & " basedqty,  " _
                & " plannedQty,  " _
                & " issued,  " _
                & " unitPrice,  " _
                & " available,  " _
                & " UoM,  " _
                & " issueMethod,  " _
                & " wrhse,  " _
                & " isActive,  " _
                & " dtAdded,  " _
                & " addedByuser  " _
            & ") Values (  " _
                & "'" & Session("transNo") & "', " _
                & " '" & Session("brcode") & "', " _
                & " 'Items', " _
                & " @itemcd, " _
                & " @itemnm, " _
                & " '" & CDbl(txtQty.Text) & "', " _
                & " '" & CDbl(txtQty.Text) & "', " _
                & " '0', " _
                & " '0', " _
                & " '" & CDbl(txtAvailableQty.Text) & "', " _
                & " @UoM, " _
                & " 'Manual', " _
                & " @wrhse, " _
                & " '1', " _
                & " now(), " _
                & " '" & Session("usercd") & "' " _
                & " ) "
            Using conn = dbCon.GetConnection(Session("dbName")), cmd As New MySqlCommand(mSQL, conn)
                cmd.Parameters.AddWithValue("@itemcd", Trim(txtItemCode.Text))
                cmd.Parameters.AddWithValue("@itemnm", Trim(txtDescription.Text))
                cmd.Parameters.AddWithValue("@UoM", Trim(txtUoM.Text))
                cmd.Parameters.AddWithValue("@wrhse", Trim(txtWareHouse.Text))
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
        End If

        ' The popup inputs are emptied before the redirect so the next page does not reopen with
        ' the old line values.
        txtItemCode.Text = ""
        txtQty.Text = ""
        txtAvailableQty.Text = ""
        txtDescription.Text = ""
        ' Saving the header to Session is what lets LoadData restore it after the redirect in new
        ' mode. Only the twelve keys in SaveSession survive; for an existing order LoadData
        ' reloads from the database instead.
        SaveSession()
        ' Redirecting to the same URL turns the postback into a GET, so a browser refresh does not
        ' re-post the insert, and Page_Load rebuilds the grid.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBack.Click
        Response.Redirect("ProductionOrderListForm.aspx")
    End Sub

    ''' <summary>
    ''' Removes a line whose item code comes from the link button's CommandArgument. Draft lines of
    ''' this user are deleted outright. Lines of a saved order are marked isActive = 0 with who and
    ''' when, so PopulateItems stops showing them. Every line of the order with that item code is
    ''' affected.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim mSQL As String = ""
        Dim dbCon As New BasePage
        Dim mValue As String = (TryCast(sender, LinkButton)).CommandArgument

        If Session("transNo") = "" Then
            mSQL = "Delete From productionorderl Where itemcd='" & MySqlHelper.EscapeString(Trim(mValue)) & "' " _
                    & "      and transno='" & Session("transNo") & "'" _
                    & "      and addedByuser = '" & Session("usercd") & "' "
        Else
            mSQL = "Update productionorderl Set " _
                    & "   isActive = 0, " _
                    & "   dtDeleted = now(), " _
                    & "   deletedByUser = '" & Session("usercd") & "' " _
                    & "Where itemcd='" & MySqlHelper.EscapeString(Trim(mValue)) & "' " _
                    & "      and transno='" & Session("transNo") & "'"
        End If

        ' The header is saved and the page redirected to itself exactly as in btnSaveEdit_Click,
        ' so the grid reflects the removal.
        dbCon.RunSQL(mSQL, Session("dbName"))
        SaveSession()
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

#End Region

    ''' <summary>
    ''' Calls the page's AlertMessage script function. The text is placed inside single quotes, so
    ''' callers must keep apostrophes out of it. The fixed key "Alert" with type Page means only the
    ''' first message registered in a request is emitted.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & message & "', '" & messageHeading & "');", True)
    End Sub

    ''' <summary>
    ''' Starts a new order in place, without a redirect. Unlike a fresh LoadData, it does not remove
    ''' this user's earlier draft lines, so PopulateItems shows any that remain.
    ''' </summary>
    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddNew.Click
        Session("transNo") = ""
        ' The saved header must be cleared first, or a later add/delete redirect would restore the
        ' previous order's values.
        InitializeSession()

        ' Session("transNo") is already empty here, so the grid binds the user's drafts and the
        ' status check in PopulateItems does not matter yet.
        PopulateItems()
        ClearFields()
        EnableFields(True)

        txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
        txtStartDate.Text = Format(Now(), "MM/dd/yyyy")
        txtEndDate.Text = Format(Now(), "MM/dd/yyyy")

        txtTransNo.Text = GenerateNewTransNo()

        cboStatus.SelectedIndex = 0
        cboStatus.Enabled = False

        btnPost.Visible = True
        btnClose.Visible = False
        btnCancel.Visible = True
        btnEdit.Visible = False
        btnAddNew.Visible = False


        lnkSearchCustomer.Style("display") = "inline"
        lnkSearchSO.Style("display") = "inline"
    End Sub

#Region "Session Function"

    ''' <summary>
    ''' Empties the twelve keys shared by GetSession and SaveSession. An empty txtProductNo stops
    ''' LoadData from restoring a header. An empty txtTransDate makes the next fresh new-order load
    ''' delete this user's draft lines.
    ''' </summary>
    Sub InitializeSession()
        Session("txtTransDate") = ""
        Session("txtRemarks") = ""
        Session("txtStartDate") = ""
        Session("txtEndDate") = ""
        Session("cboProductionType") = ""
        Session("cboStatus") = ""
        Session("txtProductNo") = ""
        Session("lblProductName") = ""
        Session("cboBoMName") = ""
        Session("txtPlannedQty") = ""
        Session("txtUoMName") = ""
        Session("warehouse") = ""

    End Sub

    ''' <summary>
    ''' Restores the header saved before an add/delete redirect. Every saved drop-down value must be
    ''' present in its list for the SelectedValue assignments to succeed.
    ''' </summary>
    Sub GetSession()
        txtTransDate.Text = Session("txtTransDate")
        txtRemarks.Text = Session("txtRemarks")
        txtStartDate.Text = Session("txtStartDate")
        txtEndDate.Text = Session("txtEndDate")
        cboProductionType.SelectedValue = Session("cboProductionType")
        cboStatus.SelectedValue = Session("cboStatus")
        txtProductNo.Text = Session("txtProductNo")
        ' The BOM list must be rebuilt for the restored product before its saved selection is
        ' reapplied two lines below.
        PopulateProductBOM(txtProductNo.Text)
        lblProductName.Text = Session("lblProductName")
        cboBoMName.SelectedValue = Session("cboBoMName")
        txtPlannedQty.Text = Session("txtPlannedQty")
        txtUoMName.Text = Session("txtUoMName")
        txtWareHouse.Text = Session("warehouse")
    End Sub

    ''' <summary>
    ''' Snapshot of the header taken just before a redirect. Fields not listed here, such as plant,
    ''' sales order, distribution rule, by-product and dimension codes, are not carried across and
    ''' come back cleared after the redirect.
    ''' </summary>
    Sub SaveSession()
        Session("txtTransDate") = txtTransDate.Text
        Session("txtRemarks") = txtRemarks.Text
        Session("txtStartDate") = Me.txtStartDate.Text
        Session("txtEndDate") = Me.txtEndDate.Text
        Session("cboProductionType") = Me.cboProductionType.SelectedValue
        Session("cboStatus") = Me.cboStatus.SelectedValue
        Session("txtProductNo") = Me.txtProductNo.Text
        Session("lblProductName") = Me.lblProductName.Text
        Session("cboBoMName") = Me.cboBoMName.SelectedValue
        Session("txtPlannedQty") = Me.txtPlannedQty.Text
        Session("txtUoMName") = Me.txtUoMName.Text
        Session("warehouse") = txtWareHouse.Text

    End Sub

#End Region


    ''' <summary>
    ''' Changing the BOM replaces the materials. The current lines are removed first, then the
    ''' selected BOM's materials are inserted, unless "Free Entry" (value "0") is chosen, which only
    ''' clears the warehouse. The grid is then rebound.
    ''' </summary>
    Protected Sub cboBoMName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboBoMName.SelectedIndexChanged
        RemoveMaterials()
        If CDbl(cboBoMName.SelectedValue) <> 0 Then
            LoadBOM(CDbl(cboBoMName.SelectedValue))
        Else
            txtWareHouse.Text = ""
            txtWareHouseName.Text = ""
        End If
        PopulateItems()
    End Sub


    ''' <summary>
    ''' Clears all lines of the current order. In new mode it deletes every draft line of this user,
    ''' which is what LoadData and a BOM change rely on to start from an empty list.
    ''' </summary>
    Sub RemoveMaterials()
        Dim mSQL As String = ""
        Dim dbCon As New BasePage

        If Session("transNo") = "" Then
            mSQL = "Delete From productionorderl Where transno='" & Session("transNo") & "'" _
                    & "      and addedByuser = '" & Session("usercd") & "' "
        Else
            mSQL = "Update productionorderl Set " _
                    & "   isActive = 1, " _
                    & "   dtDeleted = now(), " _
                    & "   deletedByUser = '" & Session("usercd") & "' " _
                    & "Where transno='" & Session("transNo") & "'"
        End If

        dbCon.RunSQL(mSQL, Session("dbName"))
    End Sub

    ''' <summary>
    ''' Copies the raw materials of one BOM into this user's draft lines and fills the header from
    ''' the BOM's product row. It runs only for a new order; for a saved order it returns at once.
    ''' </summary>
    Sub LoadBOM(bomID As Double)
        If Trim(Session("transNo")) <> "" Then
            Exit Sub
        End If

        Dim db As New BasePage
        Dim dtBOMDetails As New DataTable
        Dim dtItemDetails As New DataTable
        Dim mSQL As String = ""
        Dim mPlannedQty As Double = 0
        'Populate BoM
        mSQL = "select    b.itemcode," _
            & "    i.itmnme," _
            & "    ifnull(p.plannedAverageProductionSize,0) as plannedAverageProductionSize," _
            & "    ifnull(p.warehouse,'') as warehouse," _
            & "    ifnull(b.warehouse,'') as wrhse," _
            & "    ifnull(w.warehousename,'') as warehousename," _
            & "    b.qty," _
            & "    b.UoM," _
            & "    ifnull(i.InventoryUoM,'') as InventoryUoM," _
            & "    ifnull(prod.InventoryUoM,'') as prodInventoryUoM," _
            & "    b.issuemethod," _
            & "    Ifnull((select onhand from itembranch where itemcode=i.itmcode and brcode = '" & Session("brcode") & "' and warehouse=p.warehouse),0) as availableQty, " _
            & "   b.rawType, " _
            & "   ifnull(p.percentYield,0) as percentYield, " _
            & "   ifnull(p.byProductNo,'') as byProductNo, " _
            & "   ifnull(byprod.itmnme,'') as byProductNanme " _
            & "From bomrawmaterials b " _
            & "Left Join bomproduct p on p.bomID = b.bomID " _
            & "Left Join warehouse w on p.warehouse = w.warehouseCode " _
            & "Left Join Item i on i.itmcode = b.itemcode " _
            & "Left Join Item prod on prod.itmcode = p.productNo " _
            & "Left Join Item byprod on byprod.itmcode = p.byProductNo " _
            & "Where b.isactive=1 and b.bomID='" & bomID & "'"
        dtBOMDetails = db.GetSQLQuery(mSQL, Session("dbName"))

        ' With no active materials for the BOM the loop never runs, and the planned quantity and
        ' header fields keep their values.
        For Each dataRow In dtBOMDetails.Rows
            ' An empty or non-numeric planned quantity is replaced by the BOM's
            ' plannedAverageProductionSize on the first row. Later rows then find a number in the
            ' box and use it.
            If IsNumeric(txtPlannedQty.Text) = False Then
                mPlannedQty = dataRow("plannedAverageProductionSize")
                Me.txtPlannedQty.Text = CDbl(dataRow("plannedAverageProductionSize"))
            Else
                mPlannedQty = txtPlannedQty.Text
            End If

            ' These header values come from the BOM's product row, which is the same for every
            ' material row, so repeating the assignments per row leaves the same result.
            Me.txtUoMName.Text = dataRow("prodInventoryUoM")
            Me.txtWareHouse.Text = dataRow("warehouse")
            Me.txtWareHouseName.Text = dataRow("warehousename")
            Me.txtPercentYield.Text = dataRow("percentYield")
            Me.txtByProductNo.Text = dataRow("byProductNo")
            Me.txtByProductName.Text = dataRow("byProductNanme")

            ' A material already in this user's drafts is skipped. If the BOM lists the same item
            ' twice, only its first row is inserted.
            mSQL = "Select * from productionorderl where transno='' " _
                    & "       and addedByUser='" & Session("usercd") & "' " _
                    & "       and itemcd=@itemcd "
            dtItemDetails = New DataTable
            Using conn = db.GetConnection(Session("dbName")), da As New MySqlDataAdapter(mSQL, conn)
                da.SelectCommand.Parameters.AddWithValue("@itemcd", Trim(dataRow("itemcode")))
                da.Fill(dtItemDetails)
            End Using
            If dtItemDetails.Rows.Count = 0 Then
                ' basedqty is the BOM quantity per unit and plannedQty is that quantity times the
                ' planned quantity. Example: qty 2.5 with planned 40 stores 2.5 and 100. The
                ' available quantity is the branch's on-hand figure in the BOM product's
                ' warehouse, while the line warehouse comes from the material row.
                mSQL = "Insert Into productionorderl ( " _
                            & " transno,  " _
                            & " brcode,  " _
                            & " lineType,  " _
                            & " itemcd,  " _
                            & " itemnm,  " _
                            & " basedqty,  " _
                            & " plannedQty,  " _
                            & " issued,  " _
                            & " unitPrice,  " _
                            & " available,  " _
                            & " UoM,  " _
                            & " issueMethod,  " _
                            & " wrhse,  " _
                            & " isActive,  " _
                            & " dtAdded,  " _
                            & " addedByuser  " _
                        & ") Values (  " _
                            & "'',  " _
                            & " '" & Session("brcode") & "',  " _
                            & " 'Items',  " _
                            & " @itemcd,  " _
                            & " @itemnm,  " _
                            & " '" & CDbl(dataRow("qty")) & "',  " _
                            & " '" & CDbl(dataRow("qty")) * mPlannedQty & "',  " _
                            & " '0',  " _
                            & " '0',  " _
                            & " '" & CDbl(dataRow("availableQty")) & "',  " _
                            & " @UoM,  " _
                            & " @issueMethod,  " _
                            & " @wrhse,  " _
                            & " '1',  " _
                            & " now(),  " _
                            & " '" & Session("usercd") & "' " _
                            & " ) "
                Using conn = db.GetConnection(Session("dbName")), cmd As New MySqlCommand(mSQL, conn)
                    cmd.Parameters.AddWithValue("@itemcd", Trim(dataRow("itemcode")))
                    cmd.Parameters.AddWithValue("@itemnm", Trim(dataRow("itmnme")))
                    cmd.Parameters.AddWithValue("@UoM", Trim(dataRow("InventoryUoM")))
                    cmd.Parameters.AddWithValue("@issueMethod", Trim(dataRow("issuemethod")))
                    cmd.Parameters.AddWithValue("@wrhse", Trim(dataRow("wrhse")))
                    conn.Open()
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlocks an existing order for editing. It enables the header, then locks type, status,
    ''' product, BOM, UoM and warehouse again, and finally reopens status and the other controls
    ''' according to the current status.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        cboProductionType.Enabled = False
        cboStatus.Enabled = False
        txtProductNo.Enabled = False
        cboBoMName.Enabled = False
        txtUoMName.Enabled = False
        txtWareHouse.Enabled = False

        ' Planned: lines can be added and removed, the status changed and the header dimensions
        ' edited. Released: lines can be added and the status changed. Any other status: none of
        ' these are allowed.
        If cboStatus.SelectedValue = "Planned" Then
            gvList.Columns(7).Visible = True
            AddItemLink.Visible = True
            cboStatus.Enabled = True
            txtPopOcrCode.Enabled = True
            txtPopOcrCode2.Enabled = True
            txtPopOcrCode3.Enabled = True
            txtPopOcrCode4.Enabled = True
            txtPopOcrCode5.Enabled = True
        ElseIf cboStatus.SelectedValue = "Released" Then
            gvList.Columns(7).Visible = False
            AddItemLink.Visible = True
            cboStatus.Enabled = True
            txtPopOcrCode.Enabled = False
            txtPopOcrCode2.Enabled = False
            txtPopOcrCode3.Enabled = False
            txtPopOcrCode4.Enabled = False
            txtPopOcrCode5.Enabled = False
        Else
            gvList.Columns(7).Visible = False
            AddItemLink.Visible = False
            cboStatus.Enabled = False
            txtPopOcrCode.Enabled = False
            txtPopOcrCode2.Enabled = False
            txtPopOcrCode3.Enabled = False
            txtPopOcrCode4.Enabled = False
            txtPopOcrCode5.Enabled = False
        End If

        ' In edit mode, Save writes the changes, and Cancel leaves the page while deleting only
        ' this user's draft lines.
        btnPost.Visible = False
        btnCancel.Visible = True
        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnBack.Visible = False
        btnClose.Visible = False
        btnApply.Visible = True
        btnSave.Visible = True
        EnableDisableGvList(True)

    End Sub

    ''' <summary>
    ''' Searches active 'Items' by name fragment and opens the product popup. Backslashes are
    ''' doubled before EscapeString doubles them again, so a typed backslash reaches LIKE as an
    ''' escaped literal. Typed % and _ still act as LIKE wildcards.
    ''' </summary>
    Protected Sub btnSearchProduct_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchProduct.Click
        Dim dtData As New DataTable
        Dim dbCon As New BasePage
        Dim mSQL As String = ""

        mSQL = "select i.itmnme, " _
            & "       i.itmcode " _
            & "From Item i " _
            & "where i.itemType = 'Items' " _
            & "       and i.isActive = 1" _
            & "       and i.itmnme like '%" & MySqlHelper.EscapeString(Trim(txtSearchProduct.Text).Replace("\", "\\")) & "%' " _
            & "Order by itmnme "

        dtData = dbCon.GetSQLQuery(mSQL, Session("dbName"))
        Me.gvProductList.DataSource = dtData
        Me.gvProductList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchProduct();", True)

    End Sub

    ''' <summary>
    ''' Takes the code and name from the selected row's first two cells and rebuilds the BOM list.
    ''' It does not run the txtProductNo_TextChanged lookup, so UoM and warehouse are not filled
    ''' from this path.
    ''' </summary>
    Protected Sub OnSelectedProductIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvProductList.SelectedIndexChanged
        Dim itemCode As String = gvProductList.SelectedRow.Cells(0).Text
        Dim itemName As String = gvProductList.SelectedRow.Cells(1).Text
        Me.txtProductNo.Text = itemCode
        Me.lblProductName.Text = itemName

        PopulateProductBOM(txtProductNo.Text)

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchProduct();", True)
    End Sub

    ''' <summary>
    ''' Same name search as for products, but over any inventory item regardless of type or active
    ''' flag; the result feeds the line popup.
    ''' </summary>
    Protected Sub btnSearchItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchItem.Click
        Dim dtData As New DataTable
        Dim dbCon As New BasePage
        Dim mSQL As String = ""

        mSQL = "select itmnme, " _
            & "       itmcode " _
            & "From Item i " _
            & "where itmnme like '%" & MySqlHelper.EscapeString(Trim(txtSearchItem.Text).Replace("\", "\\")) & "%' " _
            & "   and ( (i.invntItem = 1) ) " _
            & "Order by itmnme "

        dtData = dbCon.GetSQLQuery(mSQL, Session("dbName"))
        Me.gvItemList.DataSource = dtData
        Me.gvItemList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchItem();", True)
    End Sub

    ''' <summary>
    ''' Fills the line popup from the chosen item. Cell text is HTML-decoded because the grid
    ''' renders it encoded. The on-hand figure is read for this branch and the header warehouse
    ''' currently in txtWareHouse.
    ''' </summary>
    Protected Sub OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvItemList.SelectedIndexChanged
        Dim itemCode As String = HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(0).Text)
        Dim itemName As String = HttpUtility.HtmlDecode(gvItemList.SelectedRow.Cells(1).Text)
        Me.txtItemCode.Text = itemCode
        Me.txtDescription.Text = itemName

        Dim dtData As New DataTable
        Dim dbCon As New BasePage
        Dim mSQL As String = ""

        mSQL = "SELECT " _
            & " i.itmcode, " _
            & " i.itmnme, " _
            & " i.onhold, " _
            & " ifnull(i.unitPrice,0) as unitPrice, " _
            & " i.invntitem, " _
            & " i.itmsgrpcod, " _
            & " i.itmsgrpnam, " _
            & "    Ifnull((select onhand from itembranch where itemcode=i.itmcode and brcode = '" & Session("brcode") & "' and warehouse='" & MySqlHelper.EscapeString(txtWareHouse.Text) & "'),0) as availableQty, " _
            & "        i.inventoryUoM, " _
            & "        i.firmname " _
            & "FROM item i " _
            & "Left Join prclst p on i.itmcode=p.itemcode and listname = 'Regular Purchase Price' " _
            & "where i.isActive = 1 " _
            & "   and ( (i.invntItem = 1) ) " _
            & "   and  i.itmcode=@itemCode "
        Using conn = dbCon.GetConnection(Session("dbName")), da As New MySqlDataAdapter(mSQL, conn)
            da.SelectCommand.Parameters.AddWithValue("@itemCode", Trim(itemCode))
            da.Fill(dtData)
        End Using

        ' The query also requires the item to be active. An inactive item returns no row, and UoM
        ' and available quantity keep their previous values.
        For Each dataRow In dtData.Rows
            Me.txtUoM.Text = dataRow("inventoryUoM")
            Me.txtAvailableQty.Text = FormatNumber(CDbl(dataRow("availableQty")), 6)
            Me.txtQty.Text = 1
            Exit For
        Next

        ' The search popup is closed and the line edit popup opened in one script block, so the
        ' user goes straight on to entering the quantity.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "HidePop", "HideSearchItem(); ShowEditPop();", True)
    End Sub

    ''' <summary>
    ''' Recomputes every line's plannedQty as basedQty times the header planned quantity. Example:
    ''' basedQty 2.5 with header 40 gives 100.
    ''' </summary>
    Protected Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        Dim dtData As New DataTable
        Dim dbCon As New BasePage
        Dim mSQL As String = ""

        If IsNumeric(txtPlannedQty.Text) = False Then
            ShowPopupMessage("Please select a valid number in the planned qty.", "Invalid Qty")
            Exit Sub
        End If

        ' In new mode only this user's draft lines change. For a saved order all of its lines
        ' change, and the header's plannedQty is written at once, without waiting for Save.
        If Session("transNo") = "" Then
            mSQL = "Update productionorderl set " _
                & "   plannedQty = (basedQty * " & CDbl(txtPlannedQty.Text) & ") " _
                & "Where transno='" & Session("transNo") & "'" _
                & "      and addedByuser = '" & Session("usercd") & "' "
            dbCon.RunSQL(mSQL, Session("dbName"))
        Else
            mSQL = "Update productionorderl set " _
                & "   plannedQty = (basedQty * " & CDbl(txtPlannedQty.Text) & ") " _
                & "Where transno='" & Session("transNo") & "'"
            dbCon.RunSQL(mSQL, Session("dbName"))

            mSQL = "Update productionorderh set " _
                & "   plannedQty = '" & CDbl(txtPlannedQty.Text) & "' " _
                & "Where transno='" & Session("transNo") & "'"
            dbCon.RunSQL(mSQL, Session("dbName"))
        End If

        PopulateItems()
    End Sub

    ''' <summary>
    ''' An order can close only when completed + rejected + reworked is at least the planned
    ''' quantity. Example: planned 100 with 90 + 5 + 5 = 100 is not less than 100, so the order
    ''' closes.
    ''' </summary>
    Protected Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' The four boxes hold DisplayQty output, which CDbl reads back as a number.
        If CDbl(Me.txtCompletedQty.Text) + CDbl(Me.txtRejectedQty.Text) + CDbl(Me.txtReworkedQty.Text) < CDbl(Me.txtPlannedQty.Text) Then
            ShowPopupMessage("You cannot close while planned quantity is greater than the sum of completed/rejected/rework quantity", "Cannot close this production order.")
        Else
            Dim mSQL As String = ""
            Dim dbCon As New BasePage
            mSQL = "Update productionorderh SET " _
                    & "   productionStat = 'Closed'," _
                    & "   `dtClosed` = now()," _
                    & "   `closedByUser` = '" & Session("usercd") & "', " _
                    & "   `closedFromModule` = 'Production Order' " _
                    & "Where transNo='" & MySqlHelper.EscapeString(Trim(Me.txtTransNo.Text)) & "' "
            dbCon.RunSQL(mSQL, Session("dbName"))

            Response.Redirect("ProductionOrderListForm.aspx")
        End If
    End Sub

    ''' <summary>
    ''' Lists open sales orders whose customer name contains the search text, using the same
    ''' backslash handling as the product search, and opens the customer popup.
    ''' </summary>
    Protected Sub btnSearchCustomer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchCustomer.Click

        Dim dtData As New DataTable
        Dim dbCon As New BasePage
        Dim mSQL As String = ""

        mSQL = "select c.customerName as customerName," _
            & "        c.code," _
            & "        s.transNo," _
            & "        s.transdate" _
               & " From SalesOrderH S left Join customer c on s.customerCode = c.code " _
            & "where c.customerName like '%" & MySqlHelper.EscapeString(Trim(txtSearchCustomer.Text).Replace("\", "\\")) & "%' " _
            & "   and s.`status` = 'Open' " _
            & "Order by c.customerName, s.transdate  "
        dtData = dbCon.GetSQLQuery(mSQL, Session("dbName"))
        Me.gvCustomerList.DataSource = dtData
        Me.gvCustomerList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Takes the sales order number and customer from the selected row by cell position, so these
    ''' indexes depend on the column order defined for gvCustomerList.
    ''' </summary>
    Protected Sub OnSelectedCustomerIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvCustomerList.SelectedIndexChanged
        Dim mTransNo As String = gvCustomerList.SelectedRow.Cells(0).Text
        Dim mTransDate As String = gvCustomerList.SelectedRow.Cells(1).Text
        Dim mCustomerCode As String = gvCustomerList.SelectedRow.Cells(2).Text
        Dim mCustomerName As String = gvCustomerList.SelectedRow.Cells(3).Text

        Me.txtSalesOrder.Text = mTransNo
        Me.txtSOCustomerCode.Text = mCustomerCode
        Me.txtSOCustomerName.Text = mCustomerName
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchCustomer();", True)
    End Sub

    ''' <summary>
    ''' Finds cost centers of the dimension in txtDimCode, by code prefix or name fragment. txtRow
    ''' is echoed back as the column iRow so that the selection handler knows whether to fill a grid
    ''' line (a row index) or the header (non-numeric).
    ''' </summary>
    Protected Sub btnSearchDimension_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchDimension.Click
        Dim dtData As New DataTable
        Dim dbCon As New BasePage
        Dim mSQL As String = ""

        mSQL = "select prcCode as prcCode," _
            & "        prcName, " _
            & "        dimcode, " _
            & "        '" & MySqlHelper.EscapeString(txtRow.Text) & "' as iRow " _
            & " From costcenter " _
            & " where (prcCode like '" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%' " _
            & "   or prcName like '%" & MySqlHelper.EscapeString(Trim(txtSearchDimension.Text).Replace("\", "\\")) & "%') " _
            & "   and dimcode='" & MySqlHelper.EscapeString(txtDimCode.Text) & "' Order by prcName "

        dtData = dbCon.GetSQLQuery(mSQL, Session("dbName"))
        Me.gvDimensionList.DataSource = dtData
        Me.gvDimensionList.DataBind()
        Me.gvDimensionList.Visible = True
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Writes the chosen cost center code into dimension 1 to 5, picked by the row's dimcode label.
    ''' A numeric iRow targets that line of gvList; anything else targets the header popup boxes.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim mDimCode As String = gvDimensionList.SelectedRow.Cells(0).Text

        Dim mDimCode2 As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim iRow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)

        ' The index is used directly against gvList.Rows, so it must refer to the rows as
        ' currently bound; a non-numeric value falls through to the header branch.
        If IsNumeric(iRow.Text) = True Then
            Dim selectedRow As GridViewRow = gvList.Rows(CInt(iRow.Text))

            Dim txtOcrCode As TextBox = TryCast(selectedRow.Cells(0).FindControl("txtOcrCode"), TextBox)
            Dim txtOcrCode2 As TextBox = TryCast(selectedRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
            Dim txtOcrCode3 As TextBox = TryCast(selectedRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
            Dim txtOcrCode4 As TextBox = TryCast(selectedRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
            Dim txtOcrCode5 As TextBox = TryCast(selectedRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

            ' The label text is a string compared with Integer cases, which VB converts, so "3"
            ' selects Case 3. A dimcode outside 1 to 5 changes no box.
            Select Case mDimCode2.Text
                Case 1
                    txtOcrCode.Text = mDimCode
                Case 2
                    txtOcrCode2.Text = mDimCode
                Case 3
                    txtOcrCode3.Text = mDimCode
                Case 4
                    txtOcrCode4.Text = mDimCode
                Case 5
                    txtOcrCode5.Text = mDimCode
            End Select

            ' The result list is emptied and hidden so that an old search does not reappear when
            ' the popup opens again.
            gvDimensionList.DataSource = Nothing
            gvDimensionList.DataBind()
            gvDimensionList.Visible = False

            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();", True)
        Else
            Select Case mDimCode2.Text
                Case 1
                    txtPopOcrCode.Text = mDimCode
                Case 2
                    txtPopOcrCode2.Text = mDimCode
                Case 3
                    txtPopOcrCode3.Text = mDimCode
                Case 4
                    txtPopOcrCode4.Text = mDimCode
                Case 5
                    txtPopOcrCode5.Text = mDimCode
            End Select
            gvDimensionList.DataSource = Nothing
            gvDimensionList.DataBind()
            gvDimensionList.Visible = False

            ' The header dimension popup is reopened after the search closes, so the user can go
            ' on picking the other dimensions before applying.
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchDimension();ShowDimension();", True)
        End If
    End Sub

    ''' <summary>
    ''' Runs for each row bound in gvList. Only the header row has work: it decides which dimension
    ''' columns show. This happens on every DataBind, and each time the dimension table is queried.
    ''' </summary>
    Protected Sub OnRowDataBound(sender As Object, e As GridViewRowEventArgs)
        Dim dtData As New DataTable
        Dim dbCon As New BasePage
        Dim mSQL As String = ""

        If (e.Row.RowType = DataControlRowType.DataRow) Then
        ElseIf (e.Row.RowType = DataControlRowType.Header) Then
            ShowAndHideDimension(e.Row, gvList)
        End If
    End Sub

    ''' <summary>
    ''' Loads the active flag and label of dimensions 1 to 5, then for each grid column whose
    ''' HeaderText is "Dimension n" and whose dimension is active, requires gvRow's matching box to
    ''' be non-empty, returning False with mMessage naming the label. The outer loop runs its body
    ''' at most once; with no rows in gv the result is True.
    ''' </summary>
    Function ValidateDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView, ByRef mMessage As String) As Boolean
        Dim dtData As New DataTable
        Dim dbCon As New BasePage
        Dim mSQL As String = ""
        Dim mDim1 As String = ""
        Dim mDim2 As String = ""
        Dim mDim3 As String = ""
        Dim mDim4 As String = ""
        Dim mDim5 As String = ""

        Dim mDimDes1 As String = ""
        Dim mDimDes2 As String = ""
        Dim mDimDes3 As String = ""
        Dim mDimDes4 As String = ""
        Dim mDimDes5 As String = ""

        Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)

        mSQL = "Select dimName, " _
            & "      ifnull(dimActive,0) as dimActive, " _
            & "      ifnull(DimDesc,'') as DimDesc " _
            & "From dimension Order by dimcode "
        dtData = dbCon.GetSQLQuery(mSQL, Session("dbName"))

        For Each dataRow In dtData.Rows
            Select Case dataRow("dimName")
                Case "Dimension 1"
                    mDim1 = dataRow("dimActive")
                    mDimDes1 = dataRow("DimDesc")
                Case "Dimension 2"
                    mDim2 = dataRow("dimActive")
                    mDimDes2 = dataRow("DimDesc")
                Case "Dimension 3"
                    mDim3 = dataRow("dimActive")
                    mDimDes3 = dataRow("DimDesc")
                Case "Dimension 4"
                    mDim4 = dataRow("dimActive")
                    mDimDes4 = dataRow("DimDesc")
                Case "Dimension 5"
                    mDim5 = dataRow("dimActive")
                    mDimDes5 = dataRow("DimDesc")
            End Select
        Next

        ' HeaderText is the column's defined text, not the cell text renamed by
        ' ShowAndHideDimension, so the "Dimension n" matches still hold after renaming.
        For Each gvRowH As GridViewRow In gv.Rows()
            For i As Integer = 0 To gv.Columns.Count - 1
                Dim mHeader = gv.Columns(i).HeaderText
                Select Case mHeader
                    Case "Dimension 1"
                        If mDim1 = "1" Then
                            If Trim(txtOcrCode.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDimDes1 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 2"
                        If mDim2 = "1" Then
                            If Trim(txtOcrCode2.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDimDes2 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 3"
                        If mDim3 = "1" Then
                            If Trim(txtOcrCode3.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDimDes3 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 4"
                        If mDim4 = "1" Then
                            If Trim(txtOcrCode4.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDimDes4 & "."
                                Return False
                            End If
                        End If
                    Case "Dimension 5"
                        If mDim5 = "1" Then
                            If Trim(txtOcrCode5.Text) = "" Then
                                mMessage = "Kindly choose an entry for " & mDimDes5 & "."
                                Return False
                            End If
                        End If
                End Select
            Next
            Exit For
        Next

        Return True
    End Function

    ''' <summary>
    ''' For each header cell reading "Dimension 1" to "Dimension 5": an active dimension gets its
    ''' description as caption and label, and its header popup section is shown; an inactive one has
    ''' its grid column hidden and its popup section hidden. btnApplyDimension_Click later reads
    ''' these display styles.
    ''' </summary>
    Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dtData As New DataTable
        Dim dbCon As New BasePage
        Dim mSQL As String = ""
        Dim mDim1 As String = ""
        Dim mDim2 As String = ""
        Dim mDim3 As String = ""
        Dim mDim4 As String = ""
        Dim mDim5 As String = ""

        Dim mDimDes1 As String = ""
        Dim mDimDes2 As String = ""
        Dim mDimDes3 As String = ""
        Dim mDimDes4 As String = ""
        Dim mDimDes5 As String = ""

        mSQL = "Select dimName, " _
            & "      ifnull(dimActive,0) as dimActive, " _
            & "      ifnull(DimDesc,'') as DimDesc " _
            & "From dimension Order by dimcode "
        dtData = dbCon.GetSQLQuery(mSQL, Session("dbName"))

        For Each dataRow In dtData.Rows
            Select Case dataRow("dimName")
                Case "Dimension 1"
                    mDim1 = dataRow("dimActive")
                    mDimDes1 = dataRow("DimDesc")

                Case "Dimension 2"
                    mDim2 = dataRow("dimActive")
                    mDimDes2 = dataRow("DimDesc")

                Case "Dimension 3"
                    mDim3 = dataRow("dimActive")
                    mDimDes3 = dataRow("DimDesc")

                Case "Dimension 4"
                    mDim4 = dataRow("dimActive")
                    mDimDes4 = dataRow("DimDesc")

                Case "Dimension 5"
                    mDim5 = dataRow("dimActive")
                    mDimDes5 = dataRow("DimDesc")


            End Select
        Next

        Dim iColumn As Integer = 0

        ' iColumn counts cells as they are visited, so the hidden column index assumes header
        ' cells line up one-to-one with gv.Columns.
        For Each cell As DataControlFieldCell In gvRow.Cells
            Select Case cell.Text
                Case "Dimension 1"
                    If mDim1 = "1" Then
                        cell.Text = mDimDes1
                        lblPopOcrCode.Text = mDimDes1
                        divDimension.Style("display") = "inline"
                    Else
                        gv.Columns(iColumn).Visible = False
                        divDimension.Style("display") = "none"

                    End If
                Case "Dimension 2"
                    If mDim2 = "1" Then
                        cell.Text = mDimDes2
                        lblPopOcrCode2.Text = mDimDes2
                        divDimension2.Style("display") = "inline"
                    Else
                        gv.Columns(iColumn).Visible = False
                        divDimension2.Style("display") = "none"
                    End If
                Case "Dimension 3"
                    If mDim3 = "1" Then
                        cell.Text = mDimDes3
                        lblPopOcrCode3.Text = mDimDes3
                        divDimension3.Style("display") = "inline"
                    Else
                        gv.Columns(iColumn).Visible = False
                        divDimension3.Style("display") = "none"
                    End If
                Case "Dimension 4"
                    If mDim4 = "1" Then
                        cell.Text = mDimDes4
                        lblPopOcrCode4.Text = mDimDes4
                        divDimension4.Style("display") = "inline"
                    Else
                        gv.Columns(iColumn).Visible = False
                        divDimension4.Style("display") = "none"
                    End If
                Case "Dimension 5"
                    If mDim5 = "1" Then
                        cell.Text = mDimDes5
                        lblPopOcrCode5.Text = mDimDes5
                        divDimension5.Style("display") = "inline"
                    Else
                        gv.Columns(iColumn).Visible = False
                        divDimension5.Style("display") = "none"
                    End If
            End Select
            iColumn = iColumn + 1
        Next
    End Sub

    ''' <summary>
    ''' Applies the header dimension popup. Codes of hidden dimensions are blanked, then the visible
    ''' ones are joined with ";" into txtDistrRule. Example: dimensions 1 to 3 shown with codes A, B
    ''' and empty give "A;B;".
    ''' </summary>
    Protected Sub btnApplyDimension_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnApplyDimension.Click
        If divDimension.Style("display") = "none" Then
            txtPopOcrCode.Text = ""
        End If

        If divDimension2.Style("display") = "none" Then
            txtPopOcrCode2.Text = ""
        End If

        If divDimension3.Style("display") = "none" Then
            txtPopOcrCode3.Text = ""
        End If

        If divDimension4.Style("display") = "none" Then
            txtPopOcrCode4.Text = ""
        End If

        If divDimension5.Style("display") = "none" Then
            txtPopOcrCode5.Text = ""
        End If
        ' The rule is rebuilt from scratch only when dimension 1 is shown; otherwise the later
        ' codes are appended to whatever text txtDistrRule already holds.
        If divDimension.Style("display") = "inline" Then
            txtDistrRule.Text = txtPopOcrCode.Text
        End If

        If divDimension2.Style("display") = "inline" Then
            txtDistrRule.Text = txtDistrRule.Text & ";" & txtPopOcrCode2.Text
        End If

        If divDimension3.Style("display") = "inline" Then
            txtDistrRule.Text = txtDistrRule.Text & ";" & txtPopOcrCode3.Text
        End If

        If divDimension4.Style("display") = "inline" Then
            txtDistrRule.Text = txtDistrRule.Text & ";" & txtPopOcrCode4.Text
        End If
        If divDimension5.Style("display") = "inline" Then
            txtDistrRule.Text = txtDistrRule.Text & ";" & txtPopOcrCode5.Text
        End If
        
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "HideDimension();", True)
    End Sub

    ''' <summary>
    ''' Saves an edited order. Status rules are checked first. Then every grid line's dimension
    ''' codes are written by polID, followed by the header status, distribution rule and dimensions.
    ''' Closed and Cancelled orders are then stamped and the page returns to the list.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim dtData As New DataTable
        Dim dbCon As New BasePage
        Dim mSQL As String = ""

        ' Closing here needs the same quantity rule as btnClose_Click: completed + rejected +
        ' reworked must reach the planned quantity.
        If Me.cboStatus.SelectedValue = "Closed" Then
            If CDbl(Me.txtCompletedQty.Text) + CDbl(Me.txtRejectedQty.Text) + CDbl(Me.txtReworkedQty.Text) < CDbl(Me.txtPlannedQty.Text) Then
                ShowPopupMessage("You cannot close while planned quantity is greater than the sum of completed/rejected/rework quantity", "Cannot close this production order.")
                Exit Sub
            End If
        ElseIf Me.cboStatus.SelectedValue = "Cancelled" Then
            ' Any receipt line or issue line pointing at this order blocks cancelling. The UNION
            ' of the two queries only needs to return a row.
            Dim dtDoc As New DataTable
            mSQL = "(SELECT transno, '1' as modulecode FROM receiptfromproductionl where productionTransno = '" & Session("transNo") & "') " _
                & " UNION " _
                & "(SELECT transno, '2' as modulecode FROM issuerawmaterialsl where productionTransno = '" & Session("transNo") & "') "
            dtDoc = dbCon.GetSQLQuery(mSQL, Session("dbName"))

            If dtDoc.Rows.Count > 0 Then
                ShowPopupMessage("You cannot cancel this production order becaue there is an existing transaction linked.", "Cannot Cancel this production order.")
                Exit Sub
            End If
        End If

        ' Every data row is written whether or not its codes changed; the hidden polID label is
        ' what ties a grid row to its productionorderl line.
        For Each gvRow As GridViewRow In gvList.Rows()
            If gvRow.RowType = DataControlRowType.DataRow Then
                Dim txtOcrCode As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode"), TextBox)
                Dim txtOcrCode2 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode2"), TextBox)
                Dim txtOcrCode3 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode3"), TextBox)
                Dim txtOcrCode4 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode4"), TextBox)
                Dim txtOcrCode5 As TextBox = TryCast(gvRow.Cells(0).FindControl("txtOcrCode5"), TextBox)
                Dim lblPolID As Label = TryCast(gvRow.Cells(0).FindControl("lblPolID"), Label)

                mSQL = "Update ProductionOrderl Set" _
                    & "   ocrCode = @ocrCode," _
                    & "   ocrCode2 = @ocrCode2," _
                    & "   ocrCode3 = @ocrCode3," _
                    & "   ocrCode4 = @ocrCode4," _
                    & "   ocrCode5 = @ocrCode5 " _
                    & " Where polID = '" & MySqlHelper.EscapeString(lblPolID.Text) & "' "

                Using conn = dbCon.GetConnection(Session("dbName")), cmd As New MySqlCommand(mSQL, conn)
                    cmd.Parameters.AddWithValue("@ocrCode", Trim(txtOcrCode.Text))
                    cmd.Parameters.AddWithValue("@ocrCode2", Trim(txtOcrCode2.Text))
                    cmd.Parameters.AddWithValue("@ocrCode3", Trim(txtOcrCode3.Text))
                    cmd.Parameters.AddWithValue("@ocrCode4", Trim(txtOcrCode4.Text))
                    cmd.Parameters.AddWithValue("@ocrCode5", Trim(txtOcrCode5.Text))
                    conn.Open()
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next

        ' Status, rule and header dimensions are saved together with the modifying user and time,
        ' after all of the line updates.
        mSQL = "Update ProductionOrderh Set" _
            & "   productionStat = '" & Me.cboStatus.SelectedValue & "'," _
            & "   distributionRule = @distributionRule," _
            & "   ocrCode = @ocrCode," _
            & "   ocrCode = @ocrCode," _
            & "   ocrCode2 = @ocrCode2," _
            & "   ocrCode3 = @ocrCode3," _
            & "   ocrCode4 = @ocrCode4," _
            & "   ocrCode5 = @ocrCode5," _
            & "   dtLastModified = now()," _
            & "   lastModifiedByUser = '" & Trim(Replace(Session("usercd"), "'", "''")) & "'" _
            & " Where transno = '" & Session("transNo") & "' "

        Using conn = dbCon.GetConnection(Session("dbName")), cmd As New MySqlCommand(mSQL, conn)
            cmd.Parameters.AddWithValue("@distributionRule", Trim(Me.txtDistrRule.Text))
            cmd.Parameters.AddWithValue("@ocrCode", Trim(Me.txtPopOcrCode.Text))
            cmd.Parameters.AddWithValue("@ocrCode2", Trim(Me.txtPopOcrCode2.Text))
            cmd.Parameters.AddWithValue("@ocrCode3", Trim(Me.txtPopOcrCode3.Text))
            cmd.Parameters.AddWithValue("@ocrCode4", Trim(Me.txtPopOcrCode4.Text))
            cmd.Parameters.AddWithValue("@ocrCode5", Trim(Me.txtPopOcrCode5.Text))
            conn.Open()
            cmd.ExecuteNonQuery()
        End Using

        ' Returns to the same read-only view as after a post, reloading the header so the shown
        ' values are the stored ones.
        EnableFields(False)
        txtTransNo.Enabled = False
        txtTransDate.Enabled = False
        InitializeSession()
        ViewData()


        btnPost.Visible = False
        btnCancel.Visible = False
        btnClose.Visible = False
        btnAddNew.Visible = True
        btnSave.Visible = False
        btnApply.Visible = False
        btnBack.Visible = True
        PopulateItems()
        gvList.Columns(7).Visible = False
        AddItemLink.Visible = False
        ' For Closed and Cancelled, the close stamp (time, user and module) is written after the
        ' header update above, and the redirect ends the request.
        If cboStatus.SelectedValue = "Planned" Then
            btnEdit.Visible = True
        ElseIf cboStatus.SelectedValue = "Released" Then
            btnEdit.Visible = True
        ElseIf cboStatus.SelectedValue = "Closed" Then
            btnEdit.Visible = False
            mSQL = "Update productionorderh SET " _
                    & "   productionStat = 'Closed'," _
                    & "   `dtClosed` = now()," _
                    & "   `closedByUser` = '" & Session("usercd") & "', " _
                    & "   `closedFromModule` = 'Production Order' " _
                    & "Where transNo='" & MySqlHelper.EscapeString(Trim(Me.txtTransNo.Text)) & "' "
            dbCon.RunSQL(mSQL, Session("dbName"))

            Response.Redirect("ProductionOrderListForm.aspx")
        ElseIf cboStatus.SelectedValue = "Cancelled" Then
            btnEdit.Visible = False
            mSQL = "Update productionorderh SET " _
                    & "   productionStat = 'Cancelled'," _
                    & "   `dtClosed` = now()," _
                    & "   `closedByUser` = '" & Session("usercd") & "', " _
                    & "   `closedFromModule` = 'Production Order' " _
                    & "Where transNo='" & MySqlHelper.EscapeString(Trim(Me.txtTransNo.Text)) & "' "
            dbCon.RunSQL(mSQL, Session("dbName"))

            Response.Redirect("ProductionOrderListForm.aspx")
        End If

        ' Shown only when the status is neither Closed nor Cancelled, because those branches
        ' redirect first.
        ShowPopupMessage("Record Successfully Saved!", "Saved!")

    End Sub

End Class
