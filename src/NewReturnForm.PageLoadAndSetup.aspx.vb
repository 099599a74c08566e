' Runs the return-details entry page. Init sets the master-page header from session values and
' checks the user's access to the receipt-return module; the user is either redirected or gets a
' runtime "Add New" button in ActionPanel. Init stores the access level in mModuleAccess, and
' Page_Load reads it later in the lifecycle. The first load fills the lookup lists and calls
' LoadData, then applies the default warehouse and, for read-only users, locks the form. Cancel
' deletes this user's unsaved rows before resetting the session and returning to the list page.
Imports System.Data
Imports System.Web.UI.WebControls
Partial Class NewReturnForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Non-numeric text gives an empty string; otherwise the value is converted to Double and
    ''' passed to the composite format held in Session("Q_FormatQty"). For example, with a format of
    ''' "{0:N2}", "1234.5" becomes "1,234.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim tmpQ As String = ""
        If IsNumeric(iValue) Then
            tmpQ = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return tmpQ
    End Function
    ''' <summary>
    ''' The parameter is already a Double, so IsNumeric passes for any argument and the output
    ''' depends only on Session("Q_FormatPrice").
    ''' </summary>
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim tmpQ As String = ""
        If IsNumeric(iValue) Then
            tmpQ = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return tmpQ
    End Function
    ''' <summary>
    ''' Same shape as DisplayPrice, using Session("Q_FormatPercent").
    ''' </summary>
    Function DisplayPercent(ByVal iValue As Double) As String
        Dim tmpQ As String = ""
        If IsNumeric(iValue) Then
            tmpQ = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return tmpQ
    End Function
    ''' <summary>
    ''' The Add New button is created here on every request, including postbacks, so that ASP.NET
    ''' can raise its Click event. The access level is set before Page_Load reads it.
    ''' </summary>
    Private Sub NewReturnForm_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Return Details")
        CheckUserAccess(QCore.QAccess.UserAccess.QObjModules.RECEIPT_RETURN)
    End Sub
    Sub CheckUserAccess(ByVal mModule As QCore.QAccess.UserAccess.QObjModules)
        mModuleAccess = QUserAccess.GetUserAccess(Session("usercd"), mModule, Session("dbName"))
        ' Response.Redirect ends the request by default, so a user without access never gets the
        ' button.
        If mModuleAccess = QCore.QAccess.UserAccess.AccessType.NOACCESS Then
            Response.Redirect("../AccessDeniedForm.aspx")
        Else
            CreateButtons()
        End If
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Set on every request, postbacks included, so the session always marks the current
        ' transaction as a return.
        Session("transType") = "RET"
        If Me.IsPostBack = False Then
            PopulateSalesPerson()
            PopulatePayentTerms()
            PopulateWarehouse()
            PopulateCurrency()
            LoadData()
            ' Runs after PopulateWarehouse so the default code can match an item in the filled
            ' list.
            If Trim(Session("U_defaultWarehouse")) <> "" Then
                cboWarehouse.SelectedValue = Session("U_defaultWarehouse")
            End If
            ' Runs after LoadData because DisableButtons uses lblStatus to decide whether printing
            ' stays available.
            If mModuleAccess = QCore.QAccess.UserAccess.AccessType.READONLY Then
                DisableButtons()
            End If
        End If
    End Sub
    Sub DisableButtons()
        EnableDisableGvList(False)
        EnableFields(False)
        btnPost.Visible = False
        btnSaveAsDraft.Visible = False
        btnCancel.Visible = False
        ' Only the statuses Draft, Closed and Open keep printing enabled; any other label text,
        ' including empty, disables it.
        If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
            btnPrints.Disabled = False
        Else
            btnPrints.Disabled = True
        End If
        btnClose.Visible = False
        Dim mButton As System.Web.UI.WebControls.Button
        ' The button is created at runtime, so it is located by ID; TryCast returns Nothing if it
        ' is absent.
        mButton = TryCast(ActionPanel.FindControl("btnAddNew"), System.Web.UI.WebControls.Button)
        If IsNothing(mButton) = False Then
            mButton.Visible = False
        End If
        btnApplyChanges.Enabled = False
        btnEditList.Enabled = False
        btnCopyFrom.Enabled = False

        ' Hidden through CSS, so the link stays in the rendered markup.
        lnkSearchCustomer.Style("display") = "none"

    End Sub
    Sub PopulateCurrency()
        Dim tblList As New DataTable
        Dim clsBase As New BasePage
        Dim strSQL As String = ""
        Dim defCurrency As String = ""
        ' A null code falls back to 'PHP'. Only the first row is used; with no rows the default
        ' stays unset.
        strSQL = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        tblList = clsBase.GetSQLQuery(strSQL, Session("dbName"))
        For Each dr In tblList.Rows
            defCurrency = dr.Item("currencyCode")
            Exit For
        Next

        strSQL = "select currencyCode from Currencies where isactive=1 Order by currencyCode "
        tblList = clsBase.GetSQLQuery(strSQL, Session("dbName"))
        cboCurrency.Items.Clear()
        ' Placeholder entry at the top of the list.
        cboCurrency.Items.Add(New ListItem("Select Currency", ""))
        For Each dr In tblList.Rows
            cboCurrency.Items.Add(New ListItem(dr.Item("currencyCode"), dr.Item("currencyCode")))
        Next
        ' A default currency missing from the active list leaves the placeholder selected.
        If Not IsNothing(cboCurrency.Items.FindByValue(defCurrency)) Then
            cboCurrency.SelectedValue = defCurrency
        End If


    End Sub

    Sub PopulateSalesPerson()
        Dim tblList As New DataTable
        Dim clsBase As New BasePage
        Dim strSQL As String = ""
        ' Shows the salesperson name and posts back the code.
        strSQL = "select sempcd,  sempnm from salesemp where inactive=0 Order by sempnm "
        tblList = clsBase.GetSQLQuery(strSQL, Session("dbName"))
        cbosalesPerson.Items.Clear()
        For Each dr In tblList.Rows
            cbosalesPerson.Items.Add(New ListItem(dr.Item("sempnm"), dr.Item("sempcd")))
        Next

    End Sub
    Sub PopulateWarehouse()
        Dim tblList As New DataTable
        Dim clsBase As New BasePage
        Dim strSQL As String = ""
        strSQL = "select warehouseCode,warehouseName from Warehouse where isactive=1 Order by warehouseName "
        tblList = clsBase.GetSQLQuery(strSQL, Session("dbName"))
        cboWarehouse.Items.Clear()
        For Each dr In tblList.Rows
            ' The warehouse code is used as both the display text and the value.
            cboWarehouse.Items.Add(New ListItem(dr.Item("warehouseCode"), dr.Item("warehouseCode")))
        Next

    End Sub
    Sub PopulatePayentTerms()
        Dim tblList As New DataTable
        Dim clsBase As New BasePage
        Dim strSQL As String = ""
        strSQL = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        tblList = clsBase.GetSQLQuery(strSQL, Session("dbName"))
        cboPaymentTerms.Items.Clear()
        For Each dr In tblList.Rows
            cboPaymentTerms.Items.Add(New ListItem(dr.Item("paymentTypeCode"), dr.Item("paymentTypeCode")))
        Next

    End Sub
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        RemoveUnSavedLine()
        InitializeSession()
        Response.Redirect("newreturnlistForm.aspx")
    End Sub
    ''' <summary>
    ''' For a Draft, this deletes the header, lines and serial entries for the session draft number,
    ''' limited to this user (the first two statements also to this branch). Otherwise it deletes
    ''' only the lines and serial entries still carrying an empty transNo, meaning rows added to a
    ''' form never saved. The serial deletes are not filtered by branch.
    ''' </summary>
    Sub RemoveUnSavedLine()
        Dim strSQL As String = ""
        Dim clsBase As New BasePage
        If lblStatus.Text = "Draft" Then
            ' Session values are escaped with QuoteSqlValue before being placed inside the quoted
            ' literals.
            strSQL = "Delete from returnh Where draftNo='" & QuoteSqlValue(Session("transNo")) & "' " & _
                  "       and brCode = '" & QuoteSqlValue(Session("brcode")) & "'" & _
                  "       and addedByUser = '" & QuoteSqlValue(Session("usercd")) & "'"
            clsBase.RunSQL(strSQL, Session("dbName"))

            strSQL = "Delete from returnl Where transNo='" & QuoteSqlValue(Session("transNo")) & "' " & _
                 "       and brCode = '" & QuoteSqlValue(Session("brcode")) & "'" & _
                 "       and usercd = '" & QuoteSqlValue(Session("usercd")) & "'"
            clsBase.RunSQL(strSQL, Session("dbName"))

            strSQL = "Delete From serialtrans Where fromModule='RETURN'      and transno='" & QuoteSqlValue(Session("transNo")) & "' " & _
                 "      and addedByUser = '" & QuoteSqlValue(Session("usercd")) & "' "
            clsBase.RunSQL(strSQL, Session("dbName"))
        Else
            strSQL = "Delete from returnl Where transNo=''        and brCode = '" & QuoteSqlValue(Session("brcode")) & "'" & _
                  "       and usercd = '" & QuoteSqlValue(Session("usercd")) & "'"
            clsBase.RunSQL(strSQL, Session("dbName"))

            strSQL = "Delete From serialtrans Where fromModule='RETURN'      and transno=''       and addedByUser = '" & QuoteSqlValue(Session("usercd")) & "' "
            clsBase.RunSQL(strSQL, Session("dbName"))

        End If


    End Sub

    Private Function QuoteSqlValue(ByVal value As Object) As String
        ' Backslashes are doubled first so the quote doubling is not disturbed; for example, a'b\c
        ' becomes a''b\\c and stays inside its SQL string literal.
        Return Replace(Replace(CStr(value), "\", "\\"), "'", "''")
    End Function

    Sub CreateButtons()
        Dim mButton As New Button
        mButton.ID = "btnAddNew"
        mButton.Text = "Add New"
        ' The handler is attached on every request because the button does not persist between
        ' postbacks.
        AddHandler mButton.Click, AddressOf btnAddNew_Click
        ActionPanel.Controls.Add(mButton)
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A missing user code sends the visitor to login; Redirect ends the request, so the label
        ' code below never runs without a session.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")

        Dim mlabel As New Label
        ' Labels are looked up by ID on the master page; the Label created above is discarded at
        ' once.
        mlabel = Page.Master.FindControl("lblName")
        mlabel.Text = Session("usernm")
        mlabel = Page.Master.FindControl("lblBranch")
        mlabel.Text = Session("brnme")
        mlabel = Page.Master.FindControl("lblDepartment")
        mlabel.Text = Session("departmentName")
        mlabel = Page.Master.FindControl("lblModule")
        mlabel.Text = mTitle


    End Sub


End Class
