' Runs an ASP.NET page that creates or edits one row of the othertenders table, including the
' extra columns defined as custom fields for that table in OUDF. Session("tenderID") holds the
' shared state. When it is empty the page is in add mode and proposes the next ID. Otherwise it
' loads that row and shows it read-only until Edit is clicked. Each custom field gets a text box
' or dropdown built in pnlUDF_Init on every request. ClearFields, EnableFields, ViewData and
' btnSave_Click then find those controls by the IDs "txtU_" or "cboU_" plus aliasID, so those IDs
' must stay in step with CreateHeaderUDF.
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports QCore

Public Class OtherTenderForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' The tableID passed to CustomFields everywhere on this page, so the controls that are built,
    ''' filled, cleared and saved all come from the same set of OUDF rows.
    ''' </summary>
    Dim g_TableName As String = "othertenders"
    ''' <summary>
    ''' Formats a quantity with the format string held in Session("Q_FormatQty"). Text that is not
    ''' numeric gives an empty string rather than an error. For example, if the session held
    ''' "{0:N2}", the text "1234.5" would give "1,234.50".
    ''' </summary>
    Public Function DisplayQty(ByVal iValue As String) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatQty"), CDbl(iValue))
        End If
        Return mValue
    End Function

    ''' <summary>
    ''' Formats a number with the format string in Session("Q_FormatPrice"). ViewData uses it to
    ''' show numeric custom-field values.
    ''' </summary>
    Public Function DisplayPrice(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPrice"), iValue)
        End If
        Return mValue
    End Function
    ''' <summary>
    ''' Same pattern as DisplayPrice, using the format string in Session("Q_FormatPercent").
    ''' </summary>
    Public Function DisplayPercent(ByVal iValue As Double) As String
        Dim mValue As String = ""
        If IsNumeric(iValue) Then
            mValue = String.Format(Session("Q_FormatPercent"), iValue)
        End If
        Return mValue
    End Function

    ''' <summary>
    ''' Init fires on every request, postbacks included, so the login check and the master-page
    ''' labels run before any Load or click handler.
    ''' </summary>
    Private Sub OtherTenderForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Other Tender Details")
    End Sub

    ''' <summary>
    ''' Loading only on the first request lets postbacks keep the user's edits from view state;
    ''' reloading here would overwrite them with database values.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Response.Redirect("OtherTenderListForm.aspx")
    End Sub

    ''' <summary>
    ''' Response.Redirect ends the response by default, so without a logged-in user the label code
    ''' below does not run. In VB a string compared with vbNullString is equal when it is Nothing or
    ''' empty, so a missing session key also redirects.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = vbNullString Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        ' One variable is pointed in turn at four labels on the master page, found by ID, and each
        ' is filled from the session or from the title.
        Dim lblName As New Label
        lblName = CType(Me.Page.Master.FindControl("lblName"), Label)
        lblName.Text = Session("usernm")
        lblName = CType(Me.Page.Master.FindControl("lblBranch"), Label)
        lblName.Text = Session("brnme")
        lblName = CType(Me.Page.Master.FindControl("lblDepartment"), Label)
        lblName.Text = Session("departmentName")
        lblName = CType(Me.Page.Master.FindControl("lblModule"), Label)
        lblName.Text = mTitle
    End Sub

    Public Sub LoadData()
        ' In VB string comparison, Nothing equals "", so a session key that was never set also
        ' selects add mode.
        If Session("tenderID") = "" Then
            ClearFields()
            EnableFields(True)
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True

            Dim mQuery As String = ""
            Dim mTable As New DataTable
            Dim mBase As New BasePage
            Dim mNewNo As Double = 0
            Dim mLastNo As Double = 0

            ' The INSERT in btnSave_Click writes this number as tenderID. After saving, the number shown
            ' here becomes the session ID, so it must equal the ID the new row actually receives.
            mQuery = "SELECT tenderID " & _
                     "FROM otherTenders " & _
                     "ORDER BY tenderID DESC " & _
                     "LIMIT 1"

            ' Proposes the highest existing tenderID plus one. For example, if the highest is 7
            ' the form shows 8, and an empty table gives 1.
            mTable = mBase.GetSQLQuery(mQuery, Session("dbName"))
            If mTable.Rows.Count > 0 Then
                mLastNo = CDbl(mTable.Rows(0)("tenderID").ToString)
                mNewNo = mLastNo + 1
            Else
                mNewNo = 1
            End If

            txtTenderID.Text = mNewNo.ToString
        Else
            ' Edit mode: fields stay read-only until Edit is clicked. The ID box stays disabled
            ' because its text is the key that ViewData and the UPDATE filter on.
            EnableFields(False)
            txtTenderID.Text = Session("tenderID")
            txtTenderID.Enabled = False
            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Reads the row whose tenderID is the current text of txtTenderID, so callers must set that
    ''' box first. It builds one "ifnull(U_x,'') as U_x," entry per custom field and places them
    ''' ahead of the fixed columns. The LEFT JOIN to oact fills the account name, which is empty
    ''' when no account matches. Only the first returned row is used. If no row matches, the fields
    ''' keep their current values.
    ''' </summary>
    Public Sub ViewData()
        Dim mAlias As String = ""
        Dim mTableUDF As New DataTable
        mTableUDF = CustomFields(g_TableName)
        For Each row In mTableUDF.Rows
            ' Each entry ends with a comma so the list joins straight onto "A.tenderID". For
            ' aliasID "Color" the entry is "ifnull(U_Color,'') as U_Color,".
            If Trim(mAlias) = "" Then
                mAlias = "ifnull(" & "U_" & row("aliasID") & ",'') as " & "U_" & row("aliasID") & ","
            Else
                mAlias = mAlias + "ifnull(" & "U_" & row("aliasID") & ",'') as " & "U_" & row("aliasID") & ","
            End If
        Next

        Dim mTable As New DataTable
        Dim mBase As New BasePage
        Dim mQuery As String = ""


        mQuery = "SELECT " & mAlias & "A.tenderID,        " & _
                 "A.tenderName,        " & _
                 "IFNULL(A.glAccount, '') AS glAccount,        " & _
                 "IFNULL(B.AcctName, '') AS AcctName,        " & _
                 "IFNULL(A.isCreditCard, 0) AS isCreditCard " & _
                 "FROM othertenders A " & _
                 "LEFT JOIN oact B " & _
                 "ON A.glAccount = B.AcctCode " & _
                 "WHERE A.tenderID = '" & EscapeSql(Trim(txtTenderID.Text)) & "'"


        mTable = mBase.GetSQLQuery(mQuery, Session("dbName"))
        For Each row In mTable.Rows
            txtTenderID.Text = row("tenderID")
            txtTenderName.Text = row("tenderName")
            txtGLAccountCode.Text = row("glAccount")
            txtGlAccountName.Text = row("AcctName")
            ' The stored value, or 0 when null, must match one of the item values of
            ' cboIsCreditCard for the selection to be set.
            cboIsCreditCard.SelectedValue = row("isCreditCard")
            For Each UDFData In mTableUDF.Rows
                If Trim(mAlias) = "" Then
                    mAlias = "ifnull(" & "U_" & UDFData("aliasID") & ",'') as " & "U_" & UDFData("aliasID") & ","
                Else
                    mAlias = mAlias + "ifnull(" & "U_" & UDFData("aliasID") & ",'') as " & "U_" & UDFData("aliasID") & ","
                End If
                ' dataType "A" is text and "N" is numeric; validationType "N" means a text box and
                ' "V" a dropdown. Fields with other data types are not filled by this loop.
                If UDFData("dataType") = "A" Then
                    Select Case UDFData("validationType")
                        Case "N"
                            Dim txtUDF As TextBox
                            txtUDF = TryCast(pnlUDF.FindControl("txtU_" & UDFData("aliasID")), System.Web.UI.WebControls.TextBox)
                            txtUDF.Text = row("U_" & UDFData("aliasID"))
                        Case "V"
                            Dim cboUDF As DropDownList
                            cboUDF = TryCast(pnlUDF.FindControl("cboU_" & UDFData("aliasID")), System.Web.UI.WebControls.DropDownList)
                            ' The dropdown is set only when the stored value is one of its items.
                            ' Otherwise it keeps its current selection instead of failing on an
                            ' unknown value.
                            If cboUDF.Items.FindByValue(CStr(row("U_" & UDFData("aliasID")))) IsNot Nothing Then
                                cboUDF.SelectedValue = row("U_" & UDFData("aliasID"))
                            End If
                    End Select
                Else
                    If UDFData("dataType") = "N" Then
                        Select Case UDFData("validationType")
                            Case "N"
                                Dim txtUDF As TextBox
                                txtUDF = TryCast(pnlUDF.FindControl("txtU_" & UDFData("aliasID")), System.Web.UI.WebControls.TextBox)
                                ' A null custom value comes back as '' from ifnull, fails
                                ' IsNumeric and shows as empty text. Numbers are shown through
                                ' DisplayPrice.
                                txtUDF.Text = If(IsNumeric(row("U_" & UDFData("aliasID"))), DisplayPrice(row("U_" & UDFData("aliasID"))), "")
                            Case "V"
                                Dim cboUDF As DropDownList
                                cboUDF = TryCast(pnlUDF.FindControl("cboU_" & UDFData("aliasID")), System.Web.UI.WebControls.DropDownList)
                                If cboUDF.Items.FindByValue(CStr(row("U_" & UDFData("aliasID")))) IsNot Nothing Then
                                    cboUDF.SelectedValue = row("U_" & UDFData("aliasID"))
                                End If
                        End Select
                    End If
                End If
            Next

            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Empties the core text fields and every custom control. Custom text boxes are blanked and
    ''' custom dropdowns go back to their first item.
    ''' </summary>
    Public Sub ClearFields()
        txtTenderID.Text = ""
        txtTenderName.Text = ""
        txtGLAccountCode.Text = ""
        txtGlAccountName.Text = ""

        Dim mUDF As New DataTable
        mUDF = CustomFields(g_TableName)

        For Each row In mUDF.Rows
            Select Case row("validationType")
                Case "N"
                    Dim txtUDF As TextBox
                    txtUDF = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), System.Web.UI.WebControls.TextBox)
                    txtUDF.Text = ""
                Case "V"
                    Dim cboUDF As DropDownList
                    cboUDF = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), System.Web.UI.WebControls.DropDownList)
                    cboUDF.SelectedIndex = 0
            End Select
        Next

    End Sub

    ''' <summary>
    ''' txtTenderID is not touched here. Each caller sets its Enabled state separately: LoadData,
    ''' btnEdit_Click and btnSave_Click all disable it after viewing or saving a row.
    ''' </summary>
    Public Sub EnableFields(ByVal mEnable As Boolean)
        txtTenderName.Enabled = mEnable
        txtGLAccountCode.Enabled = mEnable
        cboIsCreditCard.Enabled = mEnable
        Dim mUDF As New DataTable
        mUDF = CustomFields(g_TableName)

        For Each row In mUDF.Rows
            Select Case row("validationType")
                Case "N"
                    Dim txtUDF As TextBox
                    txtUDF = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), System.Web.UI.WebControls.TextBox)
                    txtUDF.Enabled = mEnable
                Case "V"
                    Dim cboUDF As DropDownList
                    cboUDF = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), System.Web.UI.WebControls.DropDownList)
                    cboUDF.Enabled = mEnable
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Session("tenderID") is left as it is, so the following Save takes the UPDATE branch for the
    ''' row on screen.
    ''' </summary>
    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtTenderID.Enabled = False
        btnEdit.Visible = False
        btnAdd.Visible = False
        btnSave.Visible = True
    End Sub

    ''' <summary>
    ''' Runs only after ValidateFields passes. An empty Session("tenderID") builds an INSERT;
    ''' otherwise it builds an UPDATE. Both branches walk the custom fields in the order
    ''' CustomFields returns them. Any non-numeric value in a numeric custom field shows a message
    ''' and leaves with Exit Sub before any SQL runs. After a successful run, the ID is stored in
    ''' the session and the form switches to read-only view.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If ValidateFields() = True Then
            Dim mQuery As String = ""
            Dim mBase As New BasePage

            If Session("tenderID") = "" Then
                Dim mAlias As String = ""
                Dim mValue As String = ""
                Dim mTableUDF As New DataTable
                mTableUDF = CustomFields(g_TableName)
                ' mAlias and mValue grow in step, so the nth column matches the nth value. For
                ' example, fields Color (text) and Weight (numeric) holding "red" and "2.5" give
                ' "U_Color,U_Weight," and "'red','2.5',". The trailing commas let both lists run
                ' straight into the fixed columns.
                For Each row In mTableUDF.Rows
                    If Trim(mAlias) = "" Then
                        mAlias = "U_" & row("aliasID") & ","
                    Else
                        mAlias = mAlias + "U_" & row("aliasID") & ","
                    End If
                    If row("dataType") = "A" Then
                        Select Case row("validationType")
                            Case "N"
                                Dim txtUDF As TextBox
                                txtUDF = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), System.Web.UI.WebControls.TextBox)
                                ' Text values are trimmed and single quotes are doubled before
                                ' being quoted into the statement.
                                If Trim(mValue) = "" Then
                                    mValue = "'" & Trim(Replace(txtUDF.Text, "'", "''")) & "',"
                                Else
                                    mValue = mValue + "'" & Trim(Replace(txtUDF.Text, "'", "''")) & "',"
                                End If
                            Case "V"
                                Dim cboUDF As DropDownList
                                cboUDF = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), System.Web.UI.WebControls.DropDownList)
                                If Trim(mValue) = "" Then
                                    mValue = "'" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                Else
                                    mValue = mValue + "'" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    Else
                        ' Custom fields whose dataType is neither "A" nor "N" add no column and no
                        ' value, so the two lists still line up.
                        If row("dataType") = "N" Then
                            Select Case row("validationType")
                                Case "N"
                                    Dim txtUDF As TextBox
                                    txtUDF = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), System.Web.UI.WebControls.TextBox)
                                    If IsNumeric(txtUDF.Text) Then
                                        If Trim(mValue) = "" Then
                                            ' CDbl normalises the typed text before it is written
                                            ' back as a quoted string. For example, " 007 "
                                            ' becomes 7.
                                            mValue = "'" & CDbl(txtUDF.Text) & "',"
                                        Else
                                            mValue = mValue + "'" & CDbl(txtUDF.Text) & "',"
                                        End If
                                    Else
                                        ' Apostrophes are removed from the field description
                                        ' because the message ends up inside a single-quoted
                                        ' JavaScript string in ShowPopupMessage.
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                                Case "V"
                                    Dim cboUDF As DropDownList
                                    cboUDF = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), System.Web.UI.WebControls.DropDownList)
                                    If IsNumeric(cboUDF.SelectedValue) Then
                                        If Trim(mValue) = "" Then
                                            mValue = "'" & CDbl(cboUDF.SelectedValue) & "', "
                                        Else
                                            mValue = mValue + "'" & CDbl(cboUDF.SelectedValue) & "', "
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                            End Select
                        End If
                    End If
                Next

                ' tenderID is written from the number shown on the form, so the stored ID is the
                ' one that becomes the session ID.
                mQuery = "INSERT INTO othertenders(" & mAlias & "tenderID, " & _
                         "                         tenderName, " & _
                         "                         glAccount, " & _
                         "                         isCreditCard) " & _
                         "VALUES(" & mValue & "'" & EscapeSql(Trim(txtTenderID.Text)) & "', " & _
                         "                              '" & EscapeSql(Trim(txtTenderName.Text)) & "', " & _
                         "                              '" & EscapeSql(Trim(txtGLAccountCode.Text)) & "', " & _
                         "                              '" & EscapeSql(cboIsCreditCard.SelectedValue) & "')"
            Else
                ' Builds "U_x = 'value'," pairs in the same field order. They are placed in front
                ' of the fixed SET assignments.
                Dim mValue As String = ""
                Dim mTableUDF As New DataTable
                mTableUDF = CustomFields(g_TableName)
                For Each row In mTableUDF.Rows
                    If row("dataType") = "A" Then
                        Select Case row("validationType")
                            Case "N"
                                Dim txtUDF As TextBox
                                txtUDF = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), System.Web.UI.WebControls.TextBox)
                                If Trim(mValue) = "" Then
                                    mValue = "U_" & row("aliasID") & " = " & "'" & Trim(Replace(txtUDF.Text, "'", "''")) & "',"
                                Else
                                    mValue = mValue + "U_" & row("aliasID") & " = " & "'" & Trim(Replace(txtUDF.Text, "'", "''")) & "',"
                                End If
                            Case "V"
                                Dim cboUDF As DropDownList
                                cboUDF = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), System.Web.UI.WebControls.DropDownList)
                                If Trim(mValue) = "" Then
                                    mValue = "U_" & row("aliasID") & " = " & "'" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                Else
                                    mValue = mValue + "U_" & row("aliasID") & " = " & "'" & Trim(Replace(cboUDF.SelectedValue, "'", "''")) & "',"
                                End If
                        End Select
                    Else
                        If row("dataType") = "N" Then
                            Select Case row("validationType")
                                Case "N"
                                    Dim txtUDF As TextBox
                                    txtUDF = TryCast(pnlUDF.FindControl("txtU_" & row("aliasID")), System.Web.UI.WebControls.TextBox)
                                    If IsNumeric(txtUDF.Text) Then
                                        If Trim(mValue) = "" Then
                                            mValue = "U_" & row("aliasID") & " = " & "'" & CDbl(txtUDF.Text) & "',"
                                        Else
                                            mValue = mValue + "U_" & row("aliasID") & " = " & "'" & CDbl(txtUDF.Text) & "',"
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                                Case "V"
                                    Dim cboUDF As DropDownList
                                    cboUDF = TryCast(pnlUDF.FindControl("cboU_" & row("aliasID")), System.Web.UI.WebControls.DropDownList)
                                    If IsNumeric(cboUDF.SelectedValue) Then
                                        If Trim(mValue) = "" Then
                                            mValue = "U_" & row("aliasID") & " = " & "'" & CDbl(cboUDF.SelectedValue) & "', "
                                        Else
                                            mValue = mValue + "U_" & row("aliasID") & " = " & "'" & CDbl(cboUDF.SelectedValue) & "', "
                                        End If
                                    Else
                                        ShowPopupMessage("Please enter a valid numeric value for " & Replace(row("descr"), "'", ""), "Invalid entry")
                                        Exit Sub
                                    End If
                            End Select
                        End If
                    End If
                Next

                ' The row to change is picked by the text in the disabled ID box, which is the ID
                ' that was loaded or saved earlier.
                mQuery = "UPDATE othertenders " & _
                         "SET " & mValue & "tenderName = '" & EscapeSql(Trim(txtTenderName.Text)) & "', " & _
                         "        glAccount = '" & EscapeSql(Trim(txtGLAccountCode.Text)) & "', " & _
                         "        isCreditCard = '" & EscapeSql(cboIsCreditCard.SelectedValue) & "' " & _
                         "WHERE tenderID = '" & EscapeSql(Trim(txtTenderID.Text)) & "' "
            End If

            ' Success and failure are both reported through popups. Only a successful run changes
            ' the session, the enabled states and the buttons.
            Try
                mBase.RunSQL(mQuery, Session("dbName"))
                ShowPopupMessage("Record Successfully Saved!", "Saved!")
                ' Storing the ID makes any later Save on this form an UPDATE. ViewData then
                ' reloads the row from the database, so the form shows the stored values.
                Session("tenderID") = txtTenderID.Text
                EnableFields(False)
                txtTenderID.Enabled = False
                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnCancel.Visible = True

            Catch ex As Exception
                ' Apostrophes are stripped from the error text so it does not break the JavaScript
                ' string built in ShowPopupMessage.
                ShowPopupMessage("Error: " & Replace(ex.Message, "'", ""), "Error Occurred!")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only the tender name and the GL account are required. The checks stop at the first failure,
    ''' so the user sees one message at a time and the name is checked first.
    ''' </summary>
    Public Function ValidateFields() As Boolean
        Dim mTable As New DataTable
        Dim mBase As New BasePage
        Dim mQuery As String = ""

        If (Trim(txtTenderName.Text) = "") Then
            ShowPopupMessage("Please enter Tender Type.", "No Tender Type")
            txtTenderName.Focus()
            Return False
        End If

        If (Trim(txtGLAccountCode.Text) = "") Then
            ShowPopupMessage("Please select a GL Account.", "No GL Account")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Registers a script that calls the client-side AlertMessage with the heading and text inside
    ''' single-quoted literals, which is why callers strip apostrophes. All popups share the type
    ''' and key "Alert", and ASP.NET keeps only the first block registered under a given type and
    ''' key in one request.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Alert", "AlertMessage('" & messageHeading & "', '" & message & "');", True)

    End Sub

    ''' <summary>
    ''' Doubles backslashes and then single quotes so the value can sit inside a single-quoted SQL
    ''' literal. For example, a\b's becomes a\\b''s.
    ''' </summary>
    Private Function EscapeSql(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Clearing the session first makes LoadData take the add branch, which clears the form and
    ''' computes the next ID.
    ''' </summary>
    Protected Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click

        Session("tenderID") = ""
        ClearFields()
        LoadData()
        EnableFields(True)
        btnAdd.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' Child controls fire Init before the page does, so this runs before the login check in
    ''' OtherTenderForm_Init; the dbName test skips building when no database is known. The controls
    ''' must be rebuilt on every request, before view state and posted values are restored, or the
    ''' saved values would not reach them.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
        End If
    End Sub

    ''' <summary>
    ''' When the table has no active custom fields, the custom-field column is hidden and the main
    ''' column takes the full width. Otherwise each field gets a div holding a label and one input.
    ''' The "txtU_" and "cboU_" IDs created here are the ones the other methods look up.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim mUDF As New DataTable
        Dim mQuery As String = ""

        mUDF = CustomFields(g_TableName)

        If mUDF.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
            Exit Sub
        End If

        For Each row In mUDF.Rows
            Dim myDiv As New HtmlGenericControl("div")
            myDiv.ID = "myDiv" & row("aliasID")

            myDiv.Attributes.Add("class", "form-group")

            Dim lblUDF As New Label
            lblUDF.ID = "lblU_" & row("aliasID") & ""
            lblUDF.Text = row("descr")
            lblUDF.Attributes.Add("for", "txtU_" & row("aliasID"))
            myDiv.Controls.Add(lblUDF)

            Select Case row("validationType")
                Case "N"
                    Dim txtUDF As New TextBox
                    txtUDF.ID = "txtU_" & row("aliasID") & ""
                    txtUDF.CssClass = "form-control"
                    txtUDF.Text = ""
                    ' The data type picks the input style: "A" is single-line, "T" multi-line, "N"
                    ' an HTML number input, and "D" an HTML date or time input depending on
                    ' structuretype, with date as the default.
                    Select Case row("datatype")
                        Case "A"
                            txtUDF.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            txtUDF.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            txtUDF.Attributes.Add("type", "number")
                        Case "D"
                            Select Case row("structuretype")
                                Case "D"
                                    txtUDF.Attributes.Add("type", "date")
                                Case "T"
                                    txtUDF.Attributes.Add("type", "time")
                                Case Else
                                    txtUDF.Attributes.Add("type", "date")
                            End Select
                    End Select
                    myDiv.Controls.Add(txtUDF)
                Case "V"
                    Dim cboUDF As New DropDownList
                    cboUDF.ID = "cboU_" & row("aliasID")
                    ' The item list is filled from UDF1 before the first item is selected.
                    PopulateDropDownUDF(cboUDF, row("tableID"), row("FieldID"))
                    cboUDF.CssClass = "form-control"
                    cboUDF.SelectedIndex = 0
                    myDiv.Controls.Add(cboUDF)
            End Select

            pnlUDF.Controls.Add(myDiv)
        Next
    End Sub

    ''' <summary>
    ''' Returns the active OUDF definitions for one table. The query has no ORDER BY, so the row
    ''' order is whatever the database returns. Each caller builds all of its lists from a single
    ''' call, which keeps those lists aligned with each other.
    ''' </summary>
    Public Function CustomFields(ByVal tableID As String) As DataTable
        Dim mTable As New DataTable
        Dim mBase As New BasePage
        Dim mQuery As String = ""

        mQuery = "Select tableID,        " & _
                 "fieldID,        " & _
                 "aliasID,        " & _
                 "descr,        " & _
                 "datatype,        " & _
                 "structureType,        " & _
                 "typeSize,        " & _
                 "validationType,        " & _
                 "isActive,        " & _
                 "notNull from OUDF " & _
                 "Where isActive = 1 " & _
                 "   and tableID = '" & tableID & "' "

        mTable = mBase.GetSQLQuery(mQuery, Session("dbName"))
        Return mTable
    End Function

    ''' <summary>
    ''' Fills the dropdown from UDF1 for one custom field, showing descr and storing fldvalue,
    ''' ordered by indexID. Any existing items are cleared first.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim mTable As New DataTable
        Dim mQuery As String = ""
        Dim mBase As New BasePage

        mQuery = "select fldvalue,        " & _
                 "descr " & _
                 "from UDF1 where tableID='" & tableID & "'    " & _
                 "and fieldID = '" & fieldID & "' " & _
                 "Order by indexID "

        mTable = mBase.GetSQLQuery(mQuery, Session("dbName"))
        cboUDF.Items.Clear()

        For Each row In mTable.Rows
            cboUDF.Items.Add(New System.Web.UI.WebControls.ListItem(row("descr"), row("fldvalue")))
        Next
    End Sub


    ''' <summary>
    ''' Lists up to 20 postable accounts (Postable 'Y', validFor 'N'), ordered by code, whose code
    ''' or name contains the search text. Backslashes are doubled here and again by EscapeSql, so
    ''' one typed backslash reaches the query as four. A typed % or _ still acts as a LIKE wildcard.
    ''' The final script reopens the search popup after the postback.
    ''' </summary>
    Protected Sub btnSearchGLAccounts_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearchGLAccounts.Click
        Dim mTable As New DataTable
        Dim mBase As New BasePage
        Dim mQuery As String = ""

        mQuery = "select acctCode as code,        " & _
                 "acctName as AcctName From oact  " & _
                 "where Postable = 'Y'     and validFor = 'N'     and (acctCode like '%" & EscapeSql(Trim(txtSearchGLAccounts.Text).Replace("\", "\\")) & "%'         " & _
                 "or acctName like '%" & EscapeSql(Trim(txtSearchGLAccounts.Text).Replace("\", "\\")) & "%') " & _
                 "Order by acctCode Limit 20"

        mTable = mBase.GetSQLQuery(mQuery, Session("dbName"))

        gvGLAccountsList.DataSource = mTable
        gvGLAccountsList.DataBind()
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "ShowSearchGLAccounts();", True)
    End Sub

    Protected Sub OnSelectedGLAccountsIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles gvGLAccountsList.SelectedIndexChanged
        ' Cell 0 must hold the account code and cell 1 the name, so the grid's column order must
        ' not change. Bound cell text is HTML-encoded, which is why it is decoded before use (for
        ' example, &amp; back to &).
        Dim mAcctCode As String = gvGLAccountsList.SelectedRow.Cells(0).Text
        Dim mAcctName As String = gvGLAccountsList.SelectedRow.Cells(1).Text
        txtGLAccountCode.Text = Server.HtmlDecode(mAcctCode)
        txtGlAccountName.Text = Server.HtmlDecode(mAcctName)
        ' Closes the search popup once the chosen account has been copied into the form.
        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Pop", "HideSearchGLAccounts();", True)
    End Sub

End Class
