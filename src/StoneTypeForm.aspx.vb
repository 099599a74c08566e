' Shows, adds, edits and soft-deletes a single StoneType row in a MySQL database. The selected
' row's code is passed in Session "code": an empty or missing value opens the page in add mode,
' and any other value loads that row read-only. Page_Load fills the form only on the first
' request, and the button handlers then move the page between view and edit states by enabling
' fields and showing or hiding buttons. Saves and deletes build SQL text from escaped field values
' and run it through BasePage against the database named in Session "dbName". Results and
' validation failures appear in a modal popup.
Option Explicit On

Imports System
Imports System.Data
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Public Class StoneTypeForm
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
    ''' Init runs before Load on every request, postbacks included, so the login check and the
    ''' master header labels are applied each time.
    ''' </summary>
    Private Sub StoneTypeForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Stone Type Details")
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("StoneTypeListForm.aspx")
    End Sub

    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        ' With no user code in session the request goes to the login page, and Redirect ends the
        ' response, so the header labels below are not filled.
        If Session.Item("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        ' These lookups require the master page to contain each named control; a missing one
        ' leaves myLbl Nothing and the next assignment fails.
        Dim myLbl As New Label
        myLbl = CType(Me.Page.Master.FindControl("lblName"), Label)
        myLbl.Text = Session.Item("usernm")
        myLbl = CType(Me.Page.Master.FindControl("lblBranch"), Label)
        myLbl.Text = Session.Item("brnme")
        myLbl = CType(Me.Page.Master.FindControl("lblDepartment"), Label)
        myLbl.Text = Session.Item("departmentName")
        myLbl = CType(Me.Page.Master.FindControl("lblModule"), Label)
        myLbl.Text = mTitle
        Dim myButton As New LinkButton
        ' An empty title shows the change-password and logout links and hides the main menu link;
        ' any other title, such as this page's, shows only the main menu link.
        If mTitle = "" Then
            myButton = CType(Me.Page.Master.FindControl("MainMenuLink"), LinkButton)
            myButton.Visible = False
            myButton = CType(Me.Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            myButton.Visible = True
            myButton = CType(Me.Page.Master.FindControl("LogoutLink"), LinkButton)
            myButton.Visible = True
        Else
            myButton = CType(Me.Page.Master.FindControl("MainMenuLink"), LinkButton)
            myButton.Visible = True
            myButton = CType(Me.Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            myButton.Visible = False
            myButton = CType(Me.Page.Master.FindControl("LogoutLink"), LinkButton)
            myButton.Visible = False
        End If
    End Sub

    Sub LoadData()
        ' A missing session value compares equal to "" under late binding, so a first visit with
        ' nothing selected also lands in add mode.
        If Session.Item("code") = "" Then
            ClearFields()
            EnableFields(True)
            btnAddNew.Visible = False
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            EnableFields(False)
            txtCode.Text = CStr(Session.Item("code"))
            ' The code is the row key, so it stays locked in view mode and is only editable when
            ' adding.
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
    ''' Looks the row up by the trimmed code in txtCode and copies only the first match; when no row
    ''' matches, the name and description boxes keep whatever they held.
    ''' </summary>
    Sub ViewData()
        Dim [myBase] As New BasePage
        Dim myDataTable As New DataTable
        Dim SQL As String = ""
        SQL = "" _
            & "select code," _
            & "        description," _
            & "        Name " _
            & "From StoneType " _
            & "Where Code='" & SqlText(Trim(txtCode.Text)) & "' "
        myDataTable = [myBase].GetSQLQuery(SQL, CStr(Session.Item("dbName")))
        For Each myDataRow In myDataTable.Rows
            txtDescription.Text = myDataRow("description")
            txtName.Text = myDataRow("name")
            Exit For
        Next myDataRow
    End Sub

    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        txtDescription.Text = ""
    End Sub

    ''' <summary>
    ''' Applies to all three boxes together; callers that must keep the key locked set
    ''' txtCode.Enabled back to False afterwards.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        txtDescription.Enabled = mEnable
    End Sub

    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        ' Keeping the code disabled matters beyond display, because ValidateFields uses
        ' txtCode.Enabled to decide whether to run the duplicate-code check.
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() = False Then
            Exit Sub
        End If
        Dim SQL As String = ""
        Dim [myBase] As New BasePage
        ' The session value, not the button pressed, picks insert versus update: empty means the
        ' row does not exist yet.
        If Session.Item("code") = "" Then
            SQL = "Insert Into StoneType (" _
                & " code, " _
                & " name, " _
                & " description, " _
                & " isActive, " _
                & " dtAdded, " _
                & " addedByUser " _
                & " ) Values (" _
                & "  '" & SqlText(Trim(txtCode.Text)) & "', " _
                & " '" & SqlText(Trim(txtName.Text)) & "', " _
                & " '" & SqlText(Trim(txtDescription.Text)) & "', " _
                & " '1', " _
                & " now(), " _
                & " '" & Session.Item("usercd") & "'" _
                & " ) "
        Else
            ' The update is keyed by code and never changes the code itself.
            SQL = "Update StoneType set " _
                  & "   name= '" & SqlText(Trim(txtName.Text)) & "', " _
                  & "   description = '" & SqlText(Trim(txtDescription.Text)) & "', " _
                  & "   dtlastModified = now(), " _
                  & "   lastModifiedByUser = '" & Session.Item("usercd") & "' " _
                  & "Where code= '" & SqlText(Trim(txtCode.Text)) & "'"
        End If
        [myBase].RunSQL(SQL, CStr(Session.Item("dbName")))
        ' The same success text is shown for both insert and update.
        ShowPopupMessage("Record Successfully Updated!", "Saved!")
        EnableFields(False)
        ' Storing the code makes the next save an update, and ViewData then redisplays the values
        ' as stored.
        Session.Item("code") = txtCode.Text
        ViewData()
        btnEdit.Visible = True
        btnSave.Visible = False
        btnDelete.Visible = True
        btnAddNew.Visible = True
    End Sub

    ''' <summary>
    ''' Checks code, description and name in that order; the first blank field shows a popup, takes
    ''' focus and returns False, so at most one message appears per save.
    ''' </summary>
    Public Function ValidateFields() As Boolean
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

        Dim mydt As New DataTable
        Dim [myBase] As New BasePage
        Dim SQL As String = ""
        ' txtCode is enabled only in add mode, so the existence check runs only for inserts; in
        ' edit mode the row would always match itself. For example, adding "GRN" when a "GRN" row
        ' exists returns one row and the save is refused. The query has no isActive filter, so
        ' soft-deleted codes also count as taken.
        If txtCode.Enabled = True Then
            SQL = "select code " _
                & "From StoneType " _
                & "Where code='" & SqlText(Trim(txtCode.Text)) & "'"
            mydt = [myBase].GetSQLQuery(SQL, CStr(Session.Item("dbName")))
            If mydt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists")
                txtCode.Focus()
                Return False
            End If
        End If

        Return True
    End Function

    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        ' Clearing the session code makes the next save insert a new row rather than update the
        ' one just viewed.
        Session.Item("code") = ""
        ClearFields()
        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' Within this page only ValidatePopUp changes behaviour; the other values all display the same
    ''' way.
    ''' </summary>
    Public Enum PopupMessageType
        [Error] = 0
        Message = 1
        Warning = 2
        Success = 3
        ValidatePopUp = 4
    End Enum

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String,
            Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        ' ValidatePopUp makes btnOk2 the popup's OK control and shows it instead of btnOk, so only
        ' one OK button is visible at a time.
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
        ' The popup opens in the response to the current postback, after the labels above are set.
        mpeMessagePopup.Show()
    End Sub

    ''' <summary>
    ''' Deleting is a soft delete: the row stays in the table with isactive 0 plus the deleting user
    ''' and the time.
    ''' </summary>
    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim SQL As String = ""
        Dim [myBase] As New BasePage
        SQL = "Update StoneType set " _
            & "   isactive = 0, " _
            & "   dtDeleted = now(), " _
            & "   deletedByUser = '" & Session.Item("usercd") & "' " _
            & "Where Code = '" & SqlText(Trim(txtCode.Text)) & "'"
        ' Clearing the code before leaving means a later visit to this page opens in add mode
        ' rather than on the deleted row.
        Session.Item("code") = ""
        [myBase].RunSQL(SQL, CStr(Session.Item("dbName")))
        Response.Redirect("StoneTypeListForm.aspx")
    End Sub

    ''' <summary>
    ''' Turns Nothing into an empty string and otherwise escapes the text with
    ''' MySqlHelper.EscapeString, so the value can sit inside the single-quoted literals the callers
    ''' wrap around it; the quotes themselves are added by the callers.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return MySqlHelper.EscapeString(value)
    End Function
End Class
