' Creates and edits one service itinerary header row in serviceiteneraryh, along with the
' service-call rows linked to it in serviceiteneraryl. Session("id") decides the mode: when it is
' empty the page starts a new record and proposes the highest existing id plus one; otherwise it
' loads that row read-only until Edit is pressed. Extra user-defined fields come from OUDF for
' this table. pnlUDF_Init builds their controls on every request, and the other methods find them
' again by the IDs "txtU_" or "cboU_" plus the alias, so those names must stay in step. Save
' builds one INSERT or UPDATE from the fixed fields and the U_ columns, while calls are added and
' removed in the detail table at once, keyed by the value in txtID.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient

Public Class ServiceIteneraryForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The OUDF tableID used to look up this page's custom fields. Every UDF method passes it to
    ''' CustomFields, so changing it changes which field definitions are built, filled and saved.
    ''' </summary>
    Dim g_TableName As String = "serviceiteneraryh"

    ''' <summary>
    ''' Formats a quantity with the format string held in Session("Q_FormatQty"). Input that is not
    ''' numeric returns an empty string instead of raising a conversion error.
    ''' </summary>
    Public Function DisplayQty(iValue As String) As String
        Dim sValue As String = ""

        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If

        Return sValue
    End Function

    ''' <summary>
    ''' Formats with Session("Q_FormatPrice"). ViewData uses it to show every numeric text custom
    ''' field, and the text it produces is what btnSave_Click later checks with IsNumeric and
    ''' converts with CDbl.
    ''' </summary>
    Public Function DisplayPrice(iValue As Double) As String
        Dim sValue As String = ""

        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If

        Return sValue
    End Function

    ''' <summary>
    ''' Follows the same pattern as DisplayPrice, using Session("Q_FormatPercent") as the format
    ''' string.
    ''' </summary>
    Public Function DisplayPercent(iValue As Double) As String
        Dim sValue As String = ""

        If IsNumeric(iValue) Then
            sValue = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If

        Return sValue
    End Function

    ''' <summary>
    ''' Init runs before Load, so the login check and the master-page labels are handled before any
    ''' data is read.
    ''' </summary>
    Private Sub ServiceIteneraryForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Service Itenerary Details")
    End Sub
    ''' <summary>
    ''' Lists and record are loaded only on the first request; postbacks keep control values from
    ''' view state. The order matters: ViewData, reached through LoadData, sets SelectedValue on
    ''' cboTeam and cboDriver, which must already hold their items, and PopulateList filters by
    ''' txtID, which LoadData fills.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            PopulateTeams()
            PopulateDrivers()

            LoadData()

            PopulateList()
        End If
    End Sub
    ''' <summary>
    ''' Leaves for the list page without saving; Session("id") keeps its current value.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("ServiceIteneraryListForm.aspx")
    End Sub
    ''' <summary>
    ''' With no user code in session the request is redirected to the login page, which by default
    ''' ends the response. Otherwise the user name, branch, department and the given title are
    ''' copied into labels on the master page.
    ''' </summary>
    Sub InitiatePageDisplay(mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")        '---> Redirect
        End If

        ' Each label is found by ID in the master page, so each of those IDs must exist there
        ' before its Text is set.
        Dim lblName As New Label
        Dim lblBranch As Label
        Dim lblDepartment As Label
        Dim lblModule As Label

        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")
        lblBranch = Page.Master.FindControl("lblBranch")
        lblBranch.Text = Session("brnme")
        lblDepartment = Page.Master.FindControl("lblDepartment")
        lblDepartment.Text = Session("departmentName")
        lblModule = Page.Master.FindControl("lblModule")
        lblModule.Text = mTitle
    End Sub
    ''' <summary>
    ''' An empty Session("id") means new-record mode: inputs are cleared and enabled, only Save and
    ''' Cancel show, and a new id is proposed. Any other value loads that record read-only.
    ''' </summary>
    Sub LoadData()
        If Session("id") = "" Then
            ClearFields()
            EnableFields(True)
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True

            Dim sql As String = ""
            Dim dtExist As New DataTable
            Dim _basePage As New BasePage
            Dim lastID As Double = 0
            Dim newID As Double = 0

            ' The proposed id is the largest stored id plus one. If the last row has id 41, the
            ' form shows 42, and an empty table gives 1. The number is only shown here; the INSERT
            ' in btnSave_Click writes whatever txtID holds when saving.
            sql = "SELECT id FROM serviceiteneraryh ORDER BY id DESC LIMIT 1"
            dtExist = _basePage.GetSQLQuery(sql, Session("dbName"))

            If dtExist.Rows.Count > 0 Then
                ' lastID is a Double, so the row's text is converted implicitly before one is
                ' added.
                lastID = dtExist.Rows(0)("id").ToString()
                newID = lastID + 1
            Else
                newID = 1
            End If

            txtID.Text = newID.ToString()

        Else
            ' txtID is filled from the session before ViewData runs, because ViewData selects the
            ' header row by txtID.
            EnableFields(False)
            txtID.Text = Session("id")
            txtID.Enabled = False
            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True

            ' The delete column of gvList (index 4) shows only while editing; EnableFields(True)
            ' in btnEdit_Click makes it visible again.
            gvList.Columns(4).Visible = False


        End If
    End Sub
    ''' <summary>
    ''' Reads the header for txtID, joined to users for the driver name and code, plus every active
    ''' custom column, and copies the values into the fixed controls and the dynamic UDF controls.
    ''' </summary>
    Sub ViewData()
        Dim arrSelect As String = ""
        Dim dt As New DataTable
        dt = CustomFields(g_TableName)

        ' Builds the extra select list. For aliases X and Y it gives "ifnull(U_X,'') as
        ' U_X,ifnull(U_Y,'') as U_Y,". The trailing comma is why the list sits right before the
        ' vehicle column in the query, and IFNULL turns null columns into empty strings.
        For Each row In dt.Rows
            If Trim(arrSelect) = "" Then
                arrSelect = "ifnull(" & "U_" & row("aliasID") & ",'') as " & "U_" & row("aliasID") & ","
            Else
                arrSelect &= "ifnull(" & "U_" & row("aliasID") & ",'') as " & "U_" & row("aliasID") & ","
            End If
        Next

        Dim dtHeader As New DataTable
        Dim _basePage As New BasePage
        Dim sql As String = ""

        sql = "SELECT A.id, 
                       A.joborderNo, 
                       IFNULL(A.teamID,0 ) AS teamID, 
                       B.usernm AS driver,
                       B.usercd,
                       A.dtAdded, 
                       A.addedByUser, 
                       " & arrSelect & "IFNULL(A.vehicle, '') AS vehicle
                FROM serviceIteneraryh A
                LEFT JOIN users B
                ON A.driver = B.usercd
                WHERE A.id = '" & EscapeSql(Trim(txtID.Text)) & "'"

        dtHeader = _basePage.GetSQLQuery(sql, Session("dbName"))

        ' Only the first returned row is used, because of the Exit For at the end of the loop
        ' body.
        For Each row_header In dtHeader.Rows
            txtID.Text = row_header("id")
            ' SelectedValue must match an item filled by PopulateTeams or PopulateDrivers. A null
            ' teamID becomes 0 through IFNULL, which matches the "Select Team" placeholder.
            cboTeam.SelectedValue = row_header("teamID")
            cboDriver.SelectedValue = row_header("usercd")
            ' Plate numbers depend on the driver, so the vehicle list is refilled for this driver
            ' before the stored plate is selected.
            PopulatePlateNo(cboDriver.SelectedValue)
            cboPlateNo.SelectedValue = row_header("vehicle")
            txtDateCreated.Text = row_header("dtAdded")
            Session("teamID") = row_header("teamID")
            txtAddedBy.Text = row_header("addedByUser")

            ' Each custom field's stored U_ value is put back into the control found by the same
            ' ID pattern CreateHeaderUDF used. Only dataType A and N are handled here, so controls
            ' of other data types keep their initial contents.
            For Each rowUDF In dt.Rows

                If Trim(arrSelect) = "" Then
                    arrSelect = "ifnull(" & "U_" & rowUDF("aliasID") & ",'') as " & "U_" & rowUDF("aliasID") & ","
                Else
                    arrSelect &= "ifnull(" & "U_" & rowUDF("aliasID") & ",'') as " & "U_" & rowUDF("aliasID") & ","
                End If

                ' Alphanumeric text boxes get the raw value. A drop-down is set only when the
                ' stored value is one of its items, so a value no longer in UDF1 leaves the
                ' current selection instead of raising an error.
                If rowUDF("dataType") = "A" Then
                    Select Case rowUDF("validationType")
                        Case "N" ' ----- normal
                            Dim txtUDF As TextBox
                            txtUDF = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                            txtUDF.Text = row_header("U_" & rowUDF("aliasID"))

                        Case "V" ' ----- value
                            Dim cboUDF As DropDownList
                            cboUDF = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                            If cboUDF.Items.FindByValue(CStr(row_header("U_" & rowUDF("aliasID")))) IsNot Nothing Then
                                cboUDF.SelectedValue = row_header("U_" & rowUDF("aliasID"))
                            End If
                    End Select
                ElseIf rowUDF("dataType") = "N" Then
                    Select Case rowUDF("validationType")
                        Case "N" ' ----- normal
                            Dim txtUDF As TextBox
                            txtUDF = TryCast(pnlUDF.FindControl("txtU_" & rowUDF("aliasID")), TextBox)
                            ' Numeric text fields go through DisplayPrice, so the price format
                            ' applies to each numeric custom field. A non-numeric stored value,
                            ' such as the '' produced by IFNULL, shows as empty.
                            txtUDF.Text = If(IsNumeric(row_header("U_" & rowUDF("aliasID"))), DisplayPrice(row_header("U_" & rowUDF("aliasID"))), "")

                        Case "V" ' ----- value
                            Dim cboUDF As DropDownList
                            cboUDF = TryCast(pnlUDF.FindControl("cboU_" & rowUDF("aliasID")), DropDownList)
                            If cboUDF.Items.FindByValue(CStr(row_header("U_" & rowUDF("aliasID")))) IsNot Nothing Then
                                cboUDF.SelectedValue = row_header("U_" & rowUDF("aliasID"))
                            End If
                    End Select
                End If
            Next

            Exit For

        Next
    End Sub
    ''' <summary>
    ''' Empties the fixed text boxes and resets the custom controls. The reset depends only on
    ''' validationType, so text boxes are blanked and drop-downs return to their first item whatever
    ''' their data type.
    ''' </summary>
    Sub ClearFields()
        txtID.Text = ""
        txtJobOrderNo.Text = ""
        txtDateCreated.Text = ""
        txtAddedBy.Text = ""

        Dim dt As New DataTable
        dt = CustomFields(g_TableName)

        For Each row In dt.Rows
            Select Case row("validationType")
                Case "N" ' ----- normal
                    Dim txtUDF As TextBox
                    txtUDF = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                    txtUDF.Text = ""

                Case "V" ' ----- value
                    Dim cboUDF As DropDownList
                    cboUDF = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                    cboUDF.SelectedIndex = 0
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Switches the fixed inputs, the call-delete column, the Add Call button and every custom
    ''' control between editable and read-only together.
    ''' </summary>
    Sub EnableFields(mEnable As Boolean)
        txtJobOrderNo.Enabled = mEnable
        cboTeam.Enabled = mEnable
        cboDriver.Enabled = mEnable
        cboPlateNo.Enabled = mEnable

        ' Calls can be added or removed only while this column and btnAddCall are visible, that
        ' is, in new or edit mode.
        gvList.Columns(4).Visible = mEnable
        btnAddCall.Visible = mEnable

        Dim dt As New DataTable
        dt = CustomFields(g_TableName)

        For Each row In dt.Rows
            Select Case row("validationType")
                Case "N" ' ----- normal
                    Dim txtUDF As TextBox
                    txtUDF = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                    txtUDF.Enabled = mEnable

                Case "V" ' ----- value
                    Dim cboUDF As DropDownList
                    cboUDF = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                    cboUDF.Enabled = mEnable
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Unlocks an existing record for editing. txtID stays locked because the UPDATE in
    ''' btnSave_Click uses it as the WHERE key.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtID.Enabled = False
        btnEdit.Visible = False
        btnAdd.Visible = False
        btnSave.Visible = True
    End Sub
    ''' <summary>
    ''' Once ValidateFields passes, builds a single SQL statement: an INSERT when Session("id") is
    ''' empty, an UPDATE otherwise. In both, the custom values come first, each ending in a comma,
    ''' so the fixed columns follow directly. On success the page switches to view mode for the
    ''' saved id.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() Then
            Dim sql As String = ""
            Dim _basePage As New BasePage

            If Session("id") = "" Then
                Dim arrFields As String = ""
                Dim arrData As String = ""
                Dim dtUDF As New DataTable
                dtUDF = CustomFields(g_TableName)

                ' Each A or N field adds one column name here and, further down in the same loop
                ' pass, one value taken from its text box (validationType N) or drop-down (V). For
                ' aliases X and Y this gives arrFields "U_X,U_Y," and arrData such as
                ' "'abc','5',".
                For Each row In dtUDF.Rows
                    If row("dataType") = "A" Or row("dataType") = "N" Then
                        If Trim(arrFields) = "" Then
                            arrFields = "U_" & row("aliasID") & ","
                        Else
                            arrFields &= "U_" & row("aliasID") & ","
                        End If
                    End If

                    If row("dataType") = "A" Then
                        Select Case row("validationType")
                            Case "N" ' ----- normal
                                Dim txtUDF As TextBox
                                txtUDF = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If Trim(arrData) = "" Then
                                    ' Text is trimmed and its single quotes are doubled before it
                                    ' goes inside the quoted SQL literal.
                                    arrData = "'" & Trim(Replace(txtUDF.Text, "'", "''")) & "',"
                                Else
                                    arrData &= "'" & Trim(Replace(txtUDF.Text, "'", "''")) & "',"
                                End If
                            Case "V" ' ----- value
                                Dim cboUDF As DropDownList
                                cboUDF = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If Trim(arrData) = "" Then
                                    arrData = "'" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                Else
                                    arrData &= "'" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf row("dataType") = "N" Then
                        Select Case row("validationType")
                            Case "N" ' ----- normal
                                Dim txtUDF As TextBox
                                txtUDF = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                ' A numeric field that does not parse shows a popup naming the
                                ' field and stops the save before any SQL runs. Quotes are removed
                                ' from the description so it fits inside the script string.
                                If IsNumeric(txtUDF.Text) Then
                                    If Trim(arrData) = "" Then
                                        ' CDbl followed by concatenation writes the number as the
                                        ' current culture formats it, inside quotes. Under en-US,
                                        ' "1,234.5" becomes '1234.5'.
                                        arrData = "'" & CDbl(txtUDF.Text) & "',"
                                    Else
                                        arrData &= "'" & CDbl(txtUDF.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If

                            Case "V" ' ----- value
                                Dim cboUDF As DropDownList
                                cboUDF = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If IsNumeric(cboUDF.SelectedValue) Then
                                    If Trim(arrData) = "" Then
                                        arrData = "'" & CDbl(cboUDF.SelectedValue) & "', "
                                    Else
                                        arrData &= "'" & CDbl(cboUDF.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If

                        End Select
                    End If
                Next

                ' txtID is written into both id and joborderNo; joborderNo is the key PopulateList
                ' and btnSelect_Click use for the call rows. addedByUser comes from the session
                ' and dtAdded from the database clock through NOW().
                sql = "INSERT INTO serviceiteneraryh(" & arrFields & "id, joborderNo, 
                              teamID,
                              driver,
                              addedByUser,
                              dtAdded,
                              vehicle) VALUES(" & arrData & "'" & EscapeSql(Trim(txtID.Text)) & "', '" & EscapeSql(Trim(txtID.Text)) & "', 
                                              '" & EscapeSql(cboTeam.SelectedValue) & "', 
                                              '" & EscapeSql(cboDriver.SelectedValue) & "', 
                                              '" & EscapeSql(Session("usernm")) & "', 
                                              NOW(), 
                                              '" & EscapeSql(cboPlateNo.SelectedValue) & "')"


            Else

                ' Builds pairs such as "U_X = 'abc'," under the same rules as the INSERT values,
                ' each ending in a comma so the fixed assignments can follow.
                Dim arrEdit As String = ""

                Dim dtUDF As New DataTable
                dtUDF = CustomFields(g_TableName)
                For Each row In dtUDF.Rows
                    If row("dataType") = "A" Then
                        Select Case row("validationType")
                            Case "N" ' ----- normal
                                Dim txtUDF As TextBox
                                txtUDF = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If Trim(arrEdit) = "" Then
                                    arrEdit = "U_" & row("aliasID") & " = '" & Trim(Replace(txtUDF.Text, "'", "''")) & "',"
                                Else
                                    arrEdit &= "U_" & row("aliasID") & " = '" & Trim(Replace(txtUDF.Text, "'", "''")) & "',"
                                End If
                            Case "V" ' ----- value
                                Dim cboUDF As DropDownList
                                cboUDF = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If Trim(arrEdit) = "" Then
                                    arrEdit = "U_" & row("aliasID") & " = '" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                Else
                                    arrEdit &= "U_" & row("aliasID") & " = '" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf row("dataType") = "N" Then
                        Select Case row("validationType")
                            Case "N" ' ----- normal
                                Dim txtUDF As TextBox
                                txtUDF = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If IsNumeric(txtUDF.Text) Then
                                    If Trim(arrEdit) = "" Then
                                        arrEdit = "U_" & row("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                    Else
                                        arrEdit &= "U_" & row("aliasID") & " = '" & CDbl(txtUDF.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If

                            Case "V" ' ----- value
                                Dim cboUDF As DropDownList
                                cboUDF = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If IsNumeric(cboUDF.SelectedValue) Then
                                    If Trim(arrEdit) = "" Then
                                        arrEdit = "U_" & row("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                    Else
                                        arrEdit &= "U_" & row("aliasID") & " = '" & CDbl(cboUDF.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                        End Select
                    End If
                Next

                ' The UPDATE sets joborderNo from txtID and matches the row by id from the same
                ' box, so the two stay equal. addedByUser and dtAdded are left unchanged.
                sql = "UPDATE serviceiteneraryh SET " & arrEdit & "joborderNo = '" & EscapeSql(Trim(txtID.Text)) & "', 
                              teamID = '" & EscapeSql(cboTeam.SelectedValue) & "', 
                              driver = '" & EscapeSql(cboDriver.SelectedValue) & "', 
                              vehicle = '" & EscapeSql(cboPlateNo.SelectedValue) & "'
                          WHERE id = '" & EscapeSql(Trim(txtID.Text)) & "'"
            End If

            ' On success Session("id") takes the saved id so later postbacks treat the record as
            ' existing, and ViewData reloads the form from the database. On failure the exception
            ' text, with quotes removed, is shown and the form stays editable.
            Try
                _basePage.RunSQL(sql, Session("dbName"))
                ShowPopupMessage("Record Successfully Saved!", "Saved!")

                Session("id") = txtID.Text
                EnableFields(False)
                txtID.Enabled = False
                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnCancel.Visible = True
                btnAdd.Visible = True
            Catch ex As Exception
                ShowPopupMessage("Error: " & Replace(ex.Message, "'", ""), "Error Occurred!")
            End Try

        End If
    End Sub
    ''' <summary>
    ''' Requires a driver other than the "0" placeholder and at least one row in gvList. Calls are
    ''' inserted into serviceiteneraryl as soon as they are selected, so a new record's calls exist
    ''' before its header is saved.
    ''' </summary>
    Function ValidateFields() As Boolean
        Dim dt As New DataTable
        Dim _basePage As New BasePage
        Dim sql As String = ""

        If cboDriver.SelectedValue = "0" Then
            ShowPopupMessage("Please select a Driver.", "No Driver")
            Return False
        End If

        If gvList.Rows.Count <= 0 Then
            ShowPopupMessage("Please add a Service Call.", "No Service Call")
            Return False
        End If


        Return True
    End Function
    ''' <summary>
    ''' Registers a script that calls the client-side AlertMessage function with the heading and
    ''' message inside single-quoted script strings, which is why callers strip quotes from text
    ''' that may contain them. The fixed key "Alert" means only the first registration in a request
    ''' takes effect.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal [message] As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & [message] & "');", True)
    End Sub
    ''' <summary>
    ''' Nothing becomes an empty string. Any other value is converted to text and escaped with
    ''' MySqlHelper.EscapeString for use inside a quoted MySQL literal.
    ''' </summary>
    Private Function EscapeSql(ByVal value As Object) As String
        If value Is Nothing Then
            Return ""
        End If
        Return MySqlHelper.EscapeString(value.ToString())
    End Function
    ''' <summary>
    ''' Starts a new record from any state. Clearing Session("id") makes LoadData take the
    ''' new-record branch and propose the next id, and the buttons are then set for entry.
    ''' </summary>
    Protected Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Session("id") = ""
        LoadData()
        EnableFields(True)
        btnAdd.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub
    ''' <summary>
    ''' Custom-field controls are created during the panel's Init on every request. That way they
    ''' exist before view state and posted values are applied, and later FindControl calls on pnlUDF
    ''' can reach them. Nothing is built when no database name is in session.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
        End If
    End Sub

    ''' <summary>
    ''' With no active custom fields, the side cell is hidden and the main cell takes the full
    ''' width. Otherwise each field gets a div holding a label and either a text box (validationType
    ''' N) or a drop-down filled from UDF1 (V).
    ''' </summary>
    Sub CreateHeaderUDF()
        Dim dtUDF As New DataTable
        Dim sql As String = ""
        dtUDF = CustomFields(g_TableName)
        If dtUDF.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else
            For Each row In dtUDF.Rows

                Dim myDiv As New HtmlGenericControl("div")
                myDiv.ID = "myDiv" & row("aliasID")
                myDiv.Attributes.Add("class", "form-group")

                Dim Lbl As New Label
                ' IDs are built from aliasID and must match the "txtU_" and "cboU_" names that
                ' ViewData, ClearFields, EnableFields and btnSave_Click look up.
                Lbl.ID = "lblU_" & row("aliasID") & ""
                Lbl.Text = row("descr")
                Lbl.Attributes.Add("for", "txtU_" & row("aliasID"))

                myDiv.Controls.Add(Lbl)

                Select Case row("validationType")
                    Case "N" ' ----- normal
                        Dim txtUDF As New TextBox
                        txtUDF.ID = "txtU_" & row("aliasID") & ""
                        txtUDF.CssClass = "form-control"
                        txtUDF.Text = ""

                        ' The input type follows datatype: A is single line, T is multi-line, N is
                        ' an HTML number input, and D is a date or time input chosen by
                        ' structuretype, defaulting to date. Other codes keep the default
                        ' single-line box.
                        Select Case row("datatype")
                            Case "A" ' ----- alphanumeric
                                txtUDF.TextMode = TextBoxMode.SingleLine
                            Case "T" ' ----- text
                                txtUDF.TextMode = TextBoxMode.MultiLine
                            Case "N" ' ----- number
                                txtUDF.Attributes.Add("type", "number")
                            Case "D" ' ----- date
                                Select Case row("structuretype") ' ----- structure type
                                    Case "D" ' ----- date
                                        txtUDF.Attributes.Add("type", "date")
                                    Case "T" ' ----- time
                                        txtUDF.Attributes.Add("type", "time")
                                    Case Else
                                        txtUDF.Attributes.Add("type", "date")
                                End Select
                        End Select

                        myDiv.Controls.Add(txtUDF)
                    Case "V" ' ----- value
                        Dim cboUDF As New DropDownList
                        cboUDF.ID = "cboU_" & row("aliasID")
                        ' The list is filled before SelectedIndex is set, so index 0 refers to the
                        ' first UDF1 value.
                        PopulateDropDownUDF(cboUDF, row("tableID"), row("FieldID"))
                        cboUDF.CssClass = "form-control"
                        cboUDF.SelectedIndex = 0
                        myDiv.Controls.Add(cboUDF)
                End Select

                pnlUDF.Controls.Add(myDiv)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the active OUDF field definitions for the given table. A new query runs on each
    ''' call, and a request can call it from several methods. Callers read the columns by name with
    ''' differing case, such as "dataType" and "datatype", which DataRow lookup resolves without
    ''' regard to case.
    ''' </summary>
    Function CustomFields(tableID As String) As DataTable
        Dim dt As New DataTable
        Dim _basePage As New BasePage
        Dim sql As String = ""

        sql = "Select tableID, 
                       fieldID, 
                       aliasID, 
                       descr, 
                       datatype, 
                       structureType, 
                       typeSize, 
                       validationType, 
                       isActive,
                       notNull
                from OUDF 
                Where isActive = 1
                    and tableID = '" & EscapeSql(tableID) & "'
                "

        dt = _basePage.GetSQLQuery(sql, Session("dbName"))
        Return dt
    End Function
    ''' <summary>
    ''' Replaces the list's items with the UDF1 values for this table and field, in indexID order,
    ''' using descr as the shown text and fldvalue as the value.
    ''' </summary>
    Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, tableID As String, fieldID As String)
        Dim dt As New DataTable
        Dim _basePage As New BasePage
        Dim sql As String = ""

        sql = "select fldvalue, 
                       descr
                from UDF1
                where tableID='" & EscapeSql(tableID) & "'
                   and fieldID = '" & EscapeSql(fieldID) & "'
                Order by indexID
        "
        dt = _basePage.GetSQLQuery(sql, Session("dbName"))
        cboUDF.Items.Clear()
        For Each row In dt.Rows
            cboUDF.Items.Add(New ListItem(row("descr"), row("fldvalue")))
        Next
    End Sub
    ''' <summary>
    ''' Binds gvList to the call rows whose joborderNo equals txtID, joined to servicecall for
    ''' customer and subject. Because of the LEFT JOIN, a call missing from servicecall still
    ''' appears, with empty details.
    ''' </summary>
    Sub PopulateList()
        Dim dt As New DataTable
        Dim sql As String = ""
        Dim _basePage As New BasePage
        sql = "SELECT A.id, 
                       B.callID, 
                       B.customerCode, 
                       B.customerName, 
                       B.subject
                FROM serviceiteneraryl A
                LEFT JOIN servicecall B
                    ON A.callID = B.callID
                WHERE A.joborderNo = '" & EscapeSql(Trim(txtID.Text)) & "' "

        dt = _basePage.GetSQLQuery(sql, Session("dbName"))

        gvList.DataSource = dt
        gvList.DataBind()
    End Sub
    ''' <summary>
    ''' Takes the callID from the clicked LinkButton's CommandArgument and deletes that call's link
    ''' for the current job order right away, without waiting for Save, then rebinds the grid.
    ''' </summary>
    Protected Sub DeleteRecord(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sql As String = ""
        Dim _basePage As New BasePage

        Dim recordID As String = (TryCast(sender, LinkButton)).CommandArgument.ToString()
        Dim tempID As String = recordID

        sql = "DELETE FROM serviceiteneraryl WHERE callID = '" & EscapeSql(tempID) & "' AND joborderNo = '" & EscapeSql(Trim(txtID.Text)) & "'"
        _basePage.RunSQL(sql, Session("dbName"))

        PopulateList()
    End Sub
    ''' <summary>
    ''' Lists service calls not yet linked to any itinerary, since the NOT IN subquery covers every
    ''' itinerary and not only this one. Without search text the first 20 are returned; with text,
    ''' every call whose customer name or subject contains it is returned.
    ''' </summary>
    Protected Sub btnSearchCall_Click(sender As Object, e As EventArgs) Handles btnSearchCall.Click
        Dim dt As New DataTable
        Dim _basePage As New BasePage
        Dim sql As String = ""
        Dim whereClause As String = ""

        If Trim(txtSearchCall.Text) <> "" Then
            ' Backslashes are doubled before escaping because LIKE treats a backslash as its own
            ' escape. Input a\b becomes a\\b, then a\\\\b in the literal, which the parser reads
            ' as a\\b, so LIKE matches a single backslash.
            whereClause = "AND (customerName LIKE '%" & EscapeSql(Trim(txtSearchCall.Text).Replace("\", "\\")) & "%' OR `subject` LIKE '%" & EscapeSql(Trim(txtSearchCall.Text).Replace("\", "\\")) & "%') "
        End If

        sql = "SELECT callID, customerName, `subject` FROM servicecall WHERE callID Not IN(SELECT callID 
                    FROM serviceiteneraryl) "

        If whereClause = "" Then
            sql &= "LIMIT 20 "
        Else
            sql &= whereClause
        End If

        dt = _basePage.GetSQLQuery(sql, Session("dbName"))

        gvCallList.DataSource = dt
        gvCallList.DataBind()

        ' After binding, the client-side ShowSearchCall function is called so the search popup
        ' shows the new results.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchCall();", True)
    End Sub
    ''' <summary>
    ''' For each checked row in the search grid, inserts a serviceiteneraryl row linking that call
    ''' to the current txtID at once, then refreshes gvList. The call id is parsed from cell 1 for
    ''' every row, checked or not, so that cell must hold an integer on each row.
    ''' </summary>
    Protected Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        For Each row In gvCallList.Rows
            Dim chkRow As CheckBox = TryCast(row.Cells(0).FindControl("chkRow"), CheckBox)
            Dim lblCallID As Integer = CInt(System.Web.HttpUtility.HtmlDecode(row.Cells(1).Text))

            If chkRow.Checked Then
                Dim sql As String = ""
                Dim _basePage As New BasePage
                Dim dt As New DataTable

                sql = "INSERT INTO serviceiteneraryl(joborderNo, 
                               callID) VALUES('" & EscapeSql(Trim(txtID.Text)) & "', 
                                              '" & lblCallID & "')"

                _basePage.RunSQL(sql, Session("dbName"))
            End If

        Next
        PopulateList()
    End Sub
    ''' <summary>
    ''' When the job order text changes, any existing header with the same joborderNo causes a popup
    ''' and clears the box.
    ''' </summary>
    Private Sub txtJobOrderNo_TextChanged(sender As Object, e As EventArgs) Handles txtJobOrderNo.TextChanged
        Dim dt As New DataTable
        Dim _basePage As New BasePage
        Dim sql As String = ""

        sql = "SELECT * FROM serviceiteneraryh WHERE joborderNo = '" & EscapeSql(Trim(txtJobOrderNo.Text)) & "'"

        dt = _basePage.GetSQLQuery(sql, Session("dbName"))

        If dt.Rows.Count > 0 Then
            ShowPopupMessage("Job order no. Already Exist", "Job No.")
            txtJobOrderNo.Focus()
            txtJobOrderNo.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Puts "Select Team" with value "0" first, then each team as "id - name" with the team id as
    ''' value. ViewData relies on "0" matching a null teamID.
    ''' </summary>
    Sub PopulateTeams()
        Dim dt As New DataTable
        Dim _basePage As New BasePage
        Dim sql As String = ""

        Dim dtTeam As New DataTable
        Dim sqlTeam As String = ""

        sql = "SELECT teamID, 
                       teamName FROM serviceteamh "
        dt = _basePage.GetSQLQuery(sql, Session("dbName"))
        cboTeam.Items.Clear()
        cboTeam.Items.Add(New ListItem("Select Team", "0"))
        For Each row In dt.Rows
            cboTeam.Items.Add(New ListItem(row("teamID") & " - " & row("teamName"), row("teamID")))
        Next

    End Sub

    ''' <summary>
    ''' Lists users whose roleID is 16 as "code - name", after a "0" placeholder that ValidateFields
    ''' rejects.
    ''' </summary>
    Sub PopulateDrivers()
        Dim dt As New DataTable
        Dim _basePage As New BasePage
        Dim sql As String = ""

        Dim dtDriver As New DataTable
        Dim sqlDriver As String = ""

        sql = "SELECT usercd, 
                       usernm FROM users WHERE roleID = 16"
        dt = _basePage.GetSQLQuery(sql, Session("dbName"))
        cboDriver.Items.Clear()
        cboDriver.Items.Add(New ListItem("Select Driver", "0"))
        For Each row In dt.Rows
            cboDriver.Items.Add(New ListItem(row("usercd") & " - " & row("usernm"), row("usercd")))
        Next
    End Sub

    ''' <summary>
    ''' Replaces the plate list with the plates whose driverID equals the given value. There is no
    ''' placeholder, so the first plate is selected by default. A driver without vehicles leaves the
    ''' list empty, and its SelectedValue is then an empty string.
    ''' </summary>
    Sub PopulatePlateNo(driverID As String)
        Dim dt As New DataTable
        Dim _basePage As New BasePage
        Dim sql As String = ""

        Dim dtVehicle As New DataTable
        Dim sqlVehicle As String = ""

        sql = "SELECT plateNo FROM servicevehicle WHERE driverID = '" & EscapeSql(driverID) & "'"
        dt = _basePage.GetSQLQuery(sql, Session("dbName"))

        cboPlateNo.Items.Clear()
        For Each row In dt.Rows
            cboPlateNo.Items.Add(New ListItem(row("plateNo"), row("plateNo")))
        Next
    End Sub

    ''' <summary>
    ''' Refills the plates whenever the selected driver changes, so the vehicle choices follow the
    ''' driver.
    ''' </summary>
    Protected Sub cboDriver_OnSelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDriver.SelectedIndexChanged
        PopulatePlateNo(cboDriver.SelectedValue)
    End Sub
End Class
