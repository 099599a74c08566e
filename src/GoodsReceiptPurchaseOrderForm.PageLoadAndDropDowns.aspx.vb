' Formats numbers with session format strings and sets up the goods receipt purchase order page.
' Init checks the user's access to the module, stores it in mModuleAccess and builds the action
' buttons. Load reads that stored access later, so Init must run first. On the first request, Load
' fills the payment term, currency and warehouse lists, loads the data, tags the session
' transaction type as GRPO and disables editing for read-only users. Cancel discards unsaved
' lines, resets the session and returns to the list page.
Imports System.Web.UI.WebControls

Partial Public Class GoodsReceiptPurchaseOrderForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty string for non-numeric input such as a blank cell; otherwise converts the
    ''' value to Double and applies the session's Q_FormatQty format string.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) = True Then DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
    End Function

    ''' <summary>
    ''' Same pattern as DisplayQty, but uses the session's Q_FormatPrice format string.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) = True Then DisplayPrice = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
    End Function

    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) = True Then DisplayPercent = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
    End Function

    ''' <summary>
    ''' Init runs before Load, so the access level stored here is already set when Page_Load checks
    ''' for ReadOnly.
    ''' </summary>
    Private Sub GoodsReceiptPurchaseOrderForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Goods Receipt Purchase Order Details")
        CheckUserAccess(QCore.QAccess.UserAccess.QObjModules.GoodsReceiptPOForm)
    End Sub

    Public Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)
        Dim UserAccess As QCore.QAccess.UserAccess.AccessType
        ' Access is resolved from the session user code, the module and the session database name.
        UserAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        mModuleAccess = UserAccess
        ' Any level but no access builds the action buttons, including read-only.
        If UserAccess = QCore.QAccess.UserAccess.AccessType.NoAccess Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The lists and data are loaded only on the first request; postbacks keep the items and
        ' selections already on the page.
        If Not IsPostBack Then
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()
            LoadData()
            Session("transType") = "GRPO"
            ' This runs after LoadData, so the print-button decision reads lblStatus.Text as it
            ' stands at that point.
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.ReadOnly Then DisableButtons()
        End If
        ' This check runs on every request: remarks containing "based" in any letter case, such as
        ' "Based on PO 12", hide the customer search link.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchCustomer.Style("display") = "none"
        End If

    End Sub

    Sub PopulateWarehouse()
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim pc As New BasePage
        Dim dtRole As New DataTable
        Dim rolecon As String = ""
        ' The filter applies only when both the system and user flags are "Y". It keeps warehouses
        ' listed in active control entries for the session user name, with backslashes and single
        ' quotes doubled inside the SQL literal.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            rolecon = "   and warehousecode in (SELECT l.whsecode " _
           & "                       FROM warehousecontroll l  " _
           & "                       Left Join warehousecontrolh h on l.code=h.code" _
           & "                       Where h.isActive = 1 " _
           & "                         and h.username = '" & Replace(Replace(Session("usernm"), "\", "\\"), "'", "''") & "') "
        End If
        ' Warehouses whose names contain "variance" are excluded, and the main warehouse is listed
        ' first, then the rest by code.
        sql = "select warehouseCode,warehouseName" _
            & " from Warehouse" _
            & " where isactive=1    and (not warehousename like '%variance%' ) " & rolecon & "Order by isMain desc, warehouseCode "
        dt = pc.GetSQLQuery(sql, Session("dbName"))

        cboWarehouse.Items.Clear()
        ' The placeholder has the value "0", and each real item shows "code-name" with the code as
        ' its value.
        cboWarehouse.Items.Add(New ListItem("Select warehouse", "0"))
        For Each r In dt.Rows
            cboWarehouse.Items.Add(New ListItem(r("warehouseCode") & "-" & r("warehouseName"), r("warehouseCode")))
        Next
    End Sub

    Sub GetMainWarehouse()
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim pc As New BasePage
        ' The value is reset first, so it stays empty when no warehouse is flagged as main;
        ' otherwise only the first row is kept.
        Session("mainWarehouseCode") = ""
        sql = "Select warehouseCode From Warehouse where isMain= '1' "
        dt = pc.GetSQLQuery(sql, Session("dbName"))
        For Each r In dt.Rows
            Session("mainWarehouseCode") = r("warehouseCode")
            Exit For
        Next
    End Sub

    Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False
        ' Printing stays enabled only for Draft, Closed or Open records.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        Dim btn As Button
        ' TryCast yields Nothing when the panel has no btnAddNew or it is not a Button, so hiding
        ' it is skipped.
        btn = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If IsNothing(btn) = False Then
            btn.Visible = False
        End If
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnCopyFrom.Enabled = False
        lnkSearchCustomer.Style("display") = "none"
    End Sub

    Sub PopulateCurrency()
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim pc As New BasePage
        Dim defCur As String = ""

        ' A null currency code falls back to 'PHP', and only the first settings row is read; with
        ' no rows, defCur stays "".
        sql = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dt = pc.GetSQLQuery(sql, Session("dbName"))
        For Each r In dt.Rows
            defCur = r("currencyCode")
            Exit For
        Next

        sql = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        dt = pc.GetSQLQuery(sql, Session("dbName"))
        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each r In dt.Rows
            cboCurrency.Items.Add(New ListItem(r("currencyCode"), r("currencyCode")))
        Next
        ' The default currency is selected only when it is one of the active codes added above;
        ' otherwise the placeholder stays selected. DropDownList raises
        ' ArgumentOutOfRangeException when SelectedValue matches no item.
        If Not IsNothing(cboCurrency.Items.FindByValue(defCur)) Then cboCurrency.SelectedValue = defCur
    End Sub

    Sub PopulatePayentTerms()
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim pc As New BasePage


        sql = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        dt = pc.GetSQLQuery(sql, Session("dbName"))

        cboPaymentTerms.Items.Clear()
        ' The blank first item leaves no payment term selected by default.
        cboPaymentTerms.Items.Add(New ListItem("", ""))
        For Each r In dt.Rows
            cboPaymentTerms.Items.Add(New ListItem(r("paymentTypeCode"), r("paymentTypeCode")))
        Next
    End Sub


    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click


        ' Unsaved lines are discarded and the session is reset before the redirect leaves the
        ' page.
        RemoveUnSavedLine()
        InitializeSession()


        Response.Redirect("GoodsReceiptPurchaseOrderListForm.aspx")
    End Sub

End Class
