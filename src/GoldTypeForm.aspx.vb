Imports System.Data
Imports System.Web.UI.WebControls
Imports QCore
Imports MySql.Data.MySqlClient

Partial Class GoldTypeForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' ShowPopupMessage uses this value only to pick the OK button. ValidatePopUp wires btnOk2, and
    ''' every other value wires btnOk, so Error, Warning and Success look the same as Message.
    ''' </summary>
    Public Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum
    ''' <summary>
    ''' This runs in Init on every request, including postbacks. The session check and the
    ''' master-page labels are therefore set before Page_Load or any click handler runs.
    ''' </summary>
    Private Sub GoldTypeForm_Init(sender As Object, e As EventArgs) Handles Me.Init

        InitiatePageDisplay("Gold Type Details")
    End Sub
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Only the first request picks new or existing mode. On postbacks, field state and button
        ' visibility come from view state and are changed only by the click handlers.
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("GoldTypeListForm.aspx")
    End Sub
    ''' <summary>
    ''' A session without usercd is sent to the login page. The user, branch and department names
    ''' are copied from session into the master page, and the title goes into lblModule. An empty
    ''' title shows Change Password and Logout and hides Main Menu; any other title does the
    ''' reverse.
    ''' </summary>
    Public Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblName As Label = New Label
        ' Each FindControl result is cast and used directly, so the master page must define every
        ' label and link named here.
        lblName = CType(Page.Master.FindControl("lblName"), Label)
        lblName.Text = CType(Session("usernm"), String)
        lblName = CType(Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = CType(Session("brnme"), String)
        lblName = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = CType(Session("departmentName"), String)
        lblName = CType(Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle

        Dim LnkBtn As LinkButton = New LinkButton
        If mTitle = "" Then
            LnkBtn = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            LnkBtn.Visible = False
            LnkBtn = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            LnkBtn.Visible = True
            LnkBtn = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            LnkBtn.Visible = True
        Else
            LnkBtn = CType(Page.Master.FindControl("MainMenuLink"), LinkButton)
            LnkBtn.Visible = True
            LnkBtn = CType(Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            LnkBtn.Visible = False
            LnkBtn = CType(Page.Master.FindControl("LogoutLink"), LinkButton)
            LnkBtn.Visible = False

        End If
    End Sub
    Public Sub LoadData()
        ' Session("code") carries the record key between the list page and this one. Empty means a
        ' new record with editable fields and only Save and Cancel shown. Otherwise the code is
        ' shown locked and the rest of the row is loaded read-only.
        If Session("code") = "" Then
            ClearFields()
            EnableFields(True)
            btnAddNew.Visible = False
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            EnableFields(False)
            txtCode.Text = CType(Session("code"), String)
            txtCode.Enabled = False
            ViewData()
            btnAddNew.Visible = True
            btnDelete.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If

    End Sub
    ''' <summary>
    ''' Runs the lookup through BasePage.GetSQLQuery against the session's database. The key is the
    ''' trimmed code with single quotes doubled. When no row matches, description and name keep
    ''' whatever they held before.
    ''' </summary>
    Public Sub ViewData()
        Dim tmpBase As New BasePage
        Dim iTable As New DataTable
        Dim iSQLstmt As String = ""
        Dim iRow As DataRow

        iSQLstmt = "select code," &
                    "        description," _
                    & "        Name" _
                & " From GoldType" &
                " Where Code='" & Trim(Replace(txtCode.Text, "'", "''")) & "' "

        iTable = tmpBase.GetSQLQuery(iSQLstmt, Session("dbName"))
        For Each iRow In iTable.Rows
            txtDescription.Text = iRow("description")
            txtName.Text = iRow("name")
            ' Only the first matching row fills the fields, so a second row with the same code
            ' cannot overwrite them.
            Exit For
        Next
    End Sub
    Public Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        txtDescription.Text = ""
    End Sub

    Public Sub EnableFields(mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        txtDescription.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' The code stays disabled because it is the key in the update's WHERE clause. Its disabled
    ''' state also tells ValidateFields to skip the duplicate check.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click

        EnableFields(True)
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub

    ''' <summary>
    ''' Session("code") picks the statement. When empty, an insert stores isActive '1', now() and
    ''' the user. Otherwise, an update writes name, description and the last-modified columns for
    ''' the same code. Both paths show the same success popup after RunSQL.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() = False Then
            Exit Sub
        End If
        Dim iSQLstmt As String = ""
        Dim tmpBase As New BasePage
        If Session("code") = "" Then
            iSQLstmt = "Insert Into GoldType (" _
                & " code, " _
                & " name, " _
                & " description, " _
                & " isActive, " _
                & " dtAdded, " _
                & " addedByUser " _
                & " ) Values ( " _
                & " '" & Trim(Replace(txtCode.Text, "'", "''")) & "', " _
                & " '" & Trim(Replace(txtName.Text, "'", "''")) & "', " _
                & " '" & Trim(Replace(txtDescription.Text, "'", "''")) & "', " _
                & " '1', " _
                & " now(), " _
                & " '" & Session("usercd") & "'" _
                & " ) "
        Else


            iSQLstmt = "Update GoldType set" _
                & "    name= '" & Trim(Replace(txtName.Text, "'", "''")) & "'," _
                & "    description = '" & Trim(Replace(txtDescription.Text, "'", "''")) & "'," _
                & "    dtlastModified = now()," _
                & "    lastModifiedByUser = '" & Session("usercd") & "' " _
                & "Where code= '" & Trim(Replace(txtCode.Text, "'", "''")) & "'"
        End If
        tmpBase.RunSQL(iSQLstmt, Session("dbName"))
        ShowPopupMessage("Record Successfully Updated!", "Saved!", GoldTypeForm.PopupMessageType.Message)
        EnableFields(False)
        ' Storing the saved code means a later Save on this page takes the update branch, and Edit
        ' and Delete act on this record. ViewData then reloads the stored, trimmed values.
        Session("code") = txtCode.Text
        ViewData()
        btnEdit.Visible = True
        btnSave.Visible = False
        btnDelete.Visible = True
        btnAddNew.Visible = True
    End Sub
    ''' <summary>
    ''' Code, description and name are checked in that order, and only the first blank one is
    ''' reported. A value made of only spaces counts as blank. The duplicate lookup runs only while
    ''' txtCode is enabled, which means new-record mode. It has no isActive filter, so soft-deleted
    ''' codes still count. Example: entering G1 when a row G1 exists gives Rows.Count 1, shows a
    ''' warning and returns False.
    ''' </summary>
    Function ValidateFields() As Boolean
        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code", "No Code", GoldTypeForm.PopupMessageType.Message)
            txtCode.Focus()
            Return False
        End If
        If Trim(txtDescription.Text) = "" Then
            ShowPopupMessage("Please enter a short description", "No Short Description", GoldTypeForm.PopupMessageType.Message)
            txtDescription.Focus()
            Return False
        End If
        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Name", "No Name", GoldTypeForm.PopupMessageType.Message)
            txtName.Focus()
            Return False
        End If
        Dim iTable As New DataTable
        Dim tmpBase As New BasePage
        Dim iSQLstmt As String = ""
        If txtCode.Enabled Then
            iSQLstmt = "select code" _
                & " From GoldType" _
                & " Where code='" & Trim(Replace(txtCode.Text, "'", "''")) & "'"
            iTable = tmpBase.GetSQLQuery(iSQLstmt, Session("dbName"))
            If iTable.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists", GoldTypeForm.PopupMessageType.Warning)
                txtCode.Focus()
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Clearing Session("code") sends the next Save down the insert branch, and it also re-enables
    ''' the code field.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click

        Session("code") = ""
        ClearFields()
        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub
    ''' <summary>
    ''' The OK button is chosen by type, then the heading and text are set. Show() makes the modal
    ''' popup extender open when the page renders.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        If messageType = GoldTypeForm.PopupMessageType.ValidatePopUp Then
            mpeMessagePopup.OkControlID = "btnOk2"
            btnOk.Visible = False
            btnOk2.Visible = True
        Else
            mpeMessagePopup.OkControlID = "btnOk"
            btnOk.Visible = True
            btnOk2.Visible = False
        End If
        lblMessagePopupHeading.Text = messageHeading
        lblMessagePopupText.Text = message
        mpeMessagePopup.Show()
    End Sub

    ''' <summary>
    ''' Delete is soft. It sets isactive to 0 and records the time and user, and the row stays in
    ''' the table. Clearing Session("code") before redirecting keeps the next visit from opening
    ''' this record.
    ''' </summary>
    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click

        Dim iSQLstmt As String = ""
        Dim tmpBase As New BasePage
        iSQLstmt = "Update GoldType set" _
                & "    isactive = 0," _
                & "    dtDeleted = now()," _
                & "    deletedByUser = '" & Session("usercd") & "' " _
                & "Where Code = '" & Replace(Trim(txtCode.Text), "'", "''") & "'"
        Session("code") = ""
        tmpBase.RunSQL(iSQLstmt, Session("dbName"))
        Response.Redirect("GoldTypeListForm.aspx")
    End Sub
End Class
