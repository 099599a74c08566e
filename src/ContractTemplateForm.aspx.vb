' Edits one row of the MySQL contracttemplate table through an ASP.NET Web Forms page, keyed by
' the template name held in Session("TmpltName"). On first load the page checks for a signed-in
' user and fills the master-page labels, then either shows an empty editable form (blank session
' name) or reads the row with ViewData and shows it read-only. Add and Edit make the form
' editable; Save validates, builds an INSERT or UPDATE chosen by the same session key, runs it
' through BasePage, and writes the saved name back to the session so later saves target that row.
' Each day's checkbox controls whether that day's time boxes can be edited and whether the times
' are stored or set to NULL.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class ContractTemplateForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs at Init, before Load, so the login redirect happens before any data is read and the
    ''' header labels are filled on every request, postbacks included.
    ''' </summary>
    Private Sub ContractTemplateForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Contract Template")
    End Sub

    ''' <summary>
    ''' Fields are filled only on the first request; on postbacks the controls keep their values and
    ''' enabled state through view state, so user edits are not overwritten before the button
    ''' handlers run.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    ''' <summary>
    ''' Fills the shared header on the master page from session values and sets the module caption
    ''' to mTitle; the labels are found by ID, so the master page must have controls named lblName,
    ''' lblBranch, lblDepartment and lblModule.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Response.Redirect with one argument ends the current response, so without a user code in
        ' the session none of the label code below runs.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim Label As New Label
        Label = DirectCast(Page.Master.FindControl("lblName"), Label)
        Label.Text = Session("usernm")
        Label = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        Label.Text = Session("brnme")
        Label = DirectCast(Page.Master.FindControl("lblDepartment"), Label)
        Label.Text = Session("departmentName")
        Label = DirectCast(Page.Master.FindControl("lblModule"), Label)
        Label.Text = mTitle
    End Sub

    ''' <summary>
    ''' Picks the page mode from Session("TmpltName"): an empty name means a new template with an
    ''' editable blank form and Save shown, and any other name means view mode with the stored row
    ''' loaded read-only and Add and Edit shown.
    ''' </summary>
    Public Sub LoadData()
        ' In Visual Basic a missing session entry (Nothing) compares equal to "", so a first visit
        ' with no session name also opens a blank new form.
        If Session("TmpltName") = "" Then
            ClearFields()
            EnableFields(True)
            btnAdd.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            ' Fields are disabled before ViewData fills the checkboxes, so the day time boxes keep
            ' whatever enabled state they already had; EnableFields only changes the time boxes of
            ' days that are checked when it is called.
            EnableFields(False)
            ViewData()
            btnAdd.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Reads the template named in the session and copies its columns into the form controls; it is
    ''' called only in view mode, and the matching save code in btnSave_Click writes the same
    ''' columns back.
    ''' </summary>
    Public Sub ViewData()
        Dim vb As New BasePage
        Dim dt As New DataTable
        Dim sSQL As String = ""
        ' Description and Remark go through IFNULL so they arrive as empty strings and can go
        ' straight into text boxes; the Sunday start column really is named SunStrart here and in
        ' both save statements.
        sSQL = "SELECT TmpltName, " & _
            "       Renewal, " & _
            "       RemindVal, " & _
            "       RemindUnit, " & _
            "       Duration, " & _
            "       ResponsVal, " & _
            "       ResponsUnt, " & _
            "       IFNULL(Description, '') AS Description, " & _
            "       CntrctType, " & _
            "       MonEnabled, " & _
            "       TueEnabled, " & _
            "       WedEnabled, " & _
            "       ThuEnabled, " & _
            "       FriEnabled, " & _
            "       SatEnabled, " & _
            "       SunEnabled, " & _
            "       MonStart, " & _
            "       MonEnd, " & _
            "       TueStart, " & _
            "       TueEnd, " & _
            "       WedStart, " & _
            "       WedEnd, " & _
            "       ThuStart, " & _
            "       ThuEnd, " & _
            "       FriStart, " & _
            "       FriEnd, " & _
            "       SatStart, " & _
            "       SatEnd, " & _
            "       SunStrart, " & _
            "       SunEnd, " & _
            "       InclParts, " & _
            "       InclWork, " & _
            "       InclTravel, " & _
            "       IFNULL(Remark, '') AS Remark, " & _
            "       InclHldays " & _
            "FROM contracttemplate " & _
            "WHERE TmpltName = '" & SqlEscape(Session("TmpltName")) & "' "

        ' GetSQLQuery runs the text against the database named in Session("dbName") and returns a
        ' DataTable; if no row matches, the loop body never runs and the controls keep their
        ' current values.
        dt = vb.GetSQLQuery(sSQL, Session("dbName"))
        For Each DR In dt.Rows
            ' A NULL time column turns into "" through ToString, so a day stored with both times
            ' NULL (as the save code writes for unchecked days) shows empty boxes.
            If (DR("MonStart").ToString = "" And DR("MonEnd").ToString = "") Then
                txtMondayStart.Text = ""
                txtMondayEnd.Text = ""
            Else
                ' A TIME column comes back as a TimeSpan, and TimeSpan.ToString prints hours,
                ' minutes and seconds, so a stored 8:30 shows as "08:30:00"; the update branch of
                ' btnSave_Click sends this text back unchanged.
                Dim ts As TimeSpan = DR("MonStart")
                Dim te As TimeSpan = DR("MonEnd")
                txtMondayStart.Text = ts.ToString()
                txtMondayEnd.Text = te.ToString()
            End If
            If (DR("TueStart").ToString = "" And DR("TueEnd").ToString = "") Then
                txtTuesdayStart.Text = ""
                txtTuesdayEnd.Text = ""
            Else
                Dim ts As TimeSpan = DR("TueStart")
                Dim te As TimeSpan = DR("TueEnd")
                txtTuesdayStart.Text = ts.ToString()
                txtTuesdayEnd.Text = te.ToString()
            End If
            If (DR("WedStart").ToString = "" And DR("WedEnd").ToString = "") Then
                txtWednesdayStart.Text = ""
                txtWednesdayend.Text = ""
            Else
                Dim ts As TimeSpan = DR("WedStart")
                Dim te As TimeSpan = DR("WedEnd")
                txtWednesdayStart.Text = ts.ToString()
                txtWednesdayend.Text = te.ToString()
            End If
            If (DR("ThuStart").ToString = "" And DR("ThuEnd").ToString = "") Then
                txtThursdayStart.Text = ""
                txtThursdayEnd.Text = ""
            Else
                Dim ts As TimeSpan = DR("ThuStart")
                Dim te As TimeSpan = DR("ThuEnd")
                txtThursdayStart.Text = ts.ToString()
                txtThursdayEnd.Text = te.ToString()
            End If
            If (DR("FriStart").ToString = "" And DR("FriEnd").ToString = "") Then
                txtFridayStart.Text = ""
                txtFridayEnd.Text = ""
            Else
                Dim ts As TimeSpan = DR("FriStart")
                Dim te As TimeSpan = DR("FriEnd")
                txtFridayStart.Text = ts.ToString()
                txtFridayEnd.Text = te.ToString()
            End If
            If (DR("SatStart").ToString = "" And DR("SatEnd").ToString = "") Then
                txtSaturdayStart.Text = ""
                txtSaturdayEnd.Text = ""
            Else
                Dim ts As TimeSpan = DR("SatStart")
                Dim te As TimeSpan = DR("SatEnd")
                txtSaturdayStart.Text = ts.ToString()
                txtSaturdayEnd.Text = te.ToString()
            End If
            If (DR("SunStrart").ToString = "" And DR("SunEnd").ToString = "") Then
                txtSundayStart.Text = ""
                txtSundayEnd.Text = ""
            Else
                Dim ts As TimeSpan = DR("SunStrart")
                Dim te As TimeSpan = DR("SunEnd")
                txtSundayStart.Text = ts.ToString()
                txtSundayEnd.Text = te.ToString()
            End If
            ' Flag columns hold "Y" or "N", and only "Y" checks a box, so any other stored value
            ' shows as unchecked.
            txtName.Text = DR("TmpltName")
            chkRenewal.Checked = IIf(DR("Renewal") = "Y", True, False)
            ' Setting SelectedValue needs the stored value to match a list item value in the
            ' drop-down; ASP.NET throws an ArgumentOutOfRangeException when no item matches.
            cboContractType.SelectedValue = DR("CntrctType")
            ' ResponsUnt fills the response-time list and ResponsVal the resolution-time list;
            ' btnSave_Click writes the same pairs, so a load followed by a save returns each value
            ' to its own column.
            cboResponseTime.SelectedValue = DR("ResponsUnt")
            ' Only ResponsVal is checked for NULL; when it is NULL the resolution list keeps its
            ' current selection.
            If Not IsDBNull(DR("ResponsVal")) Then cboResolutionTime.SelectedValue = DR("ResponsVal")
            txtDescription.Text = DR("Description")
            chkMonday.Checked = IIf(DR("MonEnabled") = "Y", True, False)
            chkTuesday.Checked = IIf(DR("TueEnabled") = "Y", True, False)
            chkWednesday.Checked = IIf(DR("WedEnabled") = "Y", True, False)
            chkThursday.Checked = IIf(DR("ThuEnabled") = "Y", True, False)
            chkFriday.Checked = IIf(DR("FriEnabled") = "Y", True, False)
            chkSaturday.Checked = IIf(DR("SatEnabled") = "Y", True, False)
            chkSunday.Checked = IIf(DR("SunEnabled") = "Y", True, False)
            txtRemarks.Text = DR("Remark")
            txtDuration.Text = DR("Duration")
            txtReminder.Text = DR("RemindVal")
            cboReminder.SelectedValue = DR("RemindUnit")
            chkParts.Checked = IIf(DR("InclParts") = "Y", True, False)
            chkLabor.Checked = IIf(DR("InclWork") = "Y", True, False)
            chkTravel.Checked = IIf(DR("InclTravel") = "Y", True, False)
            chkHoliday.Checked = IIf(DR("InclHldays") = "Y", True, False)
            ' Only the first returned row is used, even if several rows share the same template
            ' name.
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets every input to its blank state, with each drop-down set to its first item, so a new
    ''' template starts from the same defaults whether it came from LoadData or the Add button.
    ''' </summary>
    Public Sub ClearFields()
        txtName.Text = ""
        txtDescription.Text = ""
        cboContractType.SelectedIndex = 0
        cboResponseTime.SelectedIndex = 0
        cboResolutionTime.SelectedIndex = 0
        chkMonday.Checked = False
        chkTuesday.Checked = False
        chkWednesday.Checked = False
        chkThursday.Checked = False
        chkFriday.Checked = False
        chkSaturday.Checked = False
        chkSunday.Checked = False
        txtMondayStart.Text = ""
        txtTuesdayStart.Text = ""
        txtWednesdayStart.Text = ""
        txtThursdayStart.Text = ""
        txtFridayStart.Text = ""
        txtSaturdayStart.Text = ""
        txtSundayStart.Text = ""
        txtMondayEnd.Text = ""
        txtTuesdayEnd.Text = ""
        txtWednesdayend.Text = ""
        txtThursdayEnd.Text = ""
        txtFridayEnd.Text = ""
        txtSaturdayEnd.Text = ""
        txtSundayEnd.Text = ""
        ' chkExpired is reset here and enabled in EnableFields but never read from or written to
        ' the database; it only matters to ValidateFields, where ticking it makes Duration
        ' optional.
        chkExpired.Checked = False
        txtDuration.Text = ""
        chkRenewal.Checked = False
        txtReminder.Text = ""
        cboReminder.SelectedIndex = 0
        chkParts.Checked = False
        chkLabor.Checked = False
        chkTravel.Checked = False
        chkHoliday.Checked = False
        txtRemarks.Text = ""
    End Sub

    ''' <summary>
    ''' Turns editing on or off for the whole form in one call. The day time boxes follow the flag
    ''' only when their day is checked; boxes of unchecked days keep their current enabled state,
    ''' and the CheckedChanged handlers at the end of the class switch them as the checkboxes
    ''' change.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtName.Enabled = mEnable
        txtDescription.Enabled = mEnable
        cboContractType.Enabled = mEnable
        cboResponseTime.Enabled = mEnable
        cboResolutionTime.Enabled = mEnable
        chkMonday.Enabled = mEnable
        chkTuesday.Enabled = mEnable
        chkWednesday.Enabled = mEnable
        chkThursday.Enabled = mEnable
        chkFriday.Enabled = mEnable
        chkSaturday.Enabled = mEnable
        chkSunday.Enabled = mEnable
        chkExpired.Enabled = mEnable
        txtDuration.Enabled = mEnable
        chkRenewal.Enabled = mEnable
        txtReminder.Enabled = mEnable
        cboReminder.Enabled = mEnable
        chkParts.Enabled = mEnable
        chkLabor.Enabled = mEnable
        chkTravel.Enabled = mEnable
        chkHoliday.Enabled = mEnable
        txtRemarks.Enabled = mEnable
        ' Example: with Monday checked and Tuesday unchecked, EnableFields(True) enables both
        ' Monday boxes and leaves both Tuesday boxes as they were.
        If chkMonday.Checked = True Then
            txtMondayStart.Enabled = mEnable
            txtMondayEnd.Enabled = mEnable
        End If

        If chkTuesday.Checked = True Then
            txtTuesdayStart.Enabled = mEnable
            txtTuesdayEnd.Enabled = mEnable
        End If
        If chkWednesday.Checked = True Then
            txtWednesdayStart.Enabled = mEnable
            txtWednesdayend.Enabled = mEnable

        End If
        If chkThursday.Checked = True Then
            txtThursdayStart.Enabled = mEnable
            txtThursdayEnd.Enabled = mEnable
        End If
        If chkFriday.Checked = True Then
            txtFridayStart.Enabled = mEnable
            txtFridayEnd.Enabled = mEnable
        End If

        If chkSaturday.Checked = True Then

            txtSaturdayStart.Enabled = mEnable
            txtSaturdayEnd.Enabled = mEnable

        End If
        If chkSunday.Checked = True Then

            txtSundayStart.Enabled = mEnable
            txtSundayEnd.Enabled = mEnable
        End If

    End Sub


    ''' <summary>
    ''' Makes the loaded template editable while keeping the session name, so the next Save runs an
    ''' UPDATE on that row; Cancel stays visible so the user can leave without saving.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAdd.Visible = False
    End Sub

    ''' <summary>
    ''' Checks the required inputs in a fixed order and stops at the first gap, showing a single
    ''' popup for it and returning False; Save does nothing unless this returns True. Text is
    ''' trimmed first, so input made only of spaces counts as empty.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter Warranty Name.", "No Warranty Name")
            Return False
        End If
        If Trim(txtDescription.Text) = "" Then
            ShowPopupMessage("Please enter Description.", "No Description")
            Return False
        End If
        ' A day's start and end times are required only when that day's checkbox is ticked; the
        ' text is checked only for being non-empty, not parsed as a time.
        If Trim(txtMondayStart.Text) = "" And chkMonday.Checked = True Then
            ShowPopupMessage("Please enter Start time for Monday.", "No Monday Start Time")
            Return False
        End If
        If Trim(txtMondayEnd.Text) = "" And chkMonday.Checked = True Then
            ShowPopupMessage("Please enter End time for Monday.", "No Monday End Time")
            Return False
        End If
        If Trim(txtTuesdayStart.Text) = "" And chkTuesday.Checked = True Then
            ShowPopupMessage("Please enter Start time for Tuesday.", "No Tuesday Start Time")
            Return False
        End If
        If Trim(txtTuesdayEnd.Text) = "" And chkTuesday.Checked = True Then
            ShowPopupMessage("Please enter End time for Tuesday.", "No Tuesday End Time")
            Return False
        End If
        If Trim(txtWednesdayStart.Text) = "" And chkWednesday.Checked = True Then
            ShowPopupMessage("Please enter Start time for Wednesday.", "No Wednesday Start Time")
            Return False
        End If
        If Trim(txtWednesdayend.Text) = "" And chkWednesday.Checked = True Then
            ShowPopupMessage("Please enter End time for Wednesday.", "No Wednesday End Time")
            Return False
        End If
        If Trim(txtThursdayStart.Text) = "" And chkThursday.Checked = True Then
            ShowPopupMessage("Please enter Start time for Thursday.", "No Thursday Start Time")
            Return False
        End If
        If Trim(txtThursdayEnd.Text) = "" And chkThursday.Checked = True Then
            ShowPopupMessage("Please enter End time for Thursday.", "No Thursday End Time")
            Return False
        End If
        If Trim(txtFridayStart.Text) = "" And chkFriday.Checked = True Then
            ShowPopupMessage("Please enter Start time for Friday.", "No Friday Start Time")
            Return False
        End If
        If Trim(txtFridayEnd.Text) = "" And chkFriday.Checked = True Then
            ShowPopupMessage("Please enter End time for Friday.", "No Friday End Time")
            Return False
        End If
        If Trim(txtSaturdayStart.Text) = "" And chkSaturday.Checked = True Then
            ShowPopupMessage("Please enter Start time for Saturday.", "No Saturday Start Time")
            Return False
        End If
        If Trim(txtSaturdayEnd.Text) = "" And chkSaturday.Checked = True Then
            ShowPopupMessage("Please enter End time for Saturday.", "No Saturday End Time")
            Return False
        End If
        If Trim(txtSundayStart.Text) = "" And chkSunday.Checked = True Then
            ShowPopupMessage("Please enter Start time for Sunday.", "No Sunday Start Time")
            Return False
        End If
        If Trim(txtSundayEnd.Text) = "" And chkSunday.Checked = True Then
            ShowPopupMessage("Please enter End time for Sunday.", "No Sunday End Time")
            Return False
        End If
        ' Duration may be left empty only when chkExpired is ticked.
        If (chkExpired.Checked = False And Trim(txtDuration.Text) = "") Then
            ShowPopupMessage("Please enter Duration.", "No Duration")
            Return False
        End If
        ' The reminder value is always required; the reminder unit comes from a drop-down and is
        ' not checked.
        If Trim(txtReminder.Text) = "" Then
            ShowPopupMessage("Please enter Reminder Value.", "No Reminder Value")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns to the template list without saving; edits on this page are lost.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("ContractTemplateList.aspx")
    End Sub

    ''' <summary>
    ''' Saves the form as a new row or as an update to the row named in the session, then switches
    ''' the page back to read-only view mode showing the saved values.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() = False Then
            Exit Sub
        End If
        Dim sSQL As String = ""
        Dim vb As New BasePage

        ' The same session key used by LoadData picks the statement: empty means a new template
        ' (INSERT), and a name means the row with that name is updated.
        If Session("TmpltName") = "" Then
            ' Text boxes hold hours and minutes for a new template, so ":00" adds the seconds;
            ' "08:30" becomes "08:30:00". An empty box for an unchecked day becomes ":00", but the
            ' CASE below stores NULL for that day anyway.
            Dim MSDT As String = txtMondayStart.Text & ":00"
            Dim MEDT As String = txtMondayEnd.Text & ":00"
            Dim TSDT As String = txtTuesdayStart.Text & ":00"
            Dim TEDT As String = txtTuesdayEnd.Text & ":00"
            Dim WSDT As String = txtWednesdayStart.Text & ":00"
            Dim WEDT As String = txtWednesdayend.Text & ":00"
            Dim THSDT As String = txtThursdayStart.Text & ":00"
            Dim THEDT As String = txtThursdayEnd.Text & ":00"
            Dim FSDT As String = txtFridayStart.Text & ":00"
            Dim FEDT As String = txtFridayEnd.Text & ":00"
            Dim ST As String = txtSaturdayStart.Text & ":00"
            Dim ET As String = txtSaturdayEnd.Text & ":00"
            Dim SNSDT As String = txtSundayStart.Text & ":00"
            Dim SNEDT As String = txtSundayEnd.Text & ":00"
            ' Every value, numbers included, is sent as a quoted string after SqlEscape, and each
            ' CASE reads a day flag set earlier in the same VALUES list, which MySQL allows, so
            ' unchecked days get NULL times. isActive is set to '1', and dtAdded and addedByUser
            ' record the creation time and user.
            sSQL = "INSERT INTO contracttemplate (TmpltName, " & _
                   "                                  Renewal, " & _
                   "                                  RemindVal, " & _
                   "                                  RemindUnit, " & _
                   "                                  Duration, " & _
                   "                                  responsUnt, " & _
                   "                                  ResponsVal, " & _
                   "                                  CntrctType, " & _
                   "                                  MonEnabled, " & _
                   "                                  TueEnabled, " & _
                   "                                  WedEnabled, " & _
                   "                                  ThuEnabled, " & _
                   "                                  FriEnabled, " & _
                   "                                  SatEnabled, " & _
                   "                                  SunEnabled, " & _
                   "                                  MonStart, " & _
                   "                                  MonEnd, " & _
                   "                                  TueStart, " & _
                   "                                  TueEnd, " & _
                   "                                  WedStart, " & _
                   "                                  WedEnd, " & _
                   "                                  ThuStart, " & _
                   "                                  ThuEnd, " & _
                   "                                  FriStart, " & _
                   "                                  FriEnd, " & _
                   "                                  SatStart, " & _
                   "                                  SatEnd, " & _
                   "                                  SunStrart, " & _
                   "                                  SunEnd, " & _
                   "                                  InclParts, " & _
                   "                                  InclWork, " & _
                   "                                  InclTravel, " & _
                   "                                  InclHldays, " & _
                   "                                  isActive, " & _
                   "                                  dtAdded, " & _
                   "                                  addedByUser, " & _
                   "                                  Description, " & _
                   "                                  Remark) " & _
                   "VALUES('" & SqlEscape(Trim(txtName.Text)) & "', " & _
                   "                                                 '" & IIf(chkRenewal.Checked, "Y", "N") & "', " & _
                   "                                                 '" & SqlEscape(Trim(txtReminder.Text)) & "', " & _
                   "                                                 '" & SqlEscape(Trim(cboReminder.Text)) & "', " & _
                   "                                                 '" & SqlEscape(Trim(txtDuration.Text)) & "', " & _
                   "                                                 '" & SqlEscape(Trim(cboResponseTime.Text)) & "', " & _
                   "                                                 '" & SqlEscape(Trim(cboResolutionTime.Text)) & "', " & _
                   "                                                 '" & SqlEscape(Trim(cboContractType.Text)) & "', " & _
                   "                                                 '" & IIf(chkMonday.Checked, "Y", "N") & "', " & _
                   "                                                 '" & IIf(chkTuesday.Checked, "Y", "N") & "', " & _
                   "                                                 '" & IIf(chkWednesday.Checked, "Y", "N") & "', " & _
                   "                                                 '" & IIf(chkThursday.Checked, "Y", "N") & "', " & _
                   "                                                 '" & IIf(chkFriday.Checked, "Y", "N") & "', " & _
                   "                                                 '" & IIf(chkSaturday.Checked, "Y", "N") & "', " & _
                   "                                                 '" & IIf(chkSunday.Checked, "Y", "N") & "', " & _
                   "                                                 CASE WHEN MonEnabled = 'Y' THEN '" & SqlEscape(MSDT) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN MonEnabled = 'Y' THEN '" & SqlEscape(MEDT) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN TueEnabled = 'Y' THEN '" & SqlEscape(TSDT) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN TueEnabled = 'Y' THEN '" & SqlEscape(TEDT) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN WedEnabled = 'Y' THEN '" & SqlEscape(WSDT) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN WedEnabled = 'Y' THEN '" & SqlEscape(WEDT) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN ThuEnabled = 'Y' THEN '" & SqlEscape(THSDT) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN ThuEnabled = 'Y' THEN '" & SqlEscape(THEDT) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN FriEnabled = 'Y' THEN '" & SqlEscape(FSDT) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN FriEnabled = 'Y' THEN '" & SqlEscape(FEDT) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN SatEnabled = 'Y' THEN '" & SqlEscape(ST) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN SatEnabled = 'Y' THEN '" & SqlEscape(ET) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN SunEnabled = 'Y' THEN '" & SqlEscape(SNSDT) & "' ELSE NULL END, " & _
                   "                                                 CASE WHEN SunEnabled = 'Y' THEN '" & SqlEscape(SNEDT) & "' ELSE NULL END, " & _
                   "                                                 '" & IIf(chkParts.Checked, "Y", "N") & "', " & _
                   "                                                 '" & IIf(chkLabor.Checked, "Y", "N") & "', " & _
                   "                                                 '" & IIf(chkTravel.Checked, "Y", "N") & "', " & _
                   "                                                 '" & IIf(chkHoliday.Checked, "Y", "N") & "', " & _
                   "                                                 '1', " & _
                   "                                                 NOW(), " & _
                   "                                                 '" & SqlEscape(Session("usercd")) & "', " & _
                   "                                                 '" & SqlEscape(Trim(txtDescription.Text)) & "', " & _
                   "                                                 '" & SqlEscape(Trim(txtRemarks.Text)) & "')"
        Else
            ' Times for an existing template are sent as typed, without adding seconds; after
            ' ViewData the boxes already hold full "hh:mm:ss" values such as "08:30:00".
            Dim MSDT As String = txtMondayStart.Text
            Dim MEDT As String = txtMondayEnd.Text
            Dim TSDT As String = txtTuesdayStart.Text
            Dim TEDT As String = txtTuesdayEnd.Text
            Dim WSDT As String = txtWednesdayStart.Text
            Dim WEDT As String = txtWednesdayend.Text
            Dim THSDT As String = txtThursdayStart.Text
            Dim THEDT As String = txtThursdayEnd.Text
            Dim FSDT As String = txtFridayStart.Text
            Dim FEDT As String = txtFridayEnd.Text
            Dim ST As String = txtSaturdayStart.Text
            Dim ET As String = txtSaturdayEnd.Text
            Dim SNSDT As String = txtSundayStart.Text
            Dim SNEDT As String = txtSundayEnd.Text
            ' MySQL applies single-table UPDATE assignments left to right, so each CASE sees the
            ' day flag assigned just above it, and unticking a day clears both of its times to
            ' NULL. The name can change here, since the row is found by the old name in the
            ' session.
            sSQL = "UPDATE contracttemplate " & _
                "SET TmpltName = '" & SqlEscape(Trim(txtName.Text)) & "', " & _
                "    Renewal = '" & IIf(chkRenewal.Checked, "Y", "N") & "', " & _
                "    RemindVal = '" & SqlEscape(Trim(txtReminder.Text)) & "', " & _
                "    RemindUnit = '" & SqlEscape(Trim(cboReminder.Text)) & "', " & _
                "    Duration = '" & SqlEscape(Trim(txtDuration.Text)) & "', " & _
                "    ResponsUnt = '" & SqlEscape(Trim(cboResponseTime.Text)) & "', " & _
                "    ResponsVal = '" & SqlEscape(Trim(cboResolutionTime.Text)) & "', " & _
                "    CntrctType = '" & SqlEscape(Trim(cboContractType.Text)) & "', " & _
                "    MonEnabled = '" & IIf(chkMonday.Checked, "Y", "N") & "', " & _
                "    TueEnabled = '" & IIf(chkTuesday.Checked, "Y", "N") & "', " & _
                "    WedEnabled = '" & IIf(chkWednesday.Checked, "Y", "N") & "', " & _
                "    ThuEnabled = '" & IIf(chkThursday.Checked, "Y", "N") & "', " & _
                "    FriEnabled = '" & IIf(chkFriday.Checked, "Y", "N") & "', " & _
                "    SatEnabled = '" & IIf(chkSaturday.Checked, "Y", "N") & "', " & _
                "    SunEnabled = '" & IIf(chkSunday.Checked, "Y", "N") & "', " & _
                "    MonStart = CASE WHEN MonEnabled = 'Y' THEN '" & SqlEscape(MSDT) & "' ELSE NULL END, " & _
                "    MonEnd = CASE WHEN MonEnabled = 'Y' THEN  '" & SqlEscape(MEDT) & "' ELSE NULL END, " & _
                "    TueStart = CASE WHEN TueEnabled = 'Y' THEN '" & SqlEscape(TSDT) & "' ELSE NULL END, " & _
                "    TueEnd = CASE WHEN TueEnabled = 'Y' THEN '" & SqlEscape(TEDT) & "' ELSE NULL END, " & _
                "    WedStart = CASE WHEN WedEnabled = 'Y' THEN '" & SqlEscape(WSDT) & "' ELSE NULL END, " & _
                "    WedEnd = CASE WHEN WedEnabled = 'Y' THEN '" & SqlEscape(WEDT) & "' ELSE NULL END, " & _
                "    ThuStart = CASE WHEN ThuEnabled = 'Y' THEN '" & SqlEscape(THSDT) & "' ELSE NULL END, " & _
                "    ThuEnd = CASE WHEN ThuEnabled = 'Y' THEN '" & SqlEscape(THEDT) & "' ELSE NULL END, " & _
                "    FriStart = CASE WHEN FriEnabled = 'Y' THEN '" & SqlEscape(FSDT) & "' ELSE NULL END, " & _
                "    FriEnd = CASE WHEN FriEnabled = 'Y' THEN '" & SqlEscape(FEDT) & "' ELSE NULL END, " & _
                "    SatStart = CASE WHEN SatEnabled = 'Y' THEN '" & SqlEscape(ST) & "' ELSE NULL END, " & _
                "    SatEnd = CASE WHEN SatEnabled = 'Y' THEN '" & SqlEscape(ET) & "' ELSE NULL END, " & _
                "    SunStrart = CASE WHEN SunEnabled = 'Y' THEN '" & SqlEscape(SNSDT) & "' ELSE NULL END, " & _
                "    SunEnd = CASE WHEN SunEnabled = 'Y' THEN '" & SqlEscape(SNEDT) & "' ELSE NULL END, " & _
                "    InclParts = '" & IIf(chkParts.Checked, "Y", "N") & "', " & _
                "    InclWork = '" & IIf(chkLabor.Checked, "Y", "N") & "', " & _
                "    InclTravel = '" & IIf(chkTravel.Checked, "Y", "N") & "', " & _
                "    InclHldays = '" & IIf(chkHoliday.Checked, "Y", "N") & "', " & _
                "    Description = '" & SqlEscape(Trim(txtDescription.Text)) & "', " & _
                "    Remark = '" & SqlEscape(Trim(txtRemarks.Text)) & "', " & _
                "    dtLastModified = NOW(), " & _
                "    lastModifiedByUser = '" & SqlEscape(Session("usercd")) & "' " & _
                "WHERE TmpltName = '" & SqlEscape(Session("TmpltName")) & "' "
        End If
        ' RunSQL executes the statement against the database named in Session("dbName").
        vb.RunSQL(sSQL, Session("dbName"))
        ' Must run after the statement above: the UPDATE used the old name in its WHERE clause,
        ' and the session now holds the new one. Example: saving "Gold" renamed to "Gold Plus"
        ' updates the "Gold" row, and the next Edit and Save update "Gold Plus".
        Session("TmpltName") = Trim(txtName.Text)
        ' The popup and the return to view mode follow directly after RunSQL; this method has no
        ' error handling of its own, so an exception from the database call ends it before these
        ' lines.
        ShowPopupMessage("Record Successfully Saved!", "Saved!")
        EnableFields(False)
        btnEdit.Visible = True
        btnSave.Visible = False
        btnCancel.Visible = True
        btnAdd.Visible = True
    End Sub
    ''' <summary>
    ''' Registers a script block that calls the client-side AlertMessage function with the heading
    ''' and message once the page loads in the browser; both strings are placed inside single-quoted
    ''' JavaScript literals exactly as given. ASP.NET keeps only the first block registered under
    ''' the same type and key in one request.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" + messageHeading + "', '" + message + "');", True)
    End Sub

    ''' <summary>
    ''' Turns any session or control value into text escaped for use inside a single-quoted MySQL
    ''' string literal; appending "" turns a Nothing value, such as a missing session entry, into an
    ''' empty string before escaping.
    ''' </summary>
    Private Function SqlEscape(ByVal value As Object) As String
        Return MySqlHelper.EscapeString(CStr(value) & "")
    End Function

    ''' <summary>
    ''' Clears the session name so the next Save runs an INSERT, then shows the same blank editable
    ''' form that LoadData shows for a new template.
    ''' </summary>
    Protected Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Session("TmpltName") = ""
        ClearFields()
        EnableFields(True)
        btnAdd.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    Public Sub InitializeSession()
    End Sub

    Public Sub GetSession()
    End Sub

    Public Sub SaveSession()
    End Sub

    ''' <summary>
    ''' Each day handler sets that day's start and end boxes to match its checkbox whenever ASP.NET
    ''' raises CheckedChanged, both enabling and disabling, unlike EnableFields, which only touches
    ''' checked days.
    ''' </summary>
    Private Sub chkMonday_CheckedChanged(sender As Object, e As EventArgs) Handles chkMonday.CheckedChanged
        If chkMonday.Checked = True Then
            txtMondayStart.Enabled = True
            txtMondayEnd.Enabled = True
        Else
            txtMondayStart.Enabled = False
            txtMondayEnd.Enabled = False
        End If
    End Sub
    Private Sub chkTuesday_CheckedChanged(sender As Object, e As EventArgs) Handles chkTuesday.CheckedChanged
        If chkTuesday.Checked = True Then
            txtTuesdayStart.Enabled = True
            txtTuesdayEnd.Enabled = True
        Else
            txtTuesdayStart.Enabled = False
            txtTuesdayEnd.Enabled = False
        End If
    End Sub
    Private Sub chkWednesday_CheckedChanged(sender As Object, e As EventArgs) Handles chkWednesday.CheckedChanged
        If chkWednesday.Checked = True Then
            txtWednesdayStart.Enabled = True
            txtWednesdayend.Enabled = True
        Else
            txtWednesdayStart.Enabled = False
            txtWednesdayend.Enabled = False
        End If
    End Sub
    Private Sub chkThursday_CheckedChanged(sender As Object, e As EventArgs) Handles chkThursday.CheckedChanged
        If chkThursday.Checked = True Then
            txtThursdayStart.Enabled = True
            txtThursdayEnd.Enabled = True
        Else
            txtThursdayStart.Enabled = False
            txtThursdayEnd.Enabled = False
        End If
    End Sub
    Private Sub chkFriday_CheckedChanged(sender As Object, e As EventArgs) Handles chkFriday.CheckedChanged
        If chkFriday.Checked = True Then
            txtFridayStart.Enabled = True
            txtFridayEnd.Enabled = True
        Else
            txtFridayStart.Enabled = False
            txtFridayEnd.Enabled = False
        End If
    End Sub
    Private Sub chkSaturday_CheckedChanged(sender As Object, e As EventArgs) Handles chkSaturday.CheckedChanged
        If chkSaturday.Checked = True Then
            txtSaturdayStart.Enabled = True
            txtSaturdayEnd.Enabled = True
        Else
            txtSaturdayStart.Enabled = False
            txtSaturdayEnd.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Same pattern as the other day handlers, for Sunday's start and end boxes; unticking a day
    ''' leaves its typed times in the boxes, but Save stores NULL for that day.
    ''' </summary>
    Private Sub chkSunday_CheckedChanged(sender As Object, e As EventArgs) Handles chkSunday.CheckedChanged
        If chkSunday.Checked = True Then
            txtSundayStart.Enabled = True
            txtSundayEnd.Enabled = True
        Else
            txtSundayStart.Enabled = False
            txtSundayEnd.Enabled = False
        End If
    End Sub
End Class
