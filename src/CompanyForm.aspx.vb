Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class CompanyForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs on every request, postbacks included, and in Init, so the login check and the
    ''' master-page header labels are settled before Page_Load or any button handler runs.
    ''' </summary>
    Private Sub CompanyForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Company Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only the first request loads the record; on postbacks the text boxes keep their posted
        ' values, so button handlers see what the user typed.
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        'Reset controls
        If btnPost.Visible = False Then
            Response.Redirect("../default.aspx")
        Else
            EnableFields(False)
            ViewData()
            btnEdit.Visible = True
            btnPost.Visible = False
            btnCancel.Visible = False
            btnAddNew.Visible = False
            btnPrint.Visible = False
        End If
    End Sub

    Sub InitiatePageDisplay(mTitle As String)
        ' Response.Redirect(url) ends the response by default, so nothing below runs for a request
        ' with no user code in session.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")

        End If

        Dim mLabel As Label = New Label
        ' Each header label is found on the master page by ID and filled from session values set
        ' at login; mTitle names the current screen.
        mLabel = Page.Master.FindControl("lblName")
        mLabel.Text = Session("usernm")

        mLabel = Page.Master.FindControl("lblBranch")
        mLabel.Text = Session("brnme")

        mLabel = Page.Master.FindControl("lblDepartment")
        mLabel.Text = Session("departmentName")

        mLabel = Page.Master.FindControl("lblModule")
        mLabel.Text = mTitle

    End Sub

    ''' <summary>
    ''' Puts the page in read-only view mode: fields disabled, stored values shown, and only Edit
    ''' offered among the toggled buttons.
    ''' </summary>
    Sub LoadData()
        EnableFields(False)
        ViewData()
        btnEdit.Visible = True
        btnPost.Visible = False
        btnCancel.Visible = False
        btnAddNew.Visible = False
        btnPrint.Visible = False

    End Sub


    Sub ViewData()
        Dim dt As New DataTable
        Dim dbPage As New BasePage
        Dim mSQL As String = ""
        ' The record is keyed by whatever txtCode holds; single quotes are stripped before the
        ' value is spliced into the SQL, so a code typed as A'1 is searched as A1.
        mSQL = "select * From Company" & " Where code='" & Replace(Trim(txtCode.Text), "'", "") & "'"
        dt = dbPage.GetSQLQuery(mSQL, Session("dbName"))

        ' Only the first matching row is copied into the form (Exit For); with no match the text
        ' boxes keep their current contents.
        For Each dr In dt.Rows
            txtName.Text = dr("name")
            txtAddress1.Text = dr("address1")
            txtAddress2.Text = dr("address2")
            txtAddress3.Text = dr("address3")
            txtTinNo.Text = dr("tinno")
            txtAccreditationNo.Text = dr("accreditationNo")
            txtBusinessStyle.Text = dr("busstyle")
            txtProviderName.Text = dr("providerName")
            txtProviderAddress.Text = dr("providerAddress")
            txtProviderTINNo.Text = dr("providerTIN")
            txtProviderAccNo.Text = dr("providerAccreditationNo")
            txtProviderPTUNo.Text = dr("providerPTUNo")

            ' Date columns are shown as MM/dd/yyyy, and a null or unparseable value shows as an
            ' empty box, which btnPost_Click later writes back as SQL null.
            If IsDate(dr("providerAccDateIssued")) Then txtProviderAccDateIssued.Text = Format(CDate(dr("providerAccDateIssued")), "MM/dd/yyyy") Else txtProviderAccDateIssued.Text = ""
            If IsDate(dr("providerAccValidUntil")) Then txtProviderAccValidUntil.Text = Format(CDate(dr("providerAccValidUntil")), "MM/dd/yyyy") Else txtProviderAccValidUntil.Text = ""
            If IsDate(dr("providerPTDateIssued")) Then txtProviderPTUDateIssued.Text = Format(CDate(dr("providerPTDateIssued")), "MM/dd/yyyy") Else txtProviderPTUDateIssued.Text = ""
            If IsDate(dr("providerPTValidUntil")) Then txtProviderPTUValidUntil.Text = Format(CDate(dr("providerPTValidUntil")), "MM/dd/yyyy") Else txtProviderPTUValidUntil.Text = ""
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Blanks the fields, the code included, in the same order as EnableFields.
    ''' </summary>
    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        txtAddress1.Text = ""
        txtAddress2.Text = ""
        txtAddress3.Text = ""
        txtTinNo.Text = ""
        txtBusinessStyle.Text = ""
        txtProviderName.Text = ""
        txtProviderAddress.Text = ""
        txtProviderTINNo.Text = ""
        txtProviderAccNo.Text = ""
        txtProviderAccDateIssued.Text = ""
        txtProviderAccValidUntil.Text = ""
        txtProviderPTUNo.Text = ""
        txtProviderPTUDateIssued.Text = ""
        txtProviderPTUValidUntil.Text = ""

    End Sub

    ''' <summary>
    ''' One switch for the read-only and editable states; callers that need a field to differ, such
    ''' as btnEdit_Click with txtCode, override it after this call.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        txtAddress1.Enabled = mEnable
        txtAddress2.Enabled = mEnable
        txtAddress3.Enabled = mEnable
        txtTinNo.Enabled = mEnable
        txtBusinessStyle.Enabled = mEnable
        txtProviderName.Enabled = mEnable
        txtProviderAddress.Enabled = mEnable
        txtProviderTINNo.Enabled = mEnable
        txtProviderAccNo.Enabled = mEnable
        txtProviderAccDateIssued.Enabled = mEnable
        txtProviderAccValidUntil.Enabled = mEnable
        txtProviderPTUNo.Enabled = mEnable
        txtProviderPTUDateIssued.Enabled = mEnable
        txtProviderPTUValidUntil.Enabled = mEnable

    End Sub

    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        ' The code is the key of the UPDATE's WHERE clause, so it stays locked while editing; this
        ' also makes ValidateFields skip its duplicate-code check.
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False

    End Sub

    ''' <summary>
    ''' Saving only happens after ValidateFields passes; on failure that function has already queued
    ''' a popup explaining why.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields() Then
            Dim sSQL As String = ""
            Dim dbPage As New BasePage
            Dim dteAccDateIssued As Nullable(Of Date)
            Dim dteAccValidUntil As Nullable(Of Date)
            Dim dtePTUDateIssued As Nullable(Of Date)
            Dim dtePTUValidUntil As Nullable(Of Date)

            ' Text that IsDate rejects becomes an empty Nullable, which the UPDATE turns into SQL
            ' null instead of raising an error.
            If IsDate(txtProviderAccDateIssued.Text) Then dteAccDateIssued = CDate(txtProviderAccDateIssued.Text) Else dteAccDateIssued = Nothing
            If IsDate(txtProviderAccValidUntil.Text) Then dteAccValidUntil = CDate(txtProviderAccValidUntil.Text) Else dteAccValidUntil = Nothing
            If IsDate(txtProviderPTUDateIssued.Text) Then dtePTUDateIssued = CDate(txtProviderPTUDateIssued.Text) Else dtePTUDateIssued = Nothing
            If IsDate(txtProviderPTUValidUntil.Text) Then dtePTUValidUntil = CDate(txtProviderPTUValidUntil.Text) Else dtePTUValidUntil = Nothing

            ' Builds one UPDATE of the row whose code matches txtCode: text fields are trimmed and
            ' have single quotes removed, and dates go out as yyyy-MM-dd literals or the bare word
            ' null.
            sSQL = "Update company set " &
                   "   name = '" & Replace(Trim(txtName.Text), "'", "") & "', " &
                   "   address1 = '" & Replace(Trim(txtAddress1.Text), "'", "") & "', " &
                   "   address2 = '" & Replace(Trim(txtAddress2.Text), "'", "") & "', " &
                   "   address3 = '" & Replace(Trim(txtAddress3.Text), "'", "") & "', " &
                   "   tinNo = '" & Replace(Trim(txtTinNo.Text), "'", "") & "', " &
                   "   accreditationNo = '" & Replace(Trim(txtAccreditationNo.Text), "'", "") & "', " &
                   "   busstyle = '" & Replace(Trim(txtBusinessStyle.Text), "'", "") & "', " &
                   "   providerName = '" & Replace(Trim(txtProviderName.Text), "'", "") & "', " &
                   "   providerAddress = '" & Replace(Trim(txtProviderAddress.Text), "'", "") & "', " &
                   "   providerTIN = '" & Replace(Trim(txtProviderTINNo.Text), "'", "") & "', " &
                   "   providerAccreditationNo = '" & Replace(Trim(txtProviderAccNo.Text), "'", "") & "', " &
                   "   providerAccDateIssued = " & IIf(IsDate(dteAccDateIssued), "'" & Format(dteAccDateIssued, "yyyy-MM-dd") & "'", "null") & ", " &
                   "   providerAccValidUntil = " & IIf(IsDate(dteAccValidUntil), "'" & Format(dteAccValidUntil, "yyyy-MM-dd") & "'", "null") & ", " &
                   "   providerPTUNo = '" & Replace(Trim(txtProviderPTUNo.Text), "'", "") & "', " &
                   "   providerPTDateIssued = " & IIf(IsDate(dtePTUDateIssued), "'" & Format(dtePTUDateIssued, "yyyy-MM-dd") & "'", "null") & ", " &
                   "   providerPTValidUntil = " & IIf(IsDate(dtePTUValidUntil), "'" & Format(dtePTUValidUntil, "yyyy-MM-dd") & "'", "null") & "  " &
                   " WHERE code = '" & Replace(Trim(txtCode.Text), "'", "") & "'"
            ' Controls return to view mode only when the UPDATE succeeds; on an error the fields
            ' stay editable so the user can correct and post again.
            Try
                'Save
                dbPage.RunSQL(sSQL, Session("dbName"))
                ShowPopupMessage("Record Successfully Updated!", "Saved!")
                EnableFields(False)
                ' Keeps the saved code in session so later requests can read it, before the form
                ' is reloaded from the database by ViewData.
                Session("code") = txtCode.Text

                'Reset controls
                ViewData()
                btnEdit.Visible = True
                btnPost.Visible = False
                btnCancel.Visible = False
                btnAddNew.Visible = False
                btnPrint.Visible = False
            Catch ex As Exception
                ' Single quotes are removed from the exception text because the message is placed
                ' inside a quoted JavaScript string by ShowPopupMessage.
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Error")
            End Try
        End If


    End Sub

    Function ValidateFields() As Boolean
        ' Assigning the function name sets the default result, so reaching End Function returns
        ' True; each failed check returns False at once.
        ValidateFields = True
        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code.", "No Code")
            Return False
        End If
        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Name.", "No Name")
            Return False
        End If

        Dim dt As New DataTable
        Dim dbPage As New BasePage
        Dim mSQL As String = ""

        ' The duplicate-code lookup runs only while txtCode is editable; a code that already has a
        ' row in company is rejected.
        If txtCode.Enabled = True Then
            mSQL = "select Code From company" & " Where code='" & Replace(Trim(txtCode.Text), "'", "") & "'"
            dt = dbPage.GetSQLQuery(mSQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists.", "Code exists")
                Return False
            End If
        End If
    End Function


    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' The script block is registered under the fixed key "Alert", and a second block with the
        ' same type and key is ignored, so only the first popup queued in a request appears.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" + messageHeading + "', '" + message + "');", True)
    End Sub


    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        ' Leaves the form for the site's default page without saving, whatever mode the form is
        ' in.
        Response.Redirect("../default.aspx")
    End Sub
End Class
