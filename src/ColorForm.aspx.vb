' Maintains one row of the Color table through a single page that switches between new, view and
' edit modes. The session key "code" decides the mode: empty means a new record, otherwise
' LoadData puts the code in txtCode and ViewData fills the other fields from the database. Save
' validates the fields, then inserts or updates through BasePage.RunSQL and stores the code back
' in session so later saves update that row. Delete only marks the row inactive and returns to the
' list page. Each text value is passed through SqlText before it is concatenated into SQL.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class ColorForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Init runs before Load, so the login redirect and the master-page labels are handled before
    ''' any data is read.
    ''' </summary>
    Private Sub ColorForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Color Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Only on the first request; on postbacks the textboxes keep their posted values, and
        ' reloading would overwrite the user's edits.
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("ColorListForm.aspx")
    End Sub

    ''' <summary>
    ''' The master page must contain each label and link named below, because FindControl returns
    ''' Nothing for a missing one and the property assignment then throws.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)

        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblLogin As New Label
        lblLogin = Page.Master.FindControl("lblName")
        lblLogin.Text = Session("usernm")
        lblLogin = Page.Master.FindControl("lblBranch")
        lblLogin.Text = Session("brnme")
        lblLogin = Page.Master.FindControl("lblDepartment")
        lblLogin.Text = Session("departmentName")
        lblLogin = Page.Master.FindControl("lblModule")
        lblLogin.Text = mTitle

        Dim lnk As New LinkButton
        ' An empty title shows the password and logout links instead of the main menu link; this
        ' page passes "Color Details", so it takes the Else branch.
        If mTitle = "" Then
            lnk = Page.Master.FindControl("MainMenuLink")
            lnk.Visible = False
            lnk = Page.Master.FindControl("ChangePasswordLink")
            lnk.Visible = True
            lnk = Page.Master.FindControl("LogoutLink")
            lnk.Visible = True
        Else
            lnk = Page.Master.FindControl("MainMenuLink")
            lnk.Visible = True
            lnk = Page.Master.FindControl("ChangePasswordLink")
            lnk.Visible = False
            lnk = Page.Master.FindControl("LogoutLink")
            lnk.Visible = False
        End If

    End Sub

    Sub LoadData()
        ' A missing session value also counts as empty here, because Nothing compares equal to ""
        ' in Visual Basic, so a first visit opens in new-record mode.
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
            ' The code must be in txtCode before ViewData runs, since ViewData queries by that
            ' textbox; it stays disabled because it is the record key.
            txtCode.Text = Session("code")
            txtCode.Enabled = False
            ViewData()
            btnAddNew.Visible = True
            btnDelete.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If
    End Sub

    Sub ViewData()
        Dim Base As New BasePage
        Dim dt As New DataTable
        Dim SQL As String = ""

        SQL = "select code," & _
              "        description," & _
              "        Name " & _
              "From Color " & _
              "Where Code='" & SqlText(Trim(txtCode.Text)) & "' "

        dt = Base.GetSQLQuery(SQL, Session("dbName"))
        ' Only the first row is read; if no row matches, the description and name keep their
        ' current values.
        For Each dr In dt.Rows
            txtDescription.Text = dr("description")
            txtName.Text = dr("name")
            Exit For
        Next

    End Sub

    ''' <summary>
    ''' Nothing becomes "" so the quoted SQL literal stays well-formed; other values are escaped by
    ''' MySqlHelper.EscapeString so they can sit inside single quotes.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return MySqlHelper.EscapeString(value)
    End Function

    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        txtDescription.Text = ""
    End Sub

    Sub EnableFields(ByVal mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        txtDescription.Enabled = mEnable
    End Sub


    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        ' Keeping the code disabled also tells ValidateFields to skip its duplicate-code check.
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        If ValidateFields() Then
            Dim SQL As String = ""
            Dim Base As New BasePage

            ' An empty session code means an insert, which sets isActive to '1' and records the
            ' user and time; otherwise the update is keyed by the code in txtCode.
            If Session("code") = "" Then
                SQL = "Insert Into Color ( " & _
                      "code, " & _
                      " name, " & _
                      " description, " & _
                      " isActive, " & _
                      " dtAdded, " & _
                      " addedByUser " & _
                      " ) Values (  '" & SqlText(Trim(txtCode.Text)) & "', " & _
                      " '" & SqlText(Trim(txtName.Text)) & "', " & _
                      " '" & SqlText(Trim(txtDescription.Text)) & "', " & _
                      " '1', " & _
                      " now(), " & _
                      " '" & SqlText(CStr(Session("usercd"))) & "'" & _
                      " ) "
            Else
                SQL = "Update Color set " & _
                      "   name= '" & SqlText(Trim(txtName.Text)) & "', " & _
                      "   description = '" & SqlText(Trim(txtDescription.Text)) & "', " & _
                      "   dtlastModified = now(), " & _
                      "   lastModifiedByUser = '" & SqlText(CStr(Session("usercd"))) & "' " & _
                      "Where code= '" & SqlText(Trim(txtCode.Text)) & "'"
            End If

            Base.RunSQL(SQL, Session("dbName"))
            ' The same message is shown for both an insert and an update.
            ShowPopupMessage("Record Successfully Updated!", "Saved!")

            EnableFields(False)
            ' For example, after adding code RED the session holds RED, so the next save takes the
            ' update branch, and ViewData re-reads the stored values.
            Session("code") = txtCode.Text
            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnDelete.Visible = True
            btnAddNew.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' The checks run in order (code, description, name, then duplicate code), and the first
    ''' failure shows a popup, focuses its field and returns False.
    ''' </summary>
    Function ValidateFields() As Boolean

        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code", "No Code")
            txtCode.Focus()
            Return False
        End If

        If Trim(txtDescription.Text) = "" Then
            ShowPopupMessage("Please enter a short description", "No Short Description")
            txtDescription.Focus()
            Return False
        End If

        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Name", "No Name")
            txtName.Focus()
            Return False
        End If

        Dim dt As New DataTable
        Dim Base As New BasePage
        Dim SQL As String = ""

        ' txtCode is enabled only in new-record mode, so duplicates are checked only for inserts.
        ' The query does not filter on isActive, so a deleted code still counts as existing.
        If txtCode.Enabled Then
            SQL = "select code " & _
                  "From Color " & _
                  "Where code='" & SqlText(Trim(txtCode.Text)) & "'"
            dt = Base.GetSQLQuery(SQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists")
                txtCode.Focus()
                Return False
            End If
        End If

        Return True
    End Function


    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        ' Clearing the session code makes the next save insert instead of update.
        Session("code") = ""
        ClearFields()
        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    Public Enum PopupMessageType
        [Error] = 0
        Message = 1
        Warning = 2
        Success = 3
        ValidatePopUp = 4
    End Enum

    Private Sub ShowPopupMessage(
        ByVal message As String,
        ByVal messageHeading As String,
        Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)

        ' Every call on this page uses the default Message type, so btnOk is the button shown.
        If messageType = PopupMessageType.ValidatePopUp Then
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


    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim SQL As String = ""
        Dim Base As New BasePage

        ' The row is kept and only marked inactive with the deleting user and time, so its code
        ' still blocks reuse in ValidateFields.
        SQL = "Update Color set " & _
              "   isactive = 0, " & _
              "   dtDeleted = now(), " & _
              "   deletedByUser = '" & SqlText(CStr(Session("usercd"))) & "' " & _
              "Where Code = '" & SqlText(Trim(txtCode.Text)) & "'"
        ' The code is cleared before the redirect so that returning to this page opens in
        ' new-record mode.
        Session("code") = ""
        Base.RunSQL(SQL, Session("dbName"))
        Response.Redirect("ColorListForm.aspx")

    End Sub
End Class
