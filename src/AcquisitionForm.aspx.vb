' Code-behind page that lets a user add, view, edit and soft-delete one Acquisition record, keyed
' by a code kept in Session("code"). Init checks for a logged-in user and fills the master page
' labels. The first load then either opens a blank, editable form or loads the stored record
' read-only. Edit unlocks every field but the code, and Save validates before it inserts or
' updates depending on whether the session code is empty. Delete flags the row inactive and
' returns to the list page, and every user message goes through one modal popup.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class AcquisitionForm
    Inherits System.Web.UI.Page

    Protected WithEvents txtCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAddNew As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnDelete As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnMessagePopupTargetButton As Global.System.Web.UI.WebControls.Button
    Protected WithEvents mpeMessagePopup As Global.AjaxControlToolkit.ModalPopupExtender
    Protected WithEvents pnlMessageBox As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblMessagePopupHeading As Global.System.Web.UI.WebControls.Label
    Protected WithEvents LinkButton1 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents ltrMessagePopupImage As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lblMessagePopupText As Global.System.Web.UI.WebControls.Label
    Protected WithEvents btnOk As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnOk2 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents cbe As Global.AjaxControlToolkit.ConfirmButtonExtender
    Protected WithEvents mpe As Global.AjaxControlToolkit.ModalPopupExtender
    Protected WithEvents pnlPopup As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents btnYes As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnNo As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Only Message is passed in this page; ValidatePopUp is the one value ShowPopupMessage treats
    ''' differently, by swapping which OK link closes the popup.
    ''' </summary>
    Public Enum PopupMessageType
        [Error] = 0
        Message = 1
        Warning = 2
        Success = 3
        ValidatePopUp = 4
    End Enum

    Private Sub AcquisitionForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        'Change the name of the page as you like here
        InitiatePageDisplay("Acquisition Method Details")
    End Sub

    ''' <summary>
    ''' Data is loaded only on the first request, so on postbacks the text boxes keep the user's
    ''' typed values from view state instead of being overwritten from the database.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
        End If

    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        ' Leaves Session("code") as it is, so the list page or a later visit still sees the last
        ' record code.
        Response.Redirect("AcquisitionListForm.aspx")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' With no user code in session the request is sent to the login page before any master
        ' page label is touched.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lblName As New Label
        ' Each label must exist on the master page; if FindControl returns Nothing, setting Text
        ' throws.
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")
        lblName = Page.Master.FindControl("lblBranch")
        lblName.Text = Session("brnme")
        lblName = Page.Master.FindControl("lblDepartment")
        lblName.Text = Session("departmentName")
        lblName = Page.Master.FindControl("lblModule")
        lblName.Text = mTitle
    End Sub

    Sub LoadData()
        ' An empty session code, as set by Add New or Delete, means add mode; any other value is
        ' the code of an existing record to show.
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

            txtCode.Text = Session("code")
            ' The code box stays disabled because it is the key in the WHERE clause of ViewData,
            ' update and delete, and because ValidateFields skips its duplicate check when this
            ' box is disabled.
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
        Dim db As New BasePage
        Dim dt As New DataTable
        Dim mySQL As String = ""
        Dim chk As String = ""

        mySQL = "select code, " & _
                "       description, " & _
                "       Name " & _
                "From Acquisition " & _
                "Where Code='" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "' "

        dt = db.GetSQLQuery(mySQL, Session("dbName"))
        ' Only the first matching row is used; if no row matches, description and name keep
        ' whatever they already held.
        For Each dr In dt.Rows
            txtDescription.Text = dr("description")
            txtName.Text = dr("name")

            Exit For
        Next


    End Sub

    Public Sub ClearFields()
        'Enter fields to clear
        txtCode.Text = ""

        txtName.Text = ""
        txtDescription.Text = ""
    End Sub

    Public Sub EnableFields(ByVal mEnable As Boolean)
        ''Enter fields to enable - fields that dont always need to be kept disabled
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        txtDescription.Enabled = mEnable
    End Sub

    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        ' Re-disables the code after EnableFields(True), so an edit cannot change the key and Save
        ' takes the update path without the duplicate-code check.
        txtCode.Enabled = False

        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub

    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        Dim db As New BasePage
        Dim SQL As String = ""

        If ValidateFields() Then


            ' The session code, not the form, picks insert versus update: a new record has an
            ' empty session code until the save succeeds.
            If Session("code") = "" Then
                SQL = "Insert Into Acquisition (" & _
                      " code, " & _
                      " name, " & _
                      " description, " & _
                      " isActive, " & _
                      " dtAdded, " & _
                      " addedByUser " & _
                      " ) Values ( " & _
                      " '" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "', " & _
                      " '" & MySqlHelper.EscapeString(Trim(txtName.Text)) & "', " & _
                      " '" & MySqlHelper.EscapeString(Trim(txtDescription.Text)) & "', " & _
                      " '1', " & _
                      " now(), " & _
                      " '" & Session("usercd") & "'" & _
                      " ) "


            Else
                SQL = "Update Acquisition set" & _
                    "    name= '" & MySqlHelper.EscapeString(Trim(txtName.Text)) & "'," & _
                    "    description = '" & MySqlHelper.EscapeString(Trim(txtDescription.Text)) & "'," & _
                    "    dtlastModified = now()," & _
                    "    lastModifiedByUser = '" & Session("usercd") & "' " & _
                    "Where code= '" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "'"
            End If

            ' RunSQL runs before the success popup, and nothing in this handler checks its outcome
            ' before the message is shown.
            db.RunSQL(SQL, Session("dbName"))

            ShowPopupMessage(("Record Successfully Updated!"), "Saved!", PopupMessageType.Message)

            EnableFields(False)
            ' Storing the code switches the page into existing-record mode, so a second Save on
            ' the same form runs the update branch instead of inserting again.
            Session("code") = txtCode.Text

            ' Reloads the row, so the fields show the trimmed values as stored.
            ViewData()


            btnEdit.Visible = True
            btnSave.Visible = False
            btnDelete.Visible = True
            btnAddNew.Visible = True
        End If
    End Sub

    Function ValidateFields() As Boolean
        ' The checks run in order (code, description, name), and the first empty field stops
        ' validation with its own message and focus.
        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage(("Please enter a code"), "No Code", PopupMessageType.Message)
            txtCode.Focus()
            Return False
        End If
        If Trim(txtDescription.Text) = "" Then
            ShowPopupMessage(("Please enter a short description"), "No Short Description", PopupMessageType.Message)
            txtDescription.Focus()
            Return False
        End If
        If Trim(txtName.Text) = "" Then
            ShowPopupMessage(("Please enter a Name"), "No Name", PopupMessageType.Message)
            txtName.Focus()
            Return False
        End If

        Dim dt As New DataTable
        Dim db As New BasePage
        Dim mySQL As String = ""

        ' Duplicate checking happens only in add mode, when the code box is enabled; in edit mode
        ' the box is disabled and the code is the row being updated. Because the query has no
        ' isActive filter, a soft-deleted row with the same code still blocks reuse of that code.
        If txtCode.Enabled = True Then
            mySQL = "select code " & _
                    "From Acquisition " & _
                    "Where code='" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "'"

            dt = db.GetSQLQuery(mySQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage(("Code already exists"), "Code exists", PopupMessageType.Message)
                txtCode.Focus()
                Return False
            End If
        End If
        Return True
    End Function

    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAddNew.Click
        ' Clearing the session code makes the next Save insert rather than update the record that
        ' was on screen.
        Session("code") = ""

        ClearFields()

        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True

    End Sub

    'A popup is opened from a button. so a hidden button should be added to open the popup from
    'To enable the button, add a btnMessagePopupTargetButton button and place it hidden on the page somewhere

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        ' ValidatePopUp closes with btnOk2 and every other type with btnOk; the matching link is
        ' made visible so the OkControlID always points at a shown control.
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

        ' The extender is told to show the popup in this response, so the message appears after
        ' the postback completes.
        mpeMessagePopup.Show()
    End Sub

    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim SQL As String = ""
        Dim db As New BasePage

        ' Soft delete: the row stays in the table with isactive 0 and the deletion time and user
        ' recorded.
        SQL = "Update Acquisition set" & _
             "    isactive = 0," & _
             "    dtDeleted = now()," & _
             "    deletedByUser = '" & Session("usercd") & "' " & _
             "Where Code = '" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "'"

        ' The session code is cleared before the redirect so the form opens in add mode on its
        ' next visit.
        Session("code") = ""

        db.RunSQL(SQL, Session("dbName"))
        ' Response.Redirect ends this request, so nothing after the update runs on this page.
        Response.Redirect("AcquisitionListForm.aspx")
    End Sub
End Class
