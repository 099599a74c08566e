' Code-behind for an AP reserve invoice page. It fills the currency and payment-term lists, stores
' the main warehouse code in session, and sets up the form for either a new entry or an existing
' transaction. It also fills each grid row's warehouse, tax-code and user-defined field controls
' as the row binds. Queries go through BasePage against the database named in Session("dbName").
' Session("transNo") decides whether LoadData and RemoveUnSavedLine treat the form as new or
' existing.
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class APReserveinvoiceForm
    Inherits System.Web.UI.Page
    Sub PopulateCurrency()
        Dim dt As New DataTable
        Dim zbase As New BasePage
        Dim Squery As String = ""
        Squery = ""
        Dim mCurrency As String = ""

        Squery = "select ifnull(currencyCode,'PHP') as currencyCode from generalsettings  "
        dt = zbase.GetSQLQuery(Squery, Session("dbName"))
        ' Only the first row is read; any further rows are ignored.
        For Each r In dt.Rows
            mCurrency = r("currencyCode")
            Exit For
        Next
        Squery = ""
        Squery = "select currencyCode from Currencies where isactive=1 Order by currencyCode "

        dt = zbase.GetSQLQuery(Squery, Session("dbName"))
        ' The list is cleared first so calling this again does not duplicate entries. The
        ' placeholder is added before the active codes so it stays at the top.
        cboCurrency.Items.Clear()
        cboCurrency.Items.Add(New System.Web.UI.WebControls.ListItem("Select Currency", ""))
        For Each row In dt.Rows
            cboCurrency.Items.Add(New System.Web.UI.WebControls.ListItem(row("currencyCode"), row("currencyCode")))
        Next
        cboCurrency.SelectedValue = mCurrency
    End Sub

    Sub GetMainWarehouse()
        Dim dt As New DataTable
        Dim zbase As New BasePage
        Dim Squery As String = ""
        ' The session value is reset first, so if no warehouse has isMain = '1' it ends up ""
        ' rather than keeping a code from an earlier call.
        Session("mainWarehouseCode") = ""
        Squery = "Select warehouseCode From Warehouse where isMain= '1' "
        dt = zbase.GetSQLQuery(Squery, Session("dbName"))
        For Each row In dt.Rows
            Session("mainWarehouseCode") = row("warehouseCode")
            Exit For
        Next
    End Sub

    Protected Sub gvRawmaterials_OnSelectedItemIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Sub PopulatePayentTerms()
        Dim dt As New DataTable
        Dim zbase As New BasePage
        Dim Squery As String = ""
        Squery = ""

        Squery = "select paymentTypeCode from paymentterms where isactive=1 Order by paymentTypeCode "
        dt = zbase.GetSQLQuery(Squery, Session("dbName"))
        ' There is no placeholder here, so the first active term in code order is the one selected
        ' by default.
        cboPaymentTerms.Items.Clear()
        For Each row In dt.Rows
            cboPaymentTerms.Items.Add(New System.Web.UI.WebControls.ListItem(row("paymentTypeCode"), row("paymentTypeCode")))
        Next
    End Sub

    ''' <summary>
    ''' RemoveUnSavedLine reads Session("transNo") and lblStatus, so it is called before
    ''' InitializeSession and the redirect.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        RemoveUnSavedLine()
        Session("EnableEdit") = "False"
        InitializeSession()
        Response.Redirect("APReserveInvoiceListForm.aspx")
    End Sub

    Sub RemoveUnSavedLine()
        Dim SQuery As String = ""
        Dim zBase As New BasePage
        ' A draft deletes both its header (matched on draftNo and addedByUser) and its lines
        ' (matched on transNo and usercd), scoped to the current branch. Any other status deletes
        ' only lines with an empty transNo for this branch and user.
        If lblStatus.Text = "Draft" Then
            Squery = "Delete from apinvoiceh Where draftNo='" & SqlText(Session("transNo")) & "' " & _
                       "       and brCode = '" & SqlText(Session("brcode")) & "'" & _
                       "       and addedByUser = '" & SqlText(Session("usercd")) & "'"
            zBase.RunSQL(Squery, Session("dbName"))

            Squery = "Delete from apinvoicel Where transNo='" & SqlText(Session("transNo")) & "' " & _
                       "       and brCode = '" & SqlText(Session("brcode")) & "'" & _
                       "       and usercd = '" & SqlText(Session("usercd")) & "'"
            zBase.RunSQL(Squery, Session("dbName"))
        Else
            Squery = "Delete from apinvoicel Where transNo='" & "" & "' " & _
                  "       and brCode = '" & SqlText(Session("brcode")) & "'" & _
                  "       and usercd = '" & SqlText(Session("usercd")) & "'"
            zBase.RunSQL(Squery, Session("dbName"))
        End If
    End Sub

    ''' <summary>
    ''' Nothing or DBNull becomes "". Other values go through MySqlHelper.EscapeString so they stay
    ''' inside the quoted literal; for example, ab'c becomes ab\'c.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return MySqlHelper.EscapeString(value.ToString())
    End Function

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' With no logged-in user the page redirects to the login form, and the label updates below
        ' are not reached.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblName As Label = New Label
        ' The master page must contain lblName, lblBranch, lblDepartment and lblModule. If one is
        ' missing, DirectCast yields Nothing and setting Text fails.
        lblName = DirectCast(Me.Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")
        lblName = DirectCast(Me.Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = Session("brnme")
        lblName = DirectCast(Me.Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = Session("departmentName")
        lblName = DirectCast(Me.Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle
    End Sub

    Sub LoadData()
        ' An empty transNo means a new entry: the fields are editable, both dates default to today
        ' as MM/dd/yyyy, and a new number is generated.
        If Session("transNo") = "" Then
            ClearFields()
            EnableFields(True)
            txtTransDate.Text = Format(Now(), "MM/dd/yyyy")
            txtDeliveryDate.Text = ""
            txtDocumentDate.Text = Format(Now(), "MM/dd/yyyy")
            txtTransNo.Text = GenerateNewTransNo()
            lblStatus.Text = "New"
            lnkSearchCustomer.Style("display") = "inline"
            GetSession()
            btnPost.Visible = True
            btnCancel.Visible = False
            ' lblStatus was set to "New" just above, so this branch disables printing.
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If

            btnClose.Visible = False
            btnAddNew.Visible = False
            txtCustomerCode.Focus()
            btnCopyFrom.Enabled = False
            Session("EnableEdit") = "True"
        Else
            ' An existing transaction is shown read-only. InitializeSession and ViewData run
            ' before the status check, so printing depends on the status that ViewData leaves in
            ' lblStatus.
            EnableFields(False)
            txtTransNo.Text = Session("transNo")
            txtTransNo.Enabled = False
            txtTransDate.Enabled = False
            InitializeSession()
            ViewData()
            GetPrintLayout()
            btnPost.Visible = False
            btnCancel.Visible = False
            If lblStatus.Text = "Draft" Or lblStatus.Text = "Closed" Or lblStatus.Text = "Open" Then
                btnPrints.Disabled = False
            Else
                btnPrints.Disabled = True
            End If

            btnClose.Visible = True
            btnAddNew.Visible = True
            lnkSearchCustomer.Style("display") = "none"
            btnCopyFrom.Enabled = False
        End If
        PopulateItems()
        ' Only a new entry with EnableEdit "True" gets an editable grid with Apply Changes
        ' enabled. Edit List is disabled in all three cases.
        If Session("transNo") = "" Then
            If Session("EnableEdit") = "True" Then
                EnableDisableGvList(True)
                btnApplyChanges.Enabled = True
                btnEditList.Enabled = False
            Else
                EnableDisableGvList(False)
                btnApplyChanges.Enabled = False
                btnEditList.Enabled = False
            End If
        Else
            EnableDisableGvList(False)
            btnApplyChanges.Enabled = False
            btnEditList.Enabled = False
        End If
    End Sub

    Protected Sub OnRowDataBound(ByVal sender As Object, ByVal e As GridViewRowEventArgs)
        Dim dt As New DataTable
        Dim zbase As New BasePage
        Dim Squery As String = ""
        ' Header, footer and pager rows are skipped; only data rows get lists and values.
        If e.Row.RowType = DataControlRowType.DataRow Then

            Dim sda0 As DropDownList = DirectCast(e.Row.FindControl("cboGvWarehouse"), DropDownList)
            Dim dt0 As New DataTable
            ' The UNION puts a blank choice first. It lists active warehouses whose name does not
            ' contain "variance", with display text "code-name".
            Squery = "(select '' as warehouseCode, '' as warehouseName) UNION (select warehouseCode, concat(warehouseCode,'-',warehousename) as warehousename from warehouse where isactive=1 and (not warehousename like '%variance%' ) Order by isMain desc, warehouseCode) "
            dt0 = zbase.GetSQLQuery(Squery, Session("dbName"))
            sda0.DataSource = dt0
            sda0.DataTextField = "warehouseName"
            sda0.DataValueField = "warehouseCode"
            sda0.DataBind()

            dt0 = Nothing
            ' Each row of CustomFields describes one user-defined line field. Its aliasID names
            ' both the control and the data column; for example, alias X1 maps to txtU_X1 or
            ' cboU_X1 and to column U_X1.
            dt0 = CustomFields(g_TableNameLine)
            For Each r In dt0.Rows
                Select Case r("validationType")
                    ' Validation type N is free entry. The datatype picks the input: A
                    ' single-line, T multi-line, N number, and D date or time according to
                    ' structuretype, with date as the fallback.
                    Case "N"
                        Dim txtGvText As TextBox
                        txtGvText = DirectCast(e.Row.FindControl("txtU_" & r("aliasID")), TextBox)
                        Dim drv As DataRowView = TryCast(e.Row.DataItem, DataRowView)
                        Dim dr As DataRow = drv.Row
                        txtGvText.Text = dr("U_" & r("aliasID")).ToString
                        txtGvText.CssClass = "gvTextEdit"
                        Select Case r("datatype")
                            Case "A"
                                txtGvText.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtGvText.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtGvText.Attributes.Add("type", "number")
                            Case "D"
                                Select Case r("structuretype")
                                    Case "D"
                                        txtGvText.Attributes.Add("type", "date")
                                    Case "T"
                                        txtGvText.Attributes.Add("type", "time")
                                    Case Else
                                        txtGvText.Attributes.Add("type", "date")
                                End Select
                        End Select
                    ' Validation type V is a pick list, filled by PopulateDropDownUDF from the
                    ' field's tableID and FieldID before the stored value is selected. Other
                    ' validation types leave their controls untouched.
                    Case "V"
                        Dim cbo As DropDownList = CType(e.Row.FindControl("cboU_" & r("aliasID")), DropDownList)
                        Dim drv As DataRowView = TryCast(e.Row.DataItem, DataRowView)
                        Dim dr As DataRow = drv.Row
                        PopulateDropDownUDF(cbo, r("tableID"), r("FieldID"))
                        cbo.SelectedValue = dr("U_" & r("aliasID")).ToString
                        cbo.CssClass = "gvTextEdit"
                End Select
            Next
            ' lblWrhse carries the warehouse code stored on the row, and that code becomes the
            ' selected item.
            Dim val1 As String = DirectCast(e.Row.FindControl("lblWrhse"), Label).Text
            ' A stored warehouse that is not in the list is added to it, because FindByValue returns
            ' Nothing for a value it does not hold.
            If sda0.Items.FindByValue(val1) Is Nothing Then sda0.Items.Add(New System.Web.UI.WebControls.ListItem(val1, val1))
            sda0.Items.FindByValue(val1).Selected = True


            Dim sdaTAxCode1 As DropDownList = DirectCast(e.Row.FindControl("cboGvTaxCode"), DropDownList)
            Dim dt2 As New DataTable
            ' A blank choice plus the active tax group codes in category 'I', in code order.
            Squery = "(select '' as code) Union (select code from taxgroup where isactive=1 and category='I') Order by Code "
            dt2 = zbase.GetSQLQuery(Squery, Session("dbName"))
            sdaTAxCode1.DataSource = dt2
            sdaTAxCode1.DataTextField = "code"
            sdaTAxCode1.DataValueField = "code"
            sdaTAxCode1.DataBind()
            Dim valTC As String = DirectCast(e.Row.FindControl("lblTaxCode"), Label).Text
            ' As with the warehouse, a stored tax code missing from this list is added so that
            ' FindByValue returns an item.
            If sdaTAxCode1.Items.FindByValue(valTC) Is Nothing Then sdaTAxCode1.Items.Add(New System.Web.UI.WebControls.ListItem(valTC, valTC))
            sdaTAxCode1.Items.FindByValue(valTC).Selected = True

        End If
    End Sub

End Class
