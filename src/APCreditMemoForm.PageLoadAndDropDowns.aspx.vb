' Builds the A/P credit memo page's first load, its lookup lists, its access handling and its
' cancel path. On Init, the master-page labels are filled and module access is read into
' mModuleAccess; with no access the user is redirected, otherwise an "Add New" button is added to
' ActionPanel. On the first load the payment-term, currency and warehouse lists are filled before
' LoadData, and read-only access then hides the editing controls. Cancel deletes the rows that
' match the session's transaction number and user, resets the session and returns to the list
' page.
Imports System.Linq
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Data
Imports System.Math
Imports MySql.Data.MySqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI


Partial Public Class APCreditMemoForm
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Non-numeric input gives an empty string. Numeric input is formatted with the pattern stored
    ''' in Session("Q_FormatQty"). For example, if that pattern is "{0:N2}", then "1234.5" gives
    ''' "1,234.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        DisplayQty = ""
        If IsNumeric(iValue) Then
            DisplayQty = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
    End Function

    ''' <summary>
    ''' Formats the value with the pattern in Session("Q_FormatPrice").
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        DisplayPrice = ""
        If IsNumeric(iValue) Then
            DisplayPrice = String.Format(Session("Q_FormatPrice"), iValue)
        End If
    End Function

    ''' <summary>
    ''' Formats the value with the pattern in Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        DisplayPercent = ""
        If IsNumeric(iValue) Then
            DisplayPercent = String.Format(Session("Q_FormatPercent"), iValue)
        End If
    End Function

    Public Overloads Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)
        ' mModuleAccess is a page field. Page_Load reads it later to decide read-only mode, so
        ' this call must happen in Init, before Load.
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))

        ' A Nothing result means the user has no access to this module.
        If mModuleAccess = Nothing Then          'No access
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()   'Created ung template para sa iba't ibang access
        End If
    End Sub

    ''' <summary>
    ''' The lists, the data and the read-only state are set up only on the first request. Postbacks
    ''' keep them through view state.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulatePayentTerms()
            PopulateCurrency()
            PopulateWarehouse()

            LoadData()

            ' Read-only users still see the loaded document, but every editing control is
            ' disabled.
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.ReadOnly Then
                DisableButtons()
            End If

            ' Focus moves to the serial field only when a vendor is already chosen and the field
            ' is enabled.
            If Trim(txtVendorCode.Text) <> "" And txtItemSerialNo.Enabled = True Then
                txtItemSerialNo.Focus()
            End If
        End If

        ' This check runs on every request, postbacks included. A remark containing "BASED" in any
        ' letter case hides the vendor search link through CSS, so the control stays on the page.
        If txtRemarks.Text.ToUpper.IndexOf("BASED") > -1 Then
            lnkSearchVendor.Style("display") = "none"
        End If

    End Sub

    Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)

        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False

        ' Printing stays possible only for the Draft, Closed and Open statuses. Any other status
        ' text disables it.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If

        btnClose.Visible = False

        ' The button is added at run time by CreateButtons, so the lookup can return Nothing. In
        ' that case there is nothing to hide.
        Dim btnAddNewItem As Button = TryCast(ActionPanel.FindControl("btnAddNew"), Button)
        If Not IsNothing(btnAddNewItem) Then
            btnAddNewItem.Visible = False
        End If
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnCopyFrom.Enabled = False

        lnkSearchVendor.Style("display") = "none"

    End Sub

    Sub PopulateWarehouse()
        Dim DT As New DataTable
        Dim bp As New BasePage
        Dim SQLStmt As String = ""
        ' Warehouses with "variance" in their name are left out, and main warehouses are listed
        ' first.
        SQLStmt = "select warehouseCode, warehousename from warehouse where isactive=1 and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode "
        DT = bp.GetSQLQuery(SQLStmt, Session("dbName"))

        cboWarehouse.Items.Clear()
        ' The placeholder item has the value "0", which separates it from real warehouse codes.
        cboWarehouse.Items.Add(New ListItem("Select warehouse", "0"))
        For Each DR In DT.Rows
            cboWarehouse.Items.Add(New ListItem(DR("warehouseName"), DR("warehouseCode")))
        Next
    End Sub

    Sub PopulateCurrency()
        Dim DT As New DataTable
        Dim bp As New BasePage
        Dim SQLStmt As String = ""
        Dim mCurrencyCode As String = ""

        ' A null currency code becomes PHP. Only the first settings row is read.
        SQLStmt = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        DT = bp.GetSQLQuery(SQLStmt, Session("dbName"))
        For Each DR In DT.Rows
            mCurrencyCode = DR("currencyCode")
            Exit For
        Next


        SQLStmt = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        DT = bp.GetSQLQuery(SQLStmt, Session("dbName"))

        cboCurrency.Items.Clear()
        ' The placeholder item has an empty value, which the default currency below replaces when
        ' it can.
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each DR In DT.Rows
            cboCurrency.Items.Add(New ListItem(DR("currencyCode"), DR("currencyCode")))
        Next

        ' The default code is set only when it is among the active currencies, as SelectedValue
        ' throws otherwise.
        If Not IsNothing(cboCurrency.Items.FindByValue(mCurrencyCode)) Then cboCurrency.SelectedValue = mCurrencyCode   ' SetDefault Currency

    End Sub

    ''' <summary>
    ''' The key is cleared first, so it stays "" when no warehouse is marked main. When several are
    ''' marked main, the first row returned wins.
    ''' </summary>
    Sub GetMainWarehouse()
        Dim DT As New DataTable
        Dim bp As New BasePage
        Dim SQLStmt As String = ""
        'Get Default Warehouse code
        Session("mainWarehouseCode") = ""
        SQLStmt = "Select warehouseCode From Warehouse where isMain= '1' "
        DT = bp.GetSQLQuery(SQLStmt, Session("dbName"))
        For Each DR In DT.Rows
            Session("mainWarehouseCode") = DR("warehouseCode")
            Exit For
        Next
    End Sub


    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(sender As Object, e As EventArgs)
    End Sub

    ''' <summary>
    ''' No placeholder item is added, so the drop-down list selects the first active term by
    ''' default.
    ''' </summary>
    Sub PopulatePayentTerms()
        Dim DT As New DataTable
        Dim bp As New BasePage
        Dim SQLStmt As String = ""
        SQLStmt = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        DT = bp.GetSQLQuery(SQLStmt, Session("dbName"))

        cboPaymentTerms.Items.Clear()
        For Each DR In DT.Rows
            cboPaymentTerms.Items.Add(New ListItem(DR("paymentTypeCode"), DR("paymentTypeCode")))
        Next

    End Sub

    ''' <summary>
    ''' The unsaved rows are removed while the session still holds transNo, and only then is the
    ''' session reset.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("apcreditMemoListForm.aspx")
    End Sub

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value stays inside a quoted MySQL literal. For
    ''' example, a'b becomes a''b and a\b becomes a\\b.
    ''' </summary>
    Private Function EscapeSqlValue(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Header, line, withholding-tax and serial rows of a draft are deleted by transaction number
    ''' and user. The header is matched on draftNo, while the other tables are matched on transNo.
    ''' </summary>
    Sub RemoveUnSavedLine()
        Dim SQLStmt As String = ""
        Dim bp As New BasePage
        If lblStatus.Text = "Draft" Then
            SQLStmt = "Delete from apcreditmemoh Where draftNo='" & EscapeSqlValue(Session("transNo")) & "' " &
                        "       and brCode = '" & EscapeSqlValue(Session("brcode")) & "' " &
                        "       and addedByUser = '" & EscapeSqlValue(Session("usercd")) & "'"
            bp.RunSQL(SQLStmt, Session("dbName"))

            SQLStmt = "Delete from apcreditmemol Where transNo='" & EscapeSqlValue(Session("transNo")) & "' " &
                        "       and brCode = '" & EscapeSqlValue(Session("brcode")) & "'" &
                        "       and usercd = '" & EscapeSqlValue(Session("usercd")) & "'"
            bp.RunSQL(SQLStmt, Session("dbName"))


            SQLStmt = "Delete from apcminvoicewtax Where transNo='" & EscapeSqlValue(Session("transNo")) & "' " &
                        "       and addedByuser = '" & EscapeSqlValue(Session("usercd")) & "'"
            bp.RunSQL(SQLStmt, Session("dbName"))

            SQLStmt = "Delete From serialtrans Where fromModule='APCM'      and transno='" & EscapeSqlValue(Session("transNo")) & "'" &
                      "      and addedByUser = '" & EscapeSqlValue(Session("usercd")) & "' "
            bp.RunSQL(SQLStmt, Session("dbName"))

        Else
            ' With no saved document, the rows still waiting for a number are those with an empty
            ' transNo. A missing session value also trims to "" and takes this path.
            If Trim(Session("transNo")) = "" Then
                SQLStmt = "Delete from apcreditmemol Where transNo=''        and brCode = '" & EscapeSqlValue(Session("brcode")) & "'" &
                            "       and usercd = '" & EscapeSqlValue(Session("usercd")) & "'"
                bp.RunSQL(SQLStmt, Session("dbName"))

                SQLStmt = "Delete from apcminvoicewtax Where transNo=''        and addedByuser = '" & EscapeSqlValue(Session("usercd")) & "'"
                bp.RunSQL(SQLStmt, Session("dbName"))

                SQLStmt = "Delete From serialtrans Where fromModule='APCM'      and transno=''" &
                     "      and addedByUser = '" & EscapeSqlValue(Session("usercd")) & "' "
                bp.RunSQL(SQLStmt, Session("dbName"))

            End If
        End If


    End Sub

    Sub CreateButtons()
        Dim btnAddNewItem As New Button
        ' The ID "btnAddNew" is what DisableButtons searches for in ActionPanel.
        btnAddNewItem.ID = "btnAddNew"
        btnAddNewItem.Text = "Add New"
        AddHandler btnAddNewItem.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(btnAddNewItem)
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect ends the response, so the label code below runs only for a logged-in
        ' user.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        'Display User Information
        Dim lblMaster As Label = New Label()

        lblMaster = CType(Page.Master.FindControl("lblName"), Label)
        lblMaster.Text = Session("usernm")

        lblMaster = CType(Page.Master.FindControl("lblBranch"), Label)
        lblMaster.Text = Session("brnme")

        lblMaster = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblMaster.Text = Session("departmentName")

        lblMaster = CType(Page.Master.FindControl("lblModule"), Label)
        lblMaster.Text = mTitle
    End Sub

    ''' <summary>
    ''' Labels are filled and access is checked during Init. This creates the dynamic button early
    ''' enough to raise its click event on postback, and it sets mModuleAccess before Page_Load
    ''' reads it.
    ''' </summary>
    Private Sub apcreditMemoForm_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init

        InitiatePageDisplay("A/P Credit Memo")

        CheckUserAccess(QCore.QAccess.UserAccess.QObjModules.APCreditMemo)
    End Sub

End Class
