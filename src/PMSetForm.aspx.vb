Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Public Class PMSetForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' CustomFields matches this value against OUDF.tableID. The header's custom-field controls,
    ''' their loading and their saving all depend on it naming the same table that the SQL
    ''' statements below read and write.
    ''' </summary>
    Dim g_TableName As String = "pmseth"
    'Function to display formatted quantity
    Function DisplayQty(ByVal iValue As String) As String
        Dim iReturn As String = ""
        If IsNumeric(iValue) Then
            iReturn = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return iReturn
    End Function
    'Function to display formatted price
    Function DisplayPrice(ByVal iValue As Double) As String
        Dim iReturn As String = ""
        If IsNumeric(iValue) Then
            iReturn = String.Format(Session("Q_FormatPrice"), CDbl(iValue))
        End If
        Return iReturn
    End Function
    'Function to display formatted percentage
    Function DisplayPercent(ByVal iValue As Double) As String
        Dim iReturn As String = ""
        If IsNumeric(iValue) Then
            iReturn = String.Format(Session("Q_FormatPercent"), CDbl(iValue))
        End If
        Return iReturn
    End Function
    ''' <summary>
    ''' Runs at Init, before Load, so the login check and the master-page labels run on every
    ''' request, postbacks included.
    ''' </summary>
    Private Sub PMSetForm_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        Call InitiatePageDisplay("PM Set Details")
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Fields are filled only on the first request. On postbacks the controls keep their values
        ' from view state, and reloading would overwrite the user's edits.
        If Page.IsPostBack = False Then
            Call LoadData()
            Call PopulateList()
        End If

    End Sub
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        ' Leaves the page without writing anything; lines already added or deleted in the grid
        ' have been written by their own handlers.
        Response.Redirect("PMSetListForm.aspx")
    End Sub
    'Function to initiate the page display properties; to be used in page init
    Sub InitiatePageDisplay(ByVal mTitle As String)
        ' Redirect ends the response, so an anonymous request never reaches the label assignments
        ' below.
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lbl As New Label
        ' The master page must contain lblName, lblBranch, lblDepartment and lblModule;
        ' FindControl returns Nothing for a missing ID and the Text assignment then throws.
        lbl = Me.Page.Master.FindControl("lblName")
        lbl.Text = Session("usernm")
        lbl = Me.Page.Master.FindControl("lblBranch")
        lbl.Text = Session("brnme")
        lbl = Me.Page.Master.FindControl("lblDepartment")
        lbl.Text = Session("departmentName")
        lbl = Me.Page.Master.FindControl("lblModule")
        lbl.Text = mTitle
    End Sub
    'Function to load data
    Sub LoadData()
        ' An empty setID means new-record mode. A non-empty value is the id of the set shown
        ' read-only; btnSave_Click stores the id here after a successful save.
        If Session("setID") = "" Then
            Call ClearFields()
            Call EnableFields(True)
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True

            ' The next code is the highest existing id plus one. For example, if the last id is 41
            ' the new code is 42, and an empty pmseth table gives 1. The id text is converted
            ' implicitly to Double.
            Dim strSQL As String = ""
            Dim retDtTable As New DataTable
            Dim retAutoInc As Double = 0
            Dim retCode As Double = 0
            Dim objBase As New BasePage
            strSQL = "SELECT id FROM pmseth ORDER BY id DESC LIMIT 1"
            retDtTable = objBase.GetSQLQuery(strSQL, Session("dbName"))
            If retDtTable.Rows.Count > 0 Then
                retAutoInc = retDtTable.Rows(0).Item("id").ToString
                retCode = retAutoInc + 1
            Else
                retCode = 1
            End If
            txtCode.Text = retCode.ToString
        Else
            ' View mode locks every field and shows only Edit and Cancel. txtCode must be set
            ' before ViewData, because ViewData reads its id from that box.
            Call EnableFields(False)
            txtCode.Text = Session("setID")
            txtCode.Enabled = False
            Call ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
            ' Zero-based index, so this is the fourth grid column, the same one EnableFields
            ' toggles.
            gvList.Columns(3).Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Selects the set's name and four PM dates, plus each active custom field as U_&lt;aliasID&gt;
    ''' wrapped in ifnull so NULL returns as an empty string. Aliases "Color" and "Qty" give
    ''' "ifnull(U_Color,'') as U_Color,ifnull(U_Qty,'') as U_Qty,"; TrimEnd drops the final comma.
    ''' The first matching row then fills the static boxes and the custom controls built by
    ''' CreateHeaderUDF.
    ''' </summary>
    Sub ViewData()
        Dim colUDF As String = ""
        Dim udf As DataTable = New DataTable()
        udf = CustomFields(g_TableName)
        For Each row In udf.Rows
            If Trim(colUDF) = "" Then
                colUDF = "ifnull(" + "U_" + row("aliasID") + ",'') as " + "U_" + row("aliasID") + ","
            Else
                colUDF = colUDF + "ifnull(" + "U_" + row("aliasID") + ",'') as " + "U_" + row("aliasID") + ","
            End If
        Next

        Dim dtTbl As New DataTable
        Dim objBase As New BasePage
        Dim strSQL As String = ""

        ' The base columns are not wrapped in ifnull. They are read into strings, so they are
        ' expected to be non-NULL; ValidateFields requires all five before any save.
        strSQL = "SELECT setname, 
                            firstPM,
                            secondPM,
                            thirdPM,
                            fourthPM" & If(colUDF = "", "", ", " & colUDF.TrimEnd(","c)) & " FROM pmseth WHERE id = '" & SqlText(Trim(txtCode.Text)) & "'"
        dtTbl = objBase.GetSQLQuery(strSQL, Session("dbName"))
        ' Only the first row is used, because of the Exit For at the end of the body; id is
        ' expected to identify one set.
        For Each row In dtTbl.Rows
            txtName.Text = row("setname")
            txtFirstPM.Text = row("firstPM")
            txtSecondPM.Text = row("secondPM")
            txtThirdPM.Text = row("thirdPM")
            txtFourthPM.Text = row("fourthPM")

            For Each Urow In udf.Rows
                If Trim(colUDF) = "" Then
                    colUDF = "ifnull(" + "U_" + Urow("aliasID") + ",'') as " + "U_" + Urow("aliasID") + ","
                Else
                    colUDF = colUDF + "ifnull(" + "U_" + Urow("aliasID") + ",'') as " + "U_" + Urow("aliasID") + ","
                End If

                ' Control IDs follow the txtU_/cboU_ + aliasID scheme from CreateHeaderUDF. The
                ' lookups only succeed because pnlUDF_Init rebuilt those controls earlier in the
                ' same request.
                If Urow("dataType") = "A" Then '//// Alphanumeric
                    Select Case Urow("validationType")
                        Case "N" '/// NONE
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & Urow("aliasID")), TextBox) '// Pang Assign lang ng lalabas sa UDF textbox 
                            txt.Text = row("U_" & Urow("aliasID"))
                        Case "V" '/// DROP DOWN LIST
                            Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & Urow("aliasID")), DropDownList)
                            ' The selection changes only when the stored value is one of the list
                            ' items. Setting SelectedValue to a value that isn't in the list
                            ' raises an exception, and an unmatched value leaves the default first
                            ' item selected.
                            If cbo.Items.FindByValue(CStr(row("U_" & Urow("aliasID")))) IsNot Nothing Then
                                cbo.SelectedValue = row("U_" & Urow("aliasID"))
                            End If
                    End Select
                ElseIf Urow("dataType") = "N" Then '//// NUMERIC
                    Select Case Urow("validationType")
                        Case "N" '/// NONE
                            Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & Urow("aliasID")), TextBox) '// Pang Assign lang ng lalabas sa UDF textbox 
                            ' Because ifnull turns NULL into '', an empty stored number fails
                            ' IsNumeric and the box shows blank.
                            txt.Text = If(IsNumeric(row("U_" & Urow("aliasID"))), DisplayPrice(row("U_" & Urow("aliasID"))), "")
                        Case "V" '/// DROP DOWN LIST
                            Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & Urow("aliasID")), DropDownList)
                            If cbo.Items.FindByValue(CStr(row("U_" & Urow("aliasID")))) IsNot Nothing Then
                                cbo.SelectedValue = row("U_" & Urow("aliasID"))
                            End If
                    End Select
                End If
            Next
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' Resets the code, the name and every custom control; each drop-down returns to its first
    ''' item.
    ''' </summary>
    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""

        Dim udf As DataTable = New DataTable()
        udf = CustomFields(g_TableName)
        For Each row In udf.Rows
            ' The switch uses validationType alone, so free-text fields of every data type are
            ' cleared, including "T" and "D" fields that the save loops skip or do not write.
            Select Case row("validationType")
                Case "N"
                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                    txt.Text = ""
                Case "V"
                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                    cbo.SelectedIndex = 0
            End Select
        Next
    End Sub
    ''' <summary>
    ''' A single switch between edit and view mode. It toggles the name and the four PM boxes, every
    ''' custom control, grid column index 3 and the add-equipment button. txtCode is left alone, and
    ''' callers set it themselves.
    ''' </summary>
    Sub EnableFields(ByVal mEnable As Boolean)
        txtName.Enabled = mEnable
        gvList.Columns(3).Visible = mEnable
        btnAddEquipmentCard.Visible = mEnable

        Dim udf As DataTable = New DataTable()
        udf = CustomFields(g_TableName)
        For Each row In udf.Rows
            Select Case row("validationType")
                Case "N"
                    Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                    txt.Enabled = mEnable
                Case "V"
                    Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                    cbo.Enabled = mEnable
            End Select
        Next
        txtFirstPM.Enabled = mEnable
        txtSecondPM.Enabled = mEnable
        txtThirdPM.Enabled = mEnable
        txtFourthPM.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' The code stays locked because it is both the key in the UPDATE's WHERE clause and the
    ''' parentID of the pmsetl lines.
    ''' </summary>
    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEdit.Click
        Call EnableFields(True)
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnAdd.Visible = False
        btnSave.Visible = True
    End Sub

    ''' <summary>
    ''' Validates the fields, turns each PM date into yyyy-MM-dd text, then builds an INSERT for a
    ''' new set or an UPDATE for an existing one. It copies the dates onto the linked equipment
    ''' cards, runs the header statement and switches the page to view mode.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        If ValidateFields() = True Then
            Dim strSQL As String = ""
            Dim strSQL2 As String = ""
            Dim objBase As New BasePage
            Dim dtFP As String = ""
            Dim dtSP As String = ""
            Dim dtTP As String = ""
            Dim dtFOP As String = ""


            ' CDate parses the text with the current culture. An empty box leaves the variable as
            ' "", and the SQL CASE expressions below turn "" into NULL.
            If txtFirstPM.Text <> "" Then
                dtFP = Format(CDate(txtFirstPM.Text), "yyyy-MM-dd")
            End If
            If txtSecondPM.Text <> "" Then
                dtSP = Format(CDate(txtSecondPM.Text), "yyyy-MM-dd")
            End If
            If txtThirdPM.Text <> "" Then
                dtTP = Format(CDate(txtThirdPM.Text), "yyyy-MM-dd")
            End If
            If txtFourthPM.Text <> "" Then
                dtFOP = Format(CDate(txtFourthPM.Text), "yyyy-MM-dd")
            End If
            ' New record: the row is inserted with the code that LoadData computed into txtCode.
            If Session("setID") = "" Then
                Dim colUDF As String = ""
                Dim ucolUDF As String = ""

                Dim udf As DataTable = New DataTable()
                udf = CustomFields(g_TableName)
                For Each row In udf.Rows
                    ' Only "A" and "N" custom fields take part in the INSERT. Other data types are
                    ' skipped so that they add neither a column name nor a value.
                    If row("dataType") <> "A" AndAlso row("dataType") <> "N" Then
                        Continue For
                    ElseIf Trim(colUDF) = "" Then
                        colUDF = "U_" & row("aliasID") & ","
                    Else
                        colUDF = colUDF & "U_" & row("aliasID") & ","
                    End If

                    If row("dataType") = "A" Then '//// Alphanumeric
                        Select Case row("validationType")
                            Case "N"
                                Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If Trim(ucolUDF) = "" Then
                                    ' Text values are trimmed and their single quotes doubled
                                    ' before quoting, for example O'Neil becomes 'O''Neil',.
                                    ucolUDF = "'" & Trim(Replace(txt.Text, "'", "''")) & "',"
                                Else
                                    ucolUDF = ucolUDF & "'" & Trim(Replace(txt.Text, "'", "''")) & "',"
                                End If
                            Case "V"
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If Trim(ucolUDF) = "" Then
                                    ucolUDF = "'" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                Else
                                    ucolUDF = ucolUDF & "'" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf row("dataType") = "N" Then '//// Numeric
                        Select Case row("validationType")
                            Case "N"
                                Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If IsNumeric(txt.Text) Then
                                    If Trim(ucolUDF) = "" Then
                                        ' A numeric value is written as the string form of its
                                        ' CDbl result. Text that isn't numeric shows a popup and
                                        ' leaves the Sub before any SQL runs, so nothing is saved.
                                        ucolUDF = "'" & CDbl(txt.Text) & "',"
                                    Else
                                        ucolUDF = ucolUDF & "'" & CDbl(txt.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                            Case "V"
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If IsNumeric(cbo.SelectedValue) Then
                                    If Trim(ucolUDF) = "" Then
                                        ' This branch appends ", " with a trailing space, unlike
                                        ' the others. That is why the INSERT trims both commas and
                                        ' spaces; for example "'5', " ends as "'5'".
                                        ucolUDF = "'" & CDbl(cbo.SelectedValue) & "', "
                                    Else
                                        ucolUDF = ucolUDF & "'" & CDbl(cbo.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                        End Select
                    End If
                Next

                ' Each date goes in as its yyyy-MM-dd text, or NULL when empty, through CASE WHEN
                ' '' THEN NULL. addedByUser comes from the session's user code.
                strSQL = "INSERT INTO pmseth(id, setname, 
                                                addedByUser,
                                                firstPM,
                                                secondPM,
                                                thirdPM,
                                                fourthPM" & If(colUDF = "", "", ", " & colUDF.TrimEnd(","c)) & ") VALUES('" & SqlText(Trim(txtCode.Text)) & "', '" & SqlText(Trim(txtName.Text)) & "',
                                                                 '" & SqlText(Session("usercd")) & "',
                                                                 Case When '" & dtFP & "' = '' THEN NULL ELSE '" & dtFP & "' END, 
                                                                 CASE WHEN '" & dtSP & "' = '' THEN NULL ELSE '" & dtSP & "' END, 
                                                                 CASE WHEN '" & dtTP & "' = '' THEN NULL ELSE '" & dtTP & "' END, 
                                                                 CASE WHEN '" & dtFOP & "' = '' THEN NULL ELSE '" & dtFOP & "' END" & If(ucolUDF = "", "", ", " & ucolUDF.TrimEnd(","c, " "c)) & ") "
            Else
                ' Existing record: each custom field becomes a "U_x = 'v'," pair. The list is
                ' placed directly before setname, so its trailing comma is always followed by
                ' another assignment and needs no trimming; for example "U_Color = 'Red',setname =
                ' ...".
                Dim colUDF As String = ""
                Dim udf As DataTable = New DataTable()
                udf = CustomFields(g_TableName)
                For Each row In udf.Rows
                    If row("dataType") = "A" Then '//// Alphanumeric
                        Select Case row("validationType")
                            Case "N" '/// NONE
                                Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If Trim(colUDF) = "" Then
                                    colUDF = "U_" & row("aliasID") & " = '" & Trim(Replace(txt.Text, "'", "''")) & "',"
                                Else
                                    colUDF = colUDF & "U_" & row("aliasID") & " = '" & Trim(Replace(txt.Text, "'", "''")) & "',"
                                End If
                            Case "V" '/// DROP DOWN LIST
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If Trim(colUDF) = "" Then
                                    colUDF = "U_" & row("aliasID") & " = '" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                Else
                                    colUDF = colUDF & "U_" & row("aliasID") & " = '" & Trim(Replace(cbo.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    ElseIf row("dataType") = "N" Then '//// NUMERIC
                        Select Case row("validationType")
                            Case "N" '/// NONE
                                Dim txt As TextBox = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), TextBox)
                                If IsNumeric(txt.Text) Then
                                    If Trim(colUDF) = "" Then
                                        colUDF = "U_" & row("aliasID") & " = '" & CDbl(txt.Text) & "',"
                                    Else
                                        colUDF = colUDF & "U_" & row("aliasID") & " = '" & CDbl(txt.Text) & "',"
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                            Case "V" '/// DROP DOWN LIST
                                Dim cbo As DropDownList = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), DropDownList)
                                If IsNumeric(cbo.SelectedValue) Then
                                    If Trim(colUDF) = "" Then
                                        colUDF = "U_" & row("aliasID") & " = '" & CDbl(cbo.SelectedValue) & "', "
                                    Else
                                        colUDF = colUDF & "U_" & row("aliasID") & " = '" & CDbl(cbo.SelectedValue) & "', "
                                    End If
                                Else
                                    ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                    Exit Sub
                                End If
                        End Select
                    End If
                Next

                ' The WHERE uses the locked code, so only the set being edited changes.
                strSQL = "UPDATE pmseth 
                             SET " & colUDF & "setname = '" & SqlText(Trim(txtName.Text)) & "',
                                 firstPM = Case When '" & dtFP & "' = '' THEN NULL ELSE '" & dtFP & "' END,
                                 secondPM = CASE WHEN '" & dtSP & "' = '' THEN NULL ELSE '" & dtSP & "' END, 
                                 thirdPM = CASE WHEN '" & dtTP & "' = '' THEN NULL ELSE '" & dtTP & "' END, 
                                 fourthPM = CASE WHEN '" & dtFOP & "' = '' THEN NULL ELSE '" & dtFOP & "' END
                             WHERE id = '" & SqlText(Trim(txtCode.Text)) & "'"
            End If

            ' The equipment-card updates run before the header statement, each through its own
            ' RunSQL call. Any exception from them or from the header statement is shown as a
            ' popup, and the page stays in edit mode.
            Try
                '''' PM Module
                Dim equiptDT As New DataTable
                ' The linked equipment comes from pmsetl by parentID. For a new set these lines
                ' already exist, because btnSelect_Click inserts them under txtCode before any
                ' save, and ValidateFields demands at least one grid row.
                strSQL2 = "SELECT customerCode, 
                                    customerName, 
                                    serialNo
                             FROM pmsetl 
                             WHERE parentID = '" & SqlText(Trim(txtCode.Text)) & "'"
                equiptDT = objBase.GetSQLQuery(strSQL2, Session("dbName"))
                For Each equiptRow As DataRow In equiptDT.Rows
                    ' An equipment card matches on serial number, customer code and customer name
                    ' together, and receives all four PM dates of the set, NULL where a date is
                    ' empty.
                    strSQL2 = "UPDATE equipmentcard 
                                   SET dtFirstPM = Case When '" & dtFP & "' = '' THEN NULL ELSE '" & dtFP & "' END,
                                       dtSecondPM = CASE WHEN '" & dtSP & "' = '' THEN NULL ELSE '" & dtSP & "' END, 
                                       dtThirdPM = CASE WHEN '" & dtTP & "' = '' THEN NULL ELSE '" & dtTP & "' END, 
                                       dtFourthPM = CASE WHEN '" & dtFOP & "' = '' THEN NULL ELSE '" & dtFOP & "' END 
                                   WHERE internalSN = '" & SqlText(equiptRow("serialNo").ToString) & "' 
                                   AND customerCode = '" & SqlText(equiptRow("customerCode").ToString) & "'
                                   AND custmrName = '" & SqlText(equiptRow("customerName").ToString) & "' "
                    objBase.RunSQL(strSQL2, Session("dbName"))
                Next
                objBase.RunSQL(strSQL, Session("dbName"))
                ShowPopupMessage("Record Successfully Saved!", "Saved!")

                ' Storing the code switches later postbacks and LoadData calls to existing-record
                ' mode for this set.
                Session("setID") = txtCode.Text
                Call EnableFields(False)
                txtCode.Enabled = False
                Call ViewData()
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
    ''' The checks run in display order and stop at the first failure, putting focus on that box.
    ''' The grid must hold at least one line, and PopulateList binds those lines from pmsetl.
    ''' </summary>
    Function ValidateFields() As Boolean
        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Set Name.", "No Set Name")
            txtName.Focus()
            Return False
        ElseIf Trim(txtFirstPM.Text) = "" Then
            ShowPopupMessage("Please enter a First PM Schedule.", "No First PM Schedule")
            txtFirstPM.Focus()
            Return False
        ElseIf Trim(txtSecondPM.Text) = "" Then
            ShowPopupMessage("Please enter a Second PM Schedule.", "No Second PM Schedule")
            txtSecondPM.Focus()
            Return False
        ElseIf Trim(txtThirdPM.Text) = "" Then
            ShowPopupMessage("Please enter a Third PM Schedule.", "No Third PM Schedule")
            txtThirdPM.Focus()
            Return False
        ElseIf Trim(txtFourthPM.Text) = "" Then
            ShowPopupMessage("Please enter a Fourth PM Schedule.", "No Fourth PM Schedule")
            txtFourthPM.Focus()
            Return False
        ElseIf gvList.Rows.Count <= 0 Then
            ShowPopupMessage("Please add a Equipment Card.", "No Equipment Card")
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ' The script calls the page's AlertMessage function. Registration uses the fixed key
        ' "Alert", so a second popup with that key in the same response is not registered. Callers
        ' strip apostrophes because both arguments go inside single quotes.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)
    End Sub

    'Escapes a value for use inside a quoted SQL literal
    Private Function SqlText(ByVal value As String) As String
        ' Doubles each backslash, then each single quote, so a value like O'Brien\x becomes
        ' O''Brien\\x and stays inside its quoted literal.
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Clearing setID puts LoadData in new-record mode, which also assigns the next code. Add then
    ''' stays hidden until a save succeeds.
    ''' </summary>
    Protected Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdd.Click
        Session("setID") = ""
        Call LoadData()
        Call EnableFields(True)
        btnAdd.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' The custom controls are built at the panel's Init on every request, before view state and
    ''' posted values load. That lets their values survive postbacks and lets later handlers find
    ''' them. Nothing is built when the session has no database name.
    ''' </summary>
    Public Sub pnlUDF_Init(ByVal sender As Object, ByVal e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            Call CreateHeaderUDF()
        End If
    End Sub
    ''' <summary>
    ''' With no active custom fields, the main cell takes the full width and the custom-field cell
    ''' is hidden. Otherwise each field gets a form-group div with a label and either a text box or
    ''' a drop-down, named txtU_/cboU_ + aliasID as every other method expects.
    ''' </summary>
    Sub CreateHeaderUDF()
        Dim udf As DataTable = New DataTable()
        Dim colUDF As String = ""
        udf = CustomFields(g_TableName)
        If udf.Rows.Count = 0 Then
            tdMain.Style.Item("Width") = "100%"
            tdUDF.Style.Item("display") = "none"
        Else
            For Each row In udf.Rows
                '////// GENERIC DIV
                Dim newDiv As New HtmlGenericControl("div")
                newDiv.ID = "myDiv" & row("aliasID")
                newDiv.Attributes.Add("class", "form-group")

                '////// LABEL
                Dim lblCName As New Label
                lblCName.ID = "lblU_" & row("aliasID") & ""
                lblCName.Text = row("descr")
                lblCName.Attributes.Add("for", "txtU_" & row("aliasID"))
                newDiv.Controls.Add(lblCName)

                Select Case row("validationType")
                    Case "N"
                        Dim txtDate As New TextBox
                        txtDate.ID = "txtU_" & row("aliasID") & ""
                        txtDate.CssClass = "form-control"
                        txtDate.Text = ""
                        ' Input type follows data type. "A" is single-line, "T" multi-line and "N"
                        ' an HTML number input; "D" becomes a date or time input by structure
                        ' type, with date as the default.
                        Select Case row("datatype")
                            Case "A"
                                txtDate.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtDate.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtDate.Attributes.Add("type", "number")
                            Case "D"
                                Select Case row("structuretype")
                                    Case "D"
                                        txtDate.Attributes.Add("type", "date")
                                    Case "T"
                                        txtDate.Attributes.Add("type", "time")
                                    Case Else
                                        txtDate.Attributes.Add("type", "date")
                                End Select
                        End Select
                        newDiv.Controls.Add(txtDate)
                    Case "V"
                        Dim cboVal As New DropDownList
                        cboVal.ID = "cboU_" & row("aliasID")
                        ' The items are loaded before SelectedIndex is set, so the first option
                        ' becomes the default.
                        Call PopulateDropDownUDF(cboVal, row("tableID"), row("FieldID"))
                        cboVal.CssClass = "form-control"
                        cboVal.SelectedIndex = 0
                        newDiv.Controls.Add(cboVal)
                End Select
                pnlUDF.Controls.Add(newDiv)
            Next
        End If
    End Sub

    'Function to get the active custom field definitions of a table
    Function CustomFields(ByVal tableID As String) As DataTable
        Dim udf As DataTable = New DataTable()
        Dim objBase As New BasePage
        Dim sqlstmt As String = ""
        ' Only definitions with isActive = 1 are returned, so inactive fields get no control and
        ' are neither loaded nor saved.
        sqlstmt = "Select tableID,        fieldID,        aliasID,        descr,        datatype,        structureType,        typeSize,        validationType,        isActive,        notNull from OUDF Where isActive = 1    and tableID = '" & SqlText(tableID) & "' "
        udf = objBase.GetSQLQuery(sqlstmt, Session("dbName"))
        Return udf
    End Function

    Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim dtTable As DataTable = New DataTable()
        Dim objBase As New BasePage
        Dim strSQL As String = ""
        ' Options are ordered by indexID, with descr as the shown text and fldvalue as the stored
        ' value. The list is cleared first so repeated calls do not duplicate items.
        strSQL = "select fldvalue,        descr from UDF1 where tableID='" & SqlText(tableID) & "'    and fieldID = '" & SqlText(fieldID) & "' Order by indexID "
        dtTable = objBase.GetSQLQuery(strSQL, Session("dbName"))
        cboUDF.Items.Clear()
        For Each rec In dtTable.Rows
            cboUDF.Items.Add(New ListItem(rec("descr"), rec("fldvalue")))
        Next
    End Sub

    ''' <summary>
    ''' Binds the equipment lines whose parentID is the current code. On a new set that code is the
    ''' computed next id, so only lines already added under it appear.
    ''' </summary>
    Sub PopulateList()
        Dim strSQL As String = ""
        Dim dtListings As DataTable = New DataTable()
        Dim objBase As New BasePage
        strSQL = "SELECT A.insID,        A.customerCode,        A.customerName,        A.serialNo FROM pmsetl A WHERE A.parentID = '" & SqlText(Trim(txtCode.Text)) & "' "
        dtListings = objBase.GetSQLQuery(strSQL, Session("dbName"))

        gvList.DataSource = dtListings
        gvList.DataBind()
    End Sub
    Protected Sub DeleteRecord(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim strSQL As String = ""
        Dim objBase As New BasePage

        ' CommandArgument must hold "insID;customerCode;serialNo". For example "17;C001;SN9" gives
        ' 17, C001 and SN9, and fewer than three parts throws on indexing. The delete runs at
        ' once, not at Save.
        Dim splitString() As String = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(";")
        Dim insID As String = splitString(0)
        Dim mCusCode As String = splitString(1)
        Dim mSerialNo As String = splitString(2)

        strSQL = "DELETE FROM pmsetl WHERE insID = '" & SqlText(insID) & "' AND parentID = '" & SqlText(Trim(txtCode.Text)) & "' AND customerCode = '" & SqlText(mCusCode) & "' AND serialNo = '" & SqlText(mSerialNo) & "' "
        objBase.RunSQL(strSQL, Session("dbName"))
        PopulateList()
    End Sub

    Protected Sub btnSearchTech_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchTech.Click
        Dim dtTable As DataTable = New DataTable()
        Dim objBase As New BasePage
        Dim strSQL As String = ""
        Dim strTechCode As String = ""
        ' Matches the text as a substring of the customer code, customer name or serial number.
        ' Each backslash is doubled here and again by SqlText, so one typed backslash becomes four
        ' in the literal.
        strSQL = "SELECT insID,
                            customerCode,
                            custmrName AS customerName,
                            internalSN AS serialNo
                     FROM equipmentcard
                     WHERE customerCode LIKE '%" & SqlText(Trim(txtSearchTech.Text).Replace("\", "\\")) & "%' 
                     OR custmrName LIKE '%" & SqlText(Trim(txtSearchTech.Text).Replace("\", "\\")) & "%'
                     OR internalSN LIKE '%" & SqlText(Trim(txtSearchTech.Text).Replace("\", "\\")) & "%'
                     ORDER BY insID DESC 
                     /*LIMIT 20*/"
        dtTable = objBase.GetSQLQuery(strSQL, Session("dbName"))
        gvTechList.DataSource = dtTable
        gvTechList.DataBind()
        ' After binding the results, the page's ShowSearchTech script is registered so the browser
        ' shows the search popup.
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Popup", "ShowSearchTech();", True)
    End Sub

    ''' <summary>
    ''' Each checked search row is inserted as a pmsetl line under the current code, and the grid is
    ''' refreshed afterwards. No check for an existing line with the same insID is made here.
    ''' </summary>
    Protected Sub btnSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelect.Click
        For Each rw In gvTechList.Rows
            Dim chkSelect As CheckBox = TryCast(rw.Cells(0).FindControl("chkRow"), CheckBox)

            ' Cells 1 to 4 hold insID, customer code, name and serial. HtmlDecode reverses the
            ' grid's encoding, so "&amp;" becomes "&". The insID cell must convert to Integer, or
            ' the conversion throws.
            Dim mInsID As Integer = System.Web.HttpUtility.HtmlDecode((rw.Cells(1).Text))
            Dim mCusCode As String = System.Web.HttpUtility.HtmlDecode((rw.Cells(2).Text))
            Dim mCusName As String = System.Web.HttpUtility.HtmlDecode((rw.Cells(3).Text))
            Dim mSerialNo As String = System.Web.HttpUtility.HtmlDecode((rw.Cells(4).Text))

            If chkSelect.Checked = True Then
                Dim strSQL As String = ""
                Dim objBase As New BasePage
                Dim dtTable As New DataTable()
                strSQL = "INSERT INTO pmsetl(parentID,                    insID,                    customerCode,                    customerName,                    serialNo) VALUES('" & SqlText(Trim(txtCode.Text)) & "',                                     '" & mInsID & "',                                     '" & SqlText(mCusCode) & "',                                     '" & SqlText(mCusName) & "',                                     '" & SqlText(mSerialNo) & "')"
                objBase.RunSQL(strSQL, Session("dbName"))
            End If
        Next
        Call PopulateList()
    End Sub
End Class
