Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Text.RegularExpressions

''' <summary>
''' Code-behind for the page that creates or edits one row of the users table. Session("code")
''' selects the mode: an empty value means a new user, and any other value is the code of an
''' existing user, shown read-only until Edit is pressed.
''' </summary>
Public Class UserForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Init runs before Load, so the login check and the master-page labels are settled before any
    ''' list is filled or data is read.
    ''' </summary>
    Private Sub UserForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("User Details")
    End Sub

    ''' <summary>
    ''' Runs only on the first request, because postbacks restore the list items and field values
    ''' from view state, and refilling them would reset the selections. The lists are filled before
    ''' LoadData because ClearFields selects index 0 and ViewData selects stored values, and both
    ''' need the items to exist.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            PopulateBranch()
            PopulateDepartment()
            PopulateWarehouse()
            PopulateRole()
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("UserListForm.aspx")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' A missing session key is Nothing, and VB also treats an empty string as equal to
        ' Nothing, so either case redirects. Response.Redirect ends the response, so the label
        ' code below does not run for a user who is not logged on.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        '---Check if User is Logged on
        Dim lblText As New Label
        lblText = DirectCast(Page.Master.FindControl("lblName"), Label)
        lblText.Text = CType(Session("usernm"), String)

        lblText = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lblText.Text = CType(Session("brnme"), String)

        lblText = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        lblText.Text = CType(Session("departmentName"), String)

        lblText = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lblText.Text = mTitle
    End Sub

    ''' <summary>
    ''' In VB a missing Session("code") compares equal to "", so it also opens the page in new-user
    ''' mode.
    ''' </summary>
    Sub LoadData()
        If Session("code") = "" Then
            ClearFields()
            EnableFields(True)
            btnAdd.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True

        Else

            EnableFields(False)
            ' Must be set before ViewData, which looks the user up by txtCode.Text rather than by
            ' the session value.
            txtCode.Text = Session("code")
            txtCode.Enabled = False
            ViewData()
            btnAdd.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Fills the fields from the user whose code is in txtCode. The ifnull defaults keep DBNull
    ''' away from Text properties and string parameters, and the role default 0 matches the value of
    ''' the "Select a role" placeholder. Only the first row is used; if no row matches, the fields
    ''' keep whatever they already hold.
    ''' </summary>
    Sub ViewData()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""

        mySQL = "select usercd,
       usernm,
       brcode,
       ifnull(departmentCode,'') as departmentCode,
       admin, 
       ifnull(roleID,0) as roleID, 
       ifnull(U_SHRM,'') as U_SHRM, 
       ifnull(defaultWarehouse,'') as defaultWarehouse, 
       inactive From users Where usercd='" & SqlText(Trim(txtCode.Text)) & "'"

        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        For Each DR In dt.Rows
            txtName.Text = DR.Item("usernm")
            ' SelectStoredValue adds the stored value to the list if it is missing, so a user
            ' whose branch or role has since been dropped still loads without an error.
            SelectStoredValue(cboBranch, DR.Item("brcode"))
            SelectStoredValue(cboDepartment, DR.Item("departmentCode"))
            SelectStoredValue(cboRole, DR.Item("roleID"))
            txtShrm.Text = DR.Item("U_SHRM")
            ' The flags are compared with 1, so any other stored value, such as 0 or 2, leaves the
            ' box unchecked.
            If DR.Item("admin") = 1 Then
                chkAdmin.Checked = True
            Else
                chkAdmin.Checked = False
            End If
            If DR.Item("inactive") = 1 Then
                chkInactive.Checked = True
            Else
                chkInactive.Checked = False
            End If
            SelectStoredValue(cboWarehouse, DR.Item("defaultWarehouse"))
            Exit For
        Next
    End Sub

    Sub PopulateBranch()
        '----Loads cboBranch with data
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""

        mySQL = "select brCode,brnme from branch Order by brnme "

        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        cboBranch.Items.Clear()
        ' The placeholder value "" is what ValidateFields treats as "no branch chosen".
        cboBranch.Items.Add(New ListItem("Select a Branch", ""))
        For Each DR In dt.Rows
            cboBranch.Items.Add(New ListItem(DR.Item("brnme"), DR.Item("brCode")))
        Next
    End Sub

    Sub PopulateDepartment()
        '----Loads cboDepartment with data
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""

        mySQL = "select DepartmentCode, 
       departmentName from Department Where isactive =1 Order by departmentName "

        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        cboDepartment.Items.Clear()
        cboDepartment.Items.Add(New ListItem("Select a Department", ""))
        For Each DR In dt.Rows
            cboDepartment.Items.Add(New ListItem(DR.Item("departmentName"), DR.Item("DepartmentCode")))
        Next
    End Sub

    Sub PopulateRole()
        '----Loads cboRole with data
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""

        mySQL = "select roleID, 
       roleName from Roles Where isactive =1 Order by roleName "

        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        cboRole.Items.Clear()
        ' This placeholder uses "0" instead of "", matching the ifnull default in ViewData and the
        ' role check in ValidateFields.
        cboRole.Items.Add(New ListItem("Select a role", "0"))
        For Each DR In dt.Rows
            cboRole.Items.Add(New ListItem(DR.Item("roleName"), DR.Item("roleID")))
        Next
    End Sub

    Sub PopulateWarehouse()
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim mySQL As String = ""
        Dim dt2 As New DataTable
        Dim filterWhse As String = ""
        ' Both the session flag Q_FilterWHSE and the flag U_FilterWHSE must be "Y". The list is
        ' then limited to warehouses linked to an active control header for the logged-on user's
        ' name, with any apostrophes in the name doubled.
        If Session("Q_FilterWHSE") = "Y" And Session("U_FilterWHSE") = "Y" Then
            filterWhse = "   and warehousecode in (SELECT l.whsecode " &
                       "                       FROM warehousecontroll l  " &
                       "                       Left Join warehousecontrolh h on l.code=h.code " &
                       "                       Where h.isActive = 1  " &
                       "                       and h.username = '" & Replace(Session("usernm"), "'", "''") & "') "
        End If
        mySQL = "select warehouseCode,warehouseName from Warehouse where isactive=1 " & filterWhse & "Order by warehouseCode "

        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        cboWarehouse.Items.Clear()
        ' The blank first item lets a user have no default warehouse; ValidateFields never checks
        ' this list, so "" can be saved.
        cboWarehouse.Items.Add(New ListItem("", ""))

        For Each DR In dt.Rows
            ' Shows the code and the name but keeps only the code as the value; for example, code
            ' W01 and name Main show as "W01-Main" with value "W01".
            cboWarehouse.Items.Add(New ListItem(DR.Item("warehouseCode") & "-" & DR.Item("warehouseName"), DR.Item("warehouseCode")))
        Next

        cboWarehouse.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Index 0 is the placeholder in every list, so this depends on the Populate methods having run
    ''' first.
    ''' </summary>
    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        txtPassword.Text = ""
        cboBranch.SelectedIndex = 0
        cboDepartment.SelectedIndex = 0
        cboWarehouse.SelectedIndex = 0
        cboRole.SelectedIndex = 0
        chkAdmin.Checked = False
        txtShrm.Text = ""
        chkInactive.Checked = False
    End Sub

    ''' <summary>
    ''' Callers that open the fields for editing turn txtCode off again afterwards, because the code
    ''' of an existing user stays fixed.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)

        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        txtPassword.Enabled = mEnable
        cboBranch.Enabled = mEnable
        cboDepartment.Enabled = mEnable
        cboWarehouse.Enabled = mEnable
        cboRole.Enabled = mEnable
        chkAdmin.Enabled = mEnable
        chkInactive.Enabled = mEnable
        txtShrm.Enabled = mEnable
        lnkSearchShrm.Enabled = mEnable

    End Sub

    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        ' Leaving txtCode disabled also tells ValidateFields to skip its duplicate-code and
        ' duplicate-name checks, which only apply to new users.
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnAdd.Visible = False
        btnSave.Visible = True
    End Sub

    ''' <summary>
    ''' Inserts when Session("code") is empty and otherwise updates the row whose code is in the
    ''' session. The password is always written, and validation requires it, so an edit needs the
    ''' password entered again. The code and password are added without SqlText; ValidateFields has
    ''' already limited both to letters, digits and $.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() = True Then
            Dim mySQL As String = ""
            Dim bp As New BasePage

            If Session("code") = "" Then
                mySQL = "Insert Into users ( usercd, " _
                    & " usernm, " _
                    & " pswrd, " _
                    & " brcode, " _
                    & " departmentCode, " _
                    & " admin, " _
                    & " roleID, " _
                    & " U_SHRM, " _
                    & " defaultWarehouse, " _
                    & " inactive " _
                    & " ) Values (  " _
                    & "'" & Trim(txtCode.Text) & "',  " _
                    & "'" & SqlText(Trim(txtName.Text)) & "',  " _
                    & "aes_encrypt('" & Trim(txtPassword.Text) & "','YOUR_ENCRYPTION_KEY'),  " _
                    & "'" & SqlText(cboBranch.SelectedValue) & "',  " _
                    & "'" & SqlText(cboDepartment.SelectedValue) & "',  " _
                    & "'" & IIf(chkAdmin.Checked = True, 1, 0) & "', " _
                    & " '" & SqlText(cboRole.SelectedValue) & "', " _
                    & " '" & SqlText(Trim(txtShrm.Text)) & "', " _
                    & " '" & SqlText(cboWarehouse.SelectedValue) & "', " _
                    & " '" & IIf(chkInactive.Checked = True, 1, 0) & "' " _
                    & " ) "
            Else
                mySQL = "Update users set   " _
                    & " usercd= '" & Trim(txtCode.Text) & "', " _
                    & "   usernm = '" & SqlText(Trim(txtName.Text)) & "', " _
                    & "   pswrd = aes_encrypt('" & Trim(txtPassword.Text) & "','YOUR_ENCRYPTION_KEY'), " _
                    & "   brcode = '" & SqlText(cboBranch.SelectedValue) & "', " _
                    & "   departmentCode = '" & SqlText(cboDepartment.SelectedValue) & "', " _
                    & "   admin = '" & IIf(chkAdmin.Checked = True, 1, 0) & "', " _
                    & "   roleID = '" & SqlText(cboRole.SelectedValue) & "', " _
                    & "   U_SHRM= '" & SqlText(Trim(txtShrm.Text)) & "', " _
                    & "   defaultWarehouse= '" & SqlText(cboWarehouse.SelectedValue) & "', " _
                    & "   inactive = '" & IIf(chkInactive.Checked = True, 1, 0) & "' " _
                    & "Where usercd= '" & SqlText(Trim(CType(Session("code"), String))) & "'"
            End If


            Try
                bp.RunSQL(mySQL, Session("dbName"))
                ShowPopupMessage("Record Successfully Saved!", "Saved!")
                ' Storing the saved code turns the next save into an update of this row; ViewData
                ' then reloads the fields from the table, which shows the values as they were
                ' stored.
                Session("code") = txtCode.Text
                EnableFields(False)
                txtCode.Enabled = False
                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnCancel.Visible = True
                btnAdd.Visible = True
            Catch ex As Exception
                ' Apostrophes are removed because ShowPopupMessage places the text inside a
                ' single-quoted script string.
                ShowPopupMessage("Error: " & Replace(ex.Message, "'", ""), "Error Occurred!")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stops at the first failed check and shows only that message, so a user fixes one problem per
    ''' save attempt.
    ''' </summary>
    Function ValidateFields() As Boolean
        '---Validate all entries
        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code.", "No Code")
            ValidateFields = False
            Exit Function
        End If

        ' Matches any character that is not a letter, digit or $; for example, "ab_1" fails at the
        ' underscore, while "ab$1" passes.
        If Regex.IsMatch(txtCode.Text, "[^A-Za-z0-9$]") Then
            ShowPopupMessage("Code can only accept Alpha and Numeric values.", "Special Characters found.")
            ValidateFields = False
            Exit Function
        End If

        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Name.", "No Name")
            ValidateFields = False
            Exit Function
        End If

        If Trim(txtPassword.Text) = "" Then
            ShowPopupMessage("Please enter a password.", "No password")
            ValidateFields = False
            Exit Function
        End If

        If Regex.IsMatch(txtPassword.Text, "[^A-Za-z0-9$]") Then
            ShowPopupMessage("Password can only accept Alpha and Numeric values.", "Special Characters found.")
            ValidateFields = False
            Exit Function
        End If

        If cboBranch.SelectedValue = "" Or cboBranch.SelectedValue = "" Then
            ShowPopupMessage("Please select a branch.", "No branch")
            ValidateFields = False
            Exit Function
        End If

        If cboDepartment.SelectedValue = "" Or cboDepartment.SelectedValue = "" Then
            ShowPopupMessage("Please select a department.", "No department")
            ValidateFields = False
            Exit Function
        End If

        If cboRole.SelectedValue = "" Or cboRole.SelectedValue = "0" Then
            ShowPopupMessage("Please select a role.", "No role")
            ValidateFields = False
            Exit Function
        End If

        '----Check if code already exists
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""

        ' txtCode is enabled only in new-user mode (LoadData with an empty code, or btnAdd), and
        ' the enabled state survives postbacks in view state. Edits therefore skip both uniqueness
        ' checks.
        If txtCode.Enabled = True Then
            mySQL = "select usercd From users Where usercd='" & Trim(txtCode.Text) & "'"
            dt = bp.GetSQLQuery(mySQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists")
                ValidateFields = False
                Exit Function
            End If
            ' A new user must also have a name that no other user has, not just a new code.
            mySQL = "select usercd From users Where usernm='" & SqlText(Trim(txtName.Text)) & "'"
            dt = bp.GetSQLQuery(mySQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Name already exists", "Name exists")
                ValidateFields = False
                Exit Function
            End If
        End If

        ValidateFields = True
    End Function

    Private Function SqlText(ByVal mValue As String) As String
        ' Backslashes are doubled first and apostrophes second; for example, a\b'c becomes
        ' a\\b''c.
        Return Replace(Replace(mValue, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Selects the user's stored value. One that the list no longer offers (an inactive department or
    ''' role, a warehouse outside the filter) is added as it is, so that a save keeps it.
    ''' </summary>
    Private Sub SelectStoredValue(ByVal cbo As DropDownList, ByVal mValue As String)
        If cbo.Items.FindByValue(mValue) Is Nothing Then
            cbo.Items.Add(New ListItem(mValue, mValue))
        End If
        ' Setting SelectedValue to a value that is not in a non-empty list throws, which is why
        ' the value is added above first.
        cbo.SelectedValue = mValue
    End Sub

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' Every popup in this class uses the key "Alert", and a script block is registered only
        ' once per type and key in a request, so only the first message of a postback appears.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub

    Protected Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' Clearing the code makes the next save an insert, and enabling txtCode turns the
        ' duplicate checks back on.
        Session("code") = ""
        ClearFields()
        EnableFields(True)
        btnAdd.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    Protected Sub btnSearchShrm_Click(sender As Object, e As EventArgs) Handles btnSearchShrm.Click
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim mySQL As String = ""

        ' Matches cost centers whose code starts with the search text or whose name contains it,
        ' limited to dimension '2'. The extra Replace plus SqlText turn each typed backslash into
        ' four in the SQL text.
        mySQL = "select prcCode as prcCode, " _
               & "       prcName From costcenter " _
               & " where (prcCode like '" & SqlText(Trim(txtSearchShrm.Text).Replace("\", "\\")) & "%' " _
               & "   or prcName like '%" & SqlText(Trim(txtSearchShrm.Text).Replace("\", "\\")) & "%') " _
               & "   and dimcode='2' Order by prcName "

        dt = bp.GetSQLQuery(mySQL, Session("dbName"))

        gvShrmList.DataSource = dt
        gvShrmList.DataBind()
        ' Registered after DataBind, so the popup opens showing the rows that were just found.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchShrm();", True)
    End Sub

    Protected Sub OnSelectedShrmIndexChanged(sender As Object, e As EventArgs) Handles gvShrmList.SelectedIndexChanged

        ' The first column is taken as the code. The cell text is HTML-encoded, so HtmlDecode
        ' turns "&amp;" back into "&" before it reaches txtShrm.
        Dim strValue As String = HttpUtility.HtmlDecode(gvShrmList.SelectedRow.Cells(0).Text)

        txtShrm.Text = strValue

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchShrm();", True)

    End Sub

    Protected Sub lnkSearchShrm_Click(sender As Object, e As EventArgs)
        ' Opens the search popup without running a query; the grid shows whatever it last held.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "ShowSearchShrm();", True)
    End Sub

End Class
