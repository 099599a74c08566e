Imports VB = Microsoft.VisualBasic
Imports MySql.Data.MySqlClient
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports Newtonsoft.Json


Partial Public Class CustomerContactForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Selects the popup's OK-button setup in ShowPopupMessage: ValidatePopUp uses btnOk2, and
    ''' every other value falls through to btnOk.
    ''' </summary>
    Enum PopupMessageType

        [Error] = 0
        Message = 1
        Warning = 2
        Success = 3
        ValidatePopUp = 4
    End Enum
    ''' <summary>
    ''' Formats a quantity with the session's Q_FormatQty pattern when the text is numeric, so
    ''' "12.5" is formatted through CDbl. Non-numeric text such as "abc" returns an empty string
    ''' instead of throwing.
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim Value As String
        Value = ""
        If (IsNumeric(iValue)) Then
            Value = String.Format(Session("Q_FormatQty"), CDbl(iValue))
            DisplayQty = Value
            Exit Function
        End If
        Return Value
    End Function
    ''' <summary>
    ''' Formats a price with the session's Q_FormatPrice pattern; a Double argument always passes
    ''' IsNumeric, so the empty-string branch is only reached if that check fails.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim Value As String
        Value = ""
        If (IsNumeric(iValue)) Then
            Value = String.Format(Session("Q_FormatPrice"), iValue)
            DisplayPrice = Value
            Exit Function
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Same as DisplayPrice but uses the session's Q_FormatPercent pattern, so how a percentage
    ''' looks is decided by the session, not by this page.
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim Value As String
        Value = ""
        If (IsNumeric(iValue)) Then
            Value = String.Format(Session("Q_FormatPercent"), iValue)
            DisplayPercent = Value
            Exit Function
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Runs at Init, before Page_Load, so a user without a session is sent to login before any data
    ''' is loaded.
    ''' </summary>
    Private Sub CustomerContactForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Customer Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Loads only on the first request; on postbacks the controls keep their own state, so
        ' edits typed by the user are not overwritten before the button handlers run.
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub
   
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("CustomerContactListForm.aspx")
    End Sub


    ''' <summary>
    ''' Response.Redirect ends the response by default, so a user with no usercd never reaches the
    ''' label assignments below. For signed-in users, the master page's header labels are filled
    ''' from session values and the given title.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim tlabel As New Label
        tlabel = DirectCast(Page.Master.FindControl("lblName"), Label)
        tlabel.Text = Session("usernm")
        tlabel = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        tlabel.Text = Session("brnme")
        tlabel = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        tlabel.Text = Session("departmentName")
        tlabel = DirectCast(Page.Master.FindControl("lblModule"), Label)
        tlabel.Text = mTitle

    End Sub

    ''' <summary>
    ''' An empty Session("contactid") means new-record mode, with fields open and only Save and
    ''' Cancel shown. Otherwise the record is shown read-only with Add New, Delete and Edit
    ''' available.
    ''' </summary>
    Sub LoadData()
        If (Session("contactid").ToString = "") Then
            ClearFields()
            EnableFields(True)
            btnAddNew.Visible = False
            btnDelete.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            EnableFields(False)
            ' ViewData looks the record up by txtCode, so the key has to be placed here before
            ' that call.
            txtCode.Text = Session("contactid")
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
    ''' Reads one contact by the id in txtCode and copies it into the text boxes. The ifnull
    ''' wrappers turn NULL columns into empty strings, so DBNull is never assigned to a Text
    ''' property.
    ''' </summary>
    Sub ViewData()
        Dim bp As New BasePage
        Dim mTable As DataTable = New DataTable
        Dim mSQL As String = ""

        mSQL = "select ifnull(contactid,'') contactid,ifnull(name,'') name," &
             "ifnull(firstname,'') firstname, " &
                "              ifnull(lastname,'') lastname,ifnull(middlename,'') middlename, " &
                "                                 ifnull(title,'') title,ifnull(position,'') position,ifnull(tel1,'') tel1," &
                "ifnull(tel2,'') tel2 " &
                "   from customercontact where contactID = '" & SqlEscape(txtCode.Text) & "'"
        mTable = bp.GetSQLQuery(mSQL, Session("dbName"))
        For Each row In mTable.Rows
            txtName.Text = row("name")
            txtLastName.Text = row("lastname")
            txtFirstName.Text = row("firstname")
            txtMiddleName.Text = row("middlename")
            txtTitle.Text = row("title")
            txtPosition.Text = row("position")
            txtTelNo.Text = row("tel1")
            txtTelNo2.Text = row("tel2")
            ' Only the first matching row is used; if no row matches, the fields keep whatever
            ' they already held.
            Exit For
        Next
    End Sub

    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        txtLastName.Text = ""
        txtFirstName.Text = ""
        txtMiddleName.Text = ""
        txtTitle.Text = ""
        txtPosition.Text = ""
        txtTelNo.Text = ""
        txtTelNo2.Text = ""
       
    End Sub

    Sub EnableFields(ByVal mEnable As Boolean)
        txtName.Enabled = mEnable
        txtLastName.Enabled = mEnable
        txtFirstName.Enabled = mEnable
        txtMiddleName.Enabled = mEnable
        txtTitle.Enabled = mEnable
        txtPosition.Enabled = mEnable
        txtTelNo.Enabled = mEnable
        txtTelNo2.Enabled = mEnable
      
    End Sub

   
    ''' <summary>
    ''' Opens the fields for editing but keeps txtCode disabled, because it is the key the update
    ''' statement matches on.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If Not ValidateFields() Then
            Exit Sub
        End If

        Dim mTable As DataTable = New DataTable
        Dim mSQL As String = ""
        Dim bp As New BasePage

        ' The session id picks the statement. When it is empty, an INSERT runs and LAST_INSERT_ID
        ' returns the new contactid. Otherwise an UPDATE runs by txtCode and a SELECT returns the
        ' same id. In both cases the result table holds a contactid column for the loop below.
        If (Session("contactid") = "") Then
            mSQL = "Insert Into customercontact " &
                   "( customercode, " & " code, " &
                    " name, " &
                " lastname, " &
                " firstname, " &
                " middlename, " &
                " title, " &
                " position, " &
                " tel1, " &
                " tel2, " &
                " isactive " &
                " ) " &
                "Values ( " &
                " '" & SqlEscape(Session("code")) & "', " &
                "   (select IFNULL(MAX(contactid),0) + 1 from customercontact c ) , " &
                " '" & Trim(SqlEscape(txtName.Text)) & "', " &
                " '" & Trim(SqlEscape(txtLastName.Text)) & "', " &
                " '" & Trim(SqlEscape(txtFirstName.Text)) & "', " &
                " '" & Trim(SqlEscape(txtMiddleName.Text)) & "', " &
                " '" & Trim(SqlEscape(txtTitle.Text)) & "', " &
                " '" & Trim(SqlEscape(txtPosition.Text)) & "', " &
                " '" & Trim(SqlEscape(txtTelNo.Text)) & "', " &
                " '" & Trim(SqlEscape(txtTelNo2.Text)) & "', " &
                " '1' " &
                ");select LAST_INSERT_ID() contactid;"
        Else
            mSQL = "Update Customercontact set " &
                "   name= '" & Trim(SqlEscape(txtName.Text)) & "', " &
                "   lastname = '" & Trim(SqlEscape(txtLastName.Text)) & "', " &
                "   firstname = '" & Trim(SqlEscape(txtFirstName.Text)) & "', " &
                "   middlename = '" & Trim(SqlEscape(txtMiddleName.Text)) & "', " &
                "   title = '" & Trim(SqlEscape(txtTitle.Text)) & "', " &
                "   position = '" & Trim(SqlEscape(txtPosition.Text)) & "', " &
                "   tel1 = '" & Trim(SqlEscape(txtTelNo.Text)) & "', " &
                "   tel2 = '" & Trim(SqlEscape(txtTelNo2.Text)) & "'" &
                "Where contactid= '" & Trim(SqlEscape(txtCode.Text)) & "';" &
                "select contactid from customercontact where contactid= '" & Trim(SqlEscape(txtCode.Text)) & "';"

        End If
        mTable = bp.GetSQLQuery(mSQL, Session("dbName"))
     
        Try

            ShowPopupMessage("Record Successfully Updated!", "Saved!")
            EnableFields(False)
            ' Storing the returned id in the session switches later saves to the UPDATE branch.
            ' Storing it in txtCode lets ViewData reload exactly what was saved.
            For Each row In mTable.Rows
                txtCode.Text = row("contactid")
                Session("contactid") = row("contactid")
            Next


            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnDelete.Visible = True
            btnAddNew.Visible = True

        Catch ex As Exception
            ' Single quotes are removed from the exception text before it is placed in the popup
            ' label.
            ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Error!")
        End Try

    End Sub

    ''' <summary>
    ''' Only the name is required; for example, "   " fails after Trim. Returning False makes
    ''' btnSave_Click stop before any SQL is built.
    ''' </summary>
    Function ValidateFields() As Boolean

        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter customer name", "No Name")
            txtName.Focus()
            Return False
        End If

        Dim mTable As DataTable = New DataTable
        Dim bp As New BasePage
        Dim mSQL As String = ""

        Return True

    End Function
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click

        ' Clearing the session id is what sends the next Save down the INSERT branch instead of
        ' updating the previous record.
        Session("contactid") = ""
        ClearFields()

        EnableFields(True)
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' Fills the shared modal popup and shows it; messageType defaults to Message, so callers that
    ''' pass nothing get the btnOk layout.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String, Optional messageType As PopupMessageType = PopupMessageType.Message)
        ' Exactly one of the two OK buttons is visible, and it matches the OkControlID the popup
        ' extender listens to.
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

    Private Function SqlEscape(ByVal value As Object) As String
        ' Concatenating with an empty string turns Nothing into an empty string, so session values
        ' that are not set do not throw here.
        Dim mValue As String = value & ""
        ' Backslashes are doubled, then single quotes: O'Brien becomes O''Brien and a\b becomes
        ' a\\b, so values stay inside their quoted SQL literals.
        Return Replace(Replace(mValue, "\", "\\"), "'", "''")
    End Function

    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim mSQL As String = ""
        Dim bp As New BasePage
        ' Deletion only sets isactive to 0, so the row stays in the table; afterwards the user is
        ' returned to the contact list.
        mSQL = "Update CustomerContact set " &
               "   isactive = 0 " &
               "Where contactid = '" & SqlEscape(Session("contactid")) & "'"

        bp.RunSQL(mSQL, Session("dbName"))

        Response.Redirect("CustomerContactListForm.aspx")
    End Sub


End Class
