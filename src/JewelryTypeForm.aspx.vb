' Displays, creates, edits and soft-deletes a single JewelryType record, identified by the code
' stored in Session("code"). On the first request, LoadData chooses between two modes: an empty
' code gives a blank new-record form, and a set code gives a read-only view filled by ViewData.
' Edit unlocks every field except the code. Save validates, then inserts or updates depending on
' Session("code"), stores the code back in the session and reloads the fields. Every SQL statement
' is built by concatenating values escaped through SqlText and run through BasePage against the
' database named in Session("dbName"). Feedback appears in the mpeMessagePopup modal.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Data
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports AjaxControlToolkit


Public Class JewelryTypeForm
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
    ''' In ShowPopupMessage only ValidatePopUp behaves differently; every other value uses the btnOk
    ''' path.
    ''' </summary>
    Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum

    ''' <summary>
    ''' Init runs before Load, so the login check and the master page labels are handled before
    ''' LoadData reads the session.
    ''' </summary>
    Private Sub JewelryTypeForm_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        InitiatePageDisplay("Jewelry Type Details")

    End Sub

    ''' <summary>
    ''' Fields and button states are set only on the first request; on postbacks, view state keeps
    ''' whatever the click handlers last set.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub


    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("JewelryTypeListForm.aspx")
    End Sub

    ''' <summary>
    ''' With the default Response.Redirect overload the response ends, so a user without a session
    ''' never reaches the label code below. The master page must contain every control looked up
    ''' here.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label()

        lbl = CType(Me.Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")

        lbl = CType(Me.Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")

        lbl = CType(Me.Page.Master.FindControl("lblDepartment"), Label)
        lbl.Text = Session("departmentName")

        lbl = CType(Me.Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle

        Dim lnk As New LinkButton

        ' An empty title shows change-password and logout and hides the main menu link; any other
        ' title, such as this page's, does the reverse.
        If mTitle = "" Then
            lnk = CType(Me.Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnk.Visible = False
            lnk = CType(Me.Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnk.Visible = True
            lnk = CType(Me.Page.Master.FindControl("LogoutLink"), LinkButton)
            lnk.Visible = True
        Else
            lnk = CType(Me.Page.Master.FindControl("MainMenuLink"), LinkButton)
            lnk.Visible = True
            lnk = CType(Me.Page.Master.FindControl("ChangePasswordLink"), LinkButton)
            lnk.Visible = False
            lnk = CType(Me.Page.Master.FindControl("LogoutLink"), LinkButton)
            lnk.Visible = False
        End If

    End Sub


    ''' <summary>
    ''' Session("code") is an Object, and VB treats Nothing as equal to "", so a missing key also
    ''' opens the form in new-record mode.
    ''' </summary>
    Sub LoadData()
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

            ' txtCode must be filled before ViewData, because ViewData queries by this text box
            ' rather than by the session value.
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

    ''' <summary>
    ''' Fills name and description from the row whose code matches txtCode. If no row matches, both
    ''' fields keep their current text.
    ''' </summary>
    Sub ViewData()
        Dim dba As New BasePage
        Dim dt As New DataTable
        Dim sSQLcmd As String = ""

        sSQLcmd = "select code, " & _
                    "       description, " & _
                    "       Name From JewelryType Where Code='" & SqlText(Trim(txtCode.Text)) & "' "

        dt = dba.GetSQLQuery(sSQLcmd, Session("dbName"))

        ' Only the first row is used; Exit For stops after one row even if several share the code.
        For Each dr In dt.Rows
            txtDescription.Text = dr("description")
            txtName.Text = dr("name")
            Exit For
        Next
    End Sub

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

    ''' <summary>
    ''' The code stays disabled so that it remains the key of the UPDATE and ValidateFields skips
    ''' the duplicate-code check.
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
    ''' The whole save is skipped when ValidateFields returns False, because that function has
    ''' already shown the reason in the popup.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        If ValidateFields() Then

            Dim sSQLcmd As String = ""
            Dim dba As New BasePage

            ' An empty session code means a new record, which is inserted with isActive '1', the
            ' server time and the current user. Otherwise name and description are updated for the
            ' matching code.
            If Session("code") = "" Then
                sSQLcmd = "Insert Into JewelryType (" & _
                          " code, " & _
                          " name, " & _
                          " description, " & _
                          " isActive, " & _
                          " dtAdded, " & _
                          " addedByUser " & _
                          " ) Values ( " & _
                          " '" & SqlText(Trim(txtCode.Text)) & "', " & _
                          " '" & SqlText(Trim(txtName.Text)) & "', " & _
                          " '" & SqlText(Trim(txtDescription.Text)) & "', " & _
                          " '1', " & _
                          " now(), " & _
                          " '" & SqlText(Convert.ToString(Session("usercd"))) & "'" & _
                          " ) "
            Else
                sSQLcmd = "Update JewelryType set " & _
                "   name= '" & SqlText(Trim(txtName.Text)) & "', " & _
                "   description = '" & SqlText(Trim(txtDescription.Text)) & "', " & _
                "   dtlastModified = now(), " & _
                "   lastModifiedByUser = '" & SqlText(Convert.ToString(Session("usercd"))) & "' " & _
                "Where code= '" & SqlText(Trim(txtCode.Text)) & "'"
            End If

            dba.RunSQL(sSQLcmd, Session("dbName"))

            ' The same success text is shown for both inserts and updates.
            ShowPopupMessage("Record Successfully Updated!", "Saved!")


            EnableFields(False)
            ' After an insert, storing the code sends any later Save on this page down the UPDATE
            ' branch.
            Session("code") = txtCode.Text
            ViewData()

            btnEdit.Visible = True
            btnSave.Visible = False
            btnDelete.Visible = True
            btnAddNew.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Checks code, then description, then name. The first blank field shows a popup, takes focus
    ''' and returns False, and later checks are skipped.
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
        Dim dba As New BasePage
        Dim sSQLcmd As String = ""
        ' The code box is enabled only in new-record mode, so the duplicate lookup runs only for
        ' inserts. The lookup does not filter on isActive, so a soft-deleted code also counts as
        ' existing.
        If txtCode.Enabled Then
            sSQLcmd = "select code From JewelryType Where code='" & SqlText(Trim(txtCode.Text)) & "'"

            dt = dba.GetSQLQuery(sSQLcmd, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists", "Code exists")
                txtCode.Focus()
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Clearing Session("code") makes the next Save insert rather than update.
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
    ''' Chooses which OK link closes the modal: ValidatePopUp uses btnOk2, and every other type uses
    ''' btnOk. It then sets the texts and shows the popup on the current response.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)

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


    ''' <summary>
    ''' Soft delete: the row stays in the table with isactive set to 0, and the time and user of the
    ''' deletion are recorded.
    ''' </summary>
    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim sSQLcmd As String = ""
        Dim dba As New BasePage
        sSQLcmd = "Update JewelryType set " & _
                    "   isactive = 0, " & _
                    "   dtDeleted = now(), " & _
                    "   deletedByUser = '" & SqlText(Convert.ToString(Session("usercd"))) & "' " & _
                    "Where Code = '" & SqlText(Trim(txtCode.Text)) & "'"

        ' Clearing the code means this form opens in new-record mode the next time it is reached
        ' without a code being set.
        Session("code") = ""

        dba.RunSQL(sSQLcmd, Session("dbName"))

        Response.Redirect("JewelryTypeListForm.aspx")

    End Sub

    ''' <summary>
    ''' Turns Nothing into an empty string. Other values go through MySqlHelper.EscapeString, which
    ''' escapes quote and backslash characters so the value can sit inside the single-quoted
    ''' literals built above.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return MySqlHelper.EscapeString(value)
    End Function

End Class
