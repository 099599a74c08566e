' Runs a web form that shows, creates and edits one cost center row in a MySQL database, and it
' picks new or existing mode from the session's prcCode value. On first load it fills the
' dimension and type lists. LoadData then either clears and unlocks the fields for entry or loads
' the stored row through ViewData as read-only. Edit unlocks every field except the code, and Post
' validates before building an insert or update statement. Cancel or a successful post returns to
' read-only view by reloading from the database. Every SQL value passes through EscapeSql inside
' single quotes, and each query runs through BasePage against the database named in Session
' dbName.
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Public Class CostCenterForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The button Visible flags are always switched as a group between view mode (Edit and Add New
    ''' shown) and entry mode (Post and Cancel shown).
    ''' </summary>
    Protected WithEvents txtPrcCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSortCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cboDimension As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboCostCenterType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkHold As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtValidFrom As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender1 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents txtValidTo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents CalendarExtender2 As Global.AjaxControlToolkit.CalendarExtender
    Protected WithEvents btnAddNew As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPost As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPrint As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button

    ''' <summary>
    ''' Init runs before Load, so the login redirect happens before any query in Page_Load.
    ''' </summary>
    Private Sub CostCenterForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Cost Center")
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The lists are filled only on the first request. On postbacks their items and selections
        ' come back from view state, and refilling them would reset the user's choices.
        If IsPostBack = False Then
            PopulateDimension()
            PopulateType()
            LoadData()
        End If
    End Sub
    Sub PopulateDimension()
        Dim mBase As New BasePage
        Dim dt As New DataTable
        Dim SQL As String = ""
        SQL = "select dimCode, dimDesc from dimension Order by dimCode "
        dt = mBase.GetSQLQuery(SQL, Session("dbName"))
        cboDimension.Items.Clear()
        For Each dr In dt.Rows
            ' Each item shows the description and carries the code as its value, which ViewData
            ' selects by and Post writes back.
            cboDimension.Items.Add(New System.Web.UI.WebControls.ListItem(dr.Item("dimDesc"), dr.Item("dimCode")))
        Next
    End Sub
    Sub PopulateType()
        Dim mBase As New BasePage
        Dim dt As New DataTable
        Dim SQL As String = ""
        ' Only active types are listed, which is why ViewData may have to add a stored inactive
        ' type.
        SQL = "select typeCode, typeName from CostCenterType where isactive=1 Order by typeName "
        dt = mBase.GetSQLQuery(SQL, Session("dbName"))
        cboCostCenterType.Items.Clear()
        For Each dr In dt.Rows
            cboCostCenterType.Items.Add(New System.Web.UI.WebControls.ListItem(dr.Item("typeName"), dr.Item("typeCode")))
        Next
    End Sub
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' An empty code means the record was never saved, so there is nothing to restore and the
        ' user goes back to the list.
        If Session("prcCode") = "" Then
            Response.Redirect("CostCenterListForm.aspx")
        Else
            ' Reloading from the database discards unsaved edits; txtPrcCode still holds the code
            ' from view state for the lookup.
            EnableFields(False)
            ViewData()
            btnEdit.Visible = True
            btnPost.Visible = False
            btnCancel.Visible = False
            btnAddNew.Visible = True
            btnPrint.Visible = False
        End If
    End Sub
    Sub InitiatePageDisplay(mTitle As String)
        ' Response.Redirect ends the request, so the label code below is not reached for users
        ' without a session login.
        If Session("usercd") = Nothing Then Response.Redirect("~/LoginForm.aspx")
        Dim lblName As Label = New Label()
        ' The master page must contain each of these labels, because the Text assignment needs
        ' FindControl to return a control.
        lblName = CType(Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")
        lblName = CType(Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = Session("brnme")
        lblName = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = Session("departmentName")
        lblName = CType(Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle
    End Sub

    Sub LoadData()
        ' The session code selects the mode: empty means a new entry, otherwise the named record
        ' is shown read-only.
        If Session("prcCode") = "" Then
            ClearFields()
            EnableFields(True)
            btnEdit.Visible = False
            btnPost.Visible = True
            btnCancel.Visible = True
            btnAddNew.Visible = False
            btnPrint.Visible = False
        Else
            EnableFields(False)
            ' ViewData looks up the row by this textbox, so the code must be set before it is
            ' called.
            txtPrcCode.Text = Session("prcCode")
            txtPrcCode.Enabled = False
            ViewData()
            btnEdit.Visible = True
            btnPost.Visible = False
            btnCancel.Visible = False
            btnAddNew.Visible = True
            btnPrint.Visible = False
        End If
    End Sub
    Sub ViewData()
        Dim dt As New DataTable
        Dim mBase As New BasePage
        Dim SQL As String = ""
        SQL = "select " &
              "prcName,        " &
              "grpCode,        " &
              "locked,        " &
              "dimCode,        " &
              "ccTypeCode,        " &
              "validfrom,        " &
              "validto " &
              "From costcenter " &
              "Where prccode='" & EscapeSql(Trim(txtPrcCode.Text)) & "'"
        dt = mBase.GetSQLQuery(SQL, Session("dbName"))
        For Each dr In dt.Rows
            txtName.Text = dr.Item("prcName")
            txtSortCode.Text = dr.Item("grpCode")
            ' Setting Text selects the list item whose value matches, so the stored code must be
            ' among the list items; a stored type missing from the active list is added to it.
            cboDimension.Text = dr.Item("dimCode")
            If cboCostCenterType.Items.FindByValue(dr.Item("ccTypeCode").ToString()) Is Nothing Then
                cboCostCenterType.Items.Add(New System.Web.UI.WebControls.ListItem(dr.Item("ccTypeCode").ToString(), dr.Item("ccTypeCode").ToString()))
            End If
            cboCostCenterType.Text = dr.Item("ccTypeCode")
            ' Null or non-date columns fail IsDate and show as blank; stored dates are shown as
            ' month/day/year.
            If IsDate(dr.Item("validfrom")) = True Then
                txtValidFrom.Text = Format(CType(dr.Item("validfrom"), DateTime), "MM/dd/yyyy")
            Else
                txtValidFrom.Text = ""
            End If
            If IsDate(dr.Item("validto")) = True Then
                txtValidTo.Text = Format(CType(dr.Item("validto"), DateTime), "MM/dd/yyyy")
            Else
                txtValidTo.Text = ""
            End If
            ' Only a value equal to 1 ticks the hold box; any other value leaves it clear.
            If dr.Item("locked") = 1 Then
                chkHold.Checked = True
            Else
                chkHold.Checked = False
            End If
            ' Only the first row is used. Codes are kept unique by the duplicate check that
            ' ValidateFields runs before inserts.
            Exit For
        Next
    End Sub
    Sub ClearFields()
        txtPrcCode.Text = ""
        txtName.Text = ""
        txtSortCode.Text = ""
        cboDimension.Text = ""
        cboCostCenterType.Text = ""
        chkHold.Checked = False
        txtValidFrom.Text = ""
        txtValidTo.Text = ""
    End Sub
    ''' <summary>
    ''' This toggles the code box as well, so edit-mode callers disable it again afterwards.
    ''' </summary>
    Sub EnableFields(mEnable As Boolean)
        txtPrcCode.Enabled = mEnable
        txtName.Enabled = mEnable
        txtSortCode.Enabled = mEnable
        cboDimension.Enabled = mEnable
        cboCostCenterType.Enabled = mEnable
        chkHold.Enabled = mEnable
        txtValidFrom.Enabled = mEnable
        txtValidTo.Enabled = mEnable
    End Sub
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        ' The code is the key in the update's WHERE clause. Keeping it disabled also makes
        ' ValidateFields skip its duplicate check.
        txtPrcCode.Enabled = False
        btnEdit.Visible = False
        btnAddNew.Visible = False
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
    End Sub

    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        If ValidateFields() Then
            Dim SQL As String = ""
            Dim mBase As New BasePage
            ' Blank or unparseable date text becomes Nothing, which the statements write as SQL
            ' null; a parsed date is written as a 'yyyy-MM-dd' literal.
            Dim mValidFrom As Date? = Nothing
            Dim mValidTo As Date? = Nothing
            If IsDate(txtValidFrom.Text) Then mValidFrom = txtValidFrom.Text Else mValidFrom = Nothing
            If IsDate(txtValidTo.Text) Then mValidTo = txtValidTo.Text Else mValidTo = Nothing
            If Session("prcCode") = "" Then
                ' An insert always sets isActive to '1' and takes dtAdded from the server's now().
                ' The hold box becomes the quoted text '1' when checked and '0' when not.
                SQL = "Insert Into costcenter (" & _
                      " prcCode, " & _
                      " prcName, " & _
                      " grpCode, " & _
                      " dimCode, " & _
                      " CCTypeCode, " & _
                      " validFrom, " & _
                      " validTo, " & _
                      " locked, " & _
                      " isActive, " & _
                      " dtAdded, " & _
                      " addedByuser " & _
                      " ) Values ( " & _
                      " '" & EscapeSql(Trim(txtPrcCode.Text)) & "', " & _
                      " '" & EscapeSql(Trim(txtName.Text)) & "', " & _
                      " '" & EscapeSql(Trim(txtSortCode.Text)) & "', " & _
                      " '" & EscapeSql(cboDimension.SelectedValue) & "', " & _
                      " '" & EscapeSql(cboCostCenterType.SelectedValue) & "',  " & _
                      IIf(IsDate(mValidFrom), "'" & Format(mValidFrom, "yyyy-MM-dd") & "'", "null") & " , " & _
                      " " & IIf(IsDate(mValidTo), "'" & Format(mValidTo, "yyyy-MM-dd") & "'", "null") & " , " & _
                      " '" & IIf(chkHold.Checked = True, 1, 0) & "', " & _
                      " '1', " & _
                      " now(), " & _
                      " '" & EscapeSql(Session("usercd")) & "' " & _
                      " ) "

            Else
                ' The row is matched on the session code rather than the textbox, so the key
                ' edited is always the one that was loaded.
                SQL = "Update costcenter set " & _
                      " prcName = '" & EscapeSql(Trim(txtName.Text)) & "', " & _
                      " grpCode = '" & EscapeSql(Trim(txtSortCode.Text)) & "', " & _
                      " dimCode = '" & EscapeSql(cboDimension.SelectedValue) & "', " & _
                      " CCTypeCode = '" & EscapeSql(cboCostCenterType.SelectedValue) & "', " & _
                      " validFrom = " & IIf(IsDate(mValidFrom), "'" & Format(mValidFrom, "yyyy-MM-dd") & "'", "null") & ", " & _
                      " validTo = " & IIf(IsDate(mValidTo), "'" & Format(mValidTo, "yyyy-MM-dd") & "'", "null") & ", " & _
                      " locked = '" & IIf(chkHold.Checked = True, 1, 0) & "', " & _
                      " dtLastModified = now(), " & _
                      " lastModifiedByUser = '" & EscapeSql(Session("usercd")) & "' " & _
                      "Where prcCode = '" & EscapeSql(Trim(Session("prcCode"))) & "'"

            End If
            Try
                mBase.RunSQL(SQL, Session("dbName"))
                ' The same success message is shown for both insert and update.
                ShowPopupMessage("Record Successfully Updated!", "Saved!")
                EnableFields(False)
                ' Storing the code switches the page to existing-record mode, so later posts
                ' update instead of inserting and Cancel reloads instead of leaving.
                Session("prcCode") = txtPrcCode.Text
                ViewData()
                btnEdit.Visible = True
                btnPost.Visible = False
                btnCancel.Visible = False
                btnAddNew.Visible = True
                btnPrint.Visible = False
            Catch ex As Exception
                ' Single quotes are removed because ShowPopupMessage embeds the text in a
                ' single-quoted script string.
                ShowPopupMessage("Error:" & Replace(ex.Message, "'", ""), "Error")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Checks stop at the first failure, so only one popup is shown per post.
    ''' </summary>
    Function ValidateFields() As Boolean
        If Trim(txtPrcCode.Text) = "" Then
            ShowPopupMessage("Please enter a code.", "No Code")
            Return False
        End If
        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Name.", "No Name")
            Return False
        End If
        ' A DropDownList's Text is its selected value, which is empty when the list has no items.
        If cboDimension.Text = "" Then
            ShowPopupMessage("Please select a dimension.", "No dimension")
            Return False
        End If

        Dim dt As New DataTable
        Dim mBase As New BasePage
        Dim SQL As String = ""
        ' The code box is enabled only for a new record, so only inserts are checked for an
        ' existing code.
        If txtPrcCode.Enabled = True Then
            SQL = "select " & _
                   "prcCode " & _
                   "From costcenter " & _
                   "Where prcCode='" & EscapeSql(Trim(txtPrcCode.Text)) & "'"
            dt = mBase.GetSQLQuery(SQL, Session("dbName"))
            If dt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists.", "Code exists")
                txtPrcCode.Focus()
                Return False
            End If
        End If
        Return True

    End Function
    ''' <summary>
    ''' Nothing becomes an empty string. Other values are converted to text, and MySqlHelper escapes
    ''' characters such as quotes and backslashes. The result is meant for use inside a quoted
    ''' literal, which is why every value in these statements is quoted.
    ''' </summary>
    Private Function EscapeSql(value As Object) As String
        If value Is Nothing Then Return ""
        Return MySqlHelper.EscapeString(value.ToString())
    End Function
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ' This calls a client-side AlertMessage function that the page must define. Because the
        ' key "Alert" is fixed, a second registration in the same request is ignored and only the
        ' first message shows.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert",
            "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        ' This leaves without saving, whatever the current mode.
        Response.Redirect("CostCenterListForm.aspx")
    End Sub
End Class
