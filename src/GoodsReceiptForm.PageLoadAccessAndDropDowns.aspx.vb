' Sets up the goods receipt detail page. On Init it checks the user's access to the goods receipt
' module, redirecting when there is none and building the action buttons otherwise. On the first
' load it fills the destination warehouse and type drop-downs, loads data, and locks the page for
' read-only users. On cancel it deletes receipt lines and serial records tied to the session user,
' then clears the session and returns to the list. mModuleAccess is set in CheckUserAccess during
' Init and read in Page_Load, so Init must run first.
Imports QCore.QAccess
Imports QCore
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Partial Public Class GoodsReceiptForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Non-numeric input gives an empty string; numeric text is converted to Double and formatted
    ''' with the session's Q_FormatQty pattern.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim tmp As String = ""
        If IsNumeric(iValue) Then
            tmp = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return tmp
    End Function
    ''' <summary>
    ''' Formats with the session's Q_FormatPrice pattern; DisplayPercent below does the same with
    ''' Q_FormatPercent.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim tmp As String = ""
        If IsNumeric(iValue) Then
            tmp = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return tmp
    End Function
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim tmp As String = ""
        If IsNumeric(iValue) Then
            tmp = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return tmp
    End Function
    Private Sub GoodsReceiptForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Goods Receipt Details")
        ' Running the check in Init means buttons are created before Load and before postback
        ' events fire.
        CheckUserAccess(UserAccess.QObjModules.GoodsReceipt)
    End Sub
    Public Sub CheckUserAccess(mModule As UserAccess.QObjModules)
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        ' NoAccess sends the user to the denied page one folder up; any other level builds the
        ' buttons.
        If mModuleAccess = UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Set on every request, postbacks included.
        Session("transType") = "GR"

        ' Lists and data are loaded only on the first request; postbacks skip reloading.
        If Not IsPostBack Then
            PopulateWarehouse()
            PopulateType()
            LoadData()
            If mModuleAccess = UserAccess.AccessType.ReadOnly Then DisableButtons()
        End If
        ' Runs on every request: focus goes to the serial number box while no destination
        ' warehouse is chosen and the box is editable.
        If cboToWarehouse.SelectedValue = "" And txtItemSerialNo.Enabled = True Then txtItemSerialNo.Focus()

    End Sub
    Public Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False
        ' Printing stays enabled only for Draft, Closed, Open or Posted; any other status text
        ' disables it.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Or lblStatus.Text = "Posted" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        ' btnAddNew is looked up inside ActionPanel and may be absent, hence the null check.
        Dim btnAdd As Web.UI.WebControls.Button = TryCast(ActionPanel.FindControl("btnAddNew"), Web.UI.WebControls.Button)
        If Not IsNothing(btnAdd) Then btnAdd.Visible = False
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
    End Sub

    Public Sub PopulateWarehouse()
        Dim BP As New BasePage
        Dim oData As New DataTable
        Dim sSQL As String = ""
        Dim oDataWH As New DataTable
        Dim WHFilter As String = ""

        ' The filter applies only when both Q_FilterWHSE and U_FilterWHSE are "Y". It then limits
        ' the list to warehouses in active control headers for the session user name. Quotes in
        ' the name are doubled.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            WHFilter = "   and warehousecode in (SELECT l.whsecode " & _
                       "                       FROM warehousecontroll l " & _
                       "                        Left Join warehousecontrolh h on l.code=h.code " & _
                       "                        Where h.isActive = 1 " & _
                       "                         and h.username = '" & Replace(Session("usernm"), "'", "''") & "') "
        End If

        sSQL = "select warehouseCode,warehouseName from Warehouse where isactive=1 " & WHFilter & "Order by warehouseName ASC"
        oData = BP.GetSQLQuery(sSQL, Session("dbName"))

        cboToWarehouse.Items.Clear()
        ' The blank first entry means no warehouse is selected, which Page_Load uses to decide
        ' focus.
        cboToWarehouse.Items.Add(New ListItem("", ""))
        For Each dr In oData.Rows
            cboToWarehouse.Items.Add(New ListItem(dr("warehouseName"), dr("warehouseCode")))
        Next
        cboToWarehouse.SelectedIndex = 0
    End Sub
    Public Sub PopulateType()
        Dim BP As New BasePage
        Dim oData As New DataTable
        Dim sSQL As String = ""
        sSQL = "select typeCode,typename from GoodsReceiptType where isActive = 1  Order by typename "
        oData = BP.GetSQLQuery(sSQL, Session("dbName"))

        cboType.Items.Clear()
        cboType.Items.Add(New ListItem("", ""))
        For Each dr In oData.Rows
            cboType.Items.Add(New ListItem(dr("typename"), dr("typeCode")))
        Next

    End Sub
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' RemoveUnsaveLines redirects itself, so the redirect below is reached only for Draft
        ' status.
        If lblStatus.Text <> "Draft" Then RemoveUnsaveLines()
        Response.Redirect("GoodsReceiptListForm.aspx")
    End Sub
    Public Sub RemoveUnsaveLines()
        Dim strSQL As String = ""
        Dim BP As New BasePage
        ' Draft removes lines of the session transaction number. Otherwise it removes lines with
        ' an empty transNo for this branch and user, which are lines not yet tied to a saved
        ' transaction.
        If lblStatus.Text = "Draft" Then
            strSQL = "Delete from greceiptl Where transNo='" & Replace(Session("transNo"), "'", "''") & "' " &
                     "       and brCode = '" & Replace(Session("brcode"), "'", "''") & "' " &
                     "       and usercd = '" & Replace(Session("usercd"), "'", "''") & "' "
            BP.RunSQL(strSQL, Session("dbName"))
        Else
            strSQL = "Delete from greceiptl Where transNo=''" &
                     "        and brCode = '" & Replace(Session("brcode"), "'", "''") & "' " &
                     "       and usercd = '" & Replace(Session("usercd"), "'", "''") & "' "
            BP.RunSQL(strSQL, Session("dbName"))
        End If
        If lblStatus.Text = "Draft" Then
            ' Serial records from module GR follow the same Draft rule, but they are matched on
            ' addedByUser only, with no branch filter.
            strSQL = "Delete From serialtrans Where fromModule='GR' " &
                     "     and transno='" & Replace(Session("transNo"), "'", "''") & "' " &
                     "      and addedByUser = '" & Replace(Session("usercd"), "'", "''") & "' "
            BP.RunSQL(strSQL, Session("dbName"))
        Else
            strSQL = "Delete From serialtrans Where fromModule='GR' " &
                     "     and transno=''" &
                     "      and addedByUser = '" & Replace(Session("usercd"), "'", "''") & "' "
            BP.RunSQL(strSQL, Session("dbName"))
        End If
        ' Session values are cleared before the redirect so the list page starts without this
        ' transaction's state.
        ClearSession()
        Response.Redirect("GoodsReceiptListForm.aspx")
    End Sub


End Class
