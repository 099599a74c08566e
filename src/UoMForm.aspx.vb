' Shows one unit of measure record and lets the user create, edit or deactivate it, and manage the
' conversion rows that tie other units to it. The current unit's code is kept in Session("code"),
' and an empty value means new-record mode; LoadData, btnSave_Click, btnAddNew_Click and
' btnDelete_Click move between modes by setting that value and toggling buttons. Every query goes
' through BasePage.GetSQLQuery or RunSQL against the database named in Session("dbName"), with
' form text escaped by SqlText. Results and validation failures are reported in a modal popup
' through ShowPopupMessage.
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient

Public Class UoMForm
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Init runs before Load, so the login redirect in InitiatePageDisplay happens before Page_Load
    ''' issues any query.
    ''' </summary>
    Private Sub UoMForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Unit of Measure Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Postbacks keep control values through view state, so loading happens on the first
        ' request only. PopulateAltUoM must come first because LoadData sets
        ' cboAltUoM.SelectedIndex to 0, which needs the blank item.
        If Not IsPostBack Then
            PopulateAltUoM()
            LoadData()
        End If
    End Sub
    ''' <summary>
    ''' Lists active units other than the current one, so a unit cannot be offered as its own
    ''' alternative; in new-record mode the code is empty and only a unit with an empty code is left
    ''' out.
    ''' </summary>
    Sub PopulateAltUoM()


        Dim oDt As New DataTable
        Dim oBase As New BasePage

        Dim mySQL As String = ""
        mySQL = "select UoMCode, " & _
                "       UoMName " & _
                "from UoM " & _
                "where isActive=1 " & _
                "   and UoMCode <> '" & SqlText(Session("code")) & "' " & _
                "Order by UoMName "
        odt = oBase.GetSQLQuery(mySQL, Session("dbName"))

        cboAltUoM.Items.Clear()
        ' The blank item at index 0 is what btnAddConversion_Click treats as no selection.
        cboAltUoM.Items.Add(New ListItem("", ""))
        For Each dr In odt.Rows
            cboAltUoM.Items.Add(New ListItem(dr("UoMName"), dr("UoMCode")))
        Next
    End Sub

    ''' <summary>
    ''' Loads the conversion rows whose base is the current unit; the constant ' = ' column gives
    ''' the grid a literal separator to bind between the two sides of each row.
    ''' </summary>
    Sub PopulateItems()
        Dim oDt As New DataTable
        Dim oBase As New BasePage

        Dim mySQL As String = ""
        mySQL = "select baseUoMCode, " & _
                "       baseUoMUnit, " & _
                "       altUoMCode, " & _
                "       altUoMUnit, " & _
                "       ' = ' as equals " & _
                "From uomconversion " & _
                " where baseUoMCode ='" & SqlText(Session("code")) & "' " & _
                "Order by altUoMCode "
        odt = oBase.GetSQLQuery(mySQL, Session("dbName"))

        gvList.DataSource = oDt
        gvList.DataBind()
    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Response.Redirect("UoMListForm.aspx")
    End Sub

    ''' <summary>
    ''' Fills the user, branch and department labels on the master page from session values; each
    ''' FindControl target must exist in the master, or setting Text fails on a null reference.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblname As Label = New Label()
        lblname = CType(Page.Master.FindControl("lblName"), Label)
        lblname.Text = CType(Session("usernm"), String)
        lblname = CType(Page.Master.FindControl("lblBranch"), Label)
        lblname.Text = CType(Session("brnme"), String)
        lblname = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblname.Text = CType(Session("departmentName"), String)
        lblname = CType(Page.Master.FindControl("lblModule"), Label)
        lblname.Text = mTitle
    End Sub

    ''' <summary>
    ''' Switches the form by Session("code"): empty gives an editable blank form with the conversion
    ''' row and grid hidden, otherwise a read-only view with the conversion inputs preset to 1
    ''' alternative unit against a blank base quantity of this unit.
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
            ' Hiding through CSS keeps the row and its inputs in the rendered page, unlike Visible
            ' = False, so their values still post back.
            tblConversion.Style("display") = "none"
            btnAddConversion.Visible = False
            gvList.Visible = False
            txtAltQty.Text = ""
            txtBaseUoM.Text = ""
            txtBaseQty.Text = ""
        Else
            'Populate fields
            EnableFields(False)
            txtCode.Text = Session("code")
            txtCode.Enabled = False
            ' ViewData reads txtCode, so the code must be assigned first.
            ViewData()
            btnAddNew.Visible = True
            btnDelete.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
            btnAddConversion.Visible = False
            tblConversion.Style("display") = "table-row"
            gvList.Visible = True
            txtAltQty.Text = "1"
            txtBaseUoM.Text = txtCode.Text
            txtBaseQty.Text = ""
            cboAltUoM.SelectedIndex = 0
        End If
        PopulateItems()
    End Sub

    ''' <summary>
    ''' Looks up the name for the code currently in txtCode and takes only the first row; when no
    ''' row matches, txtName keeps its previous text.
    ''' </summary>
    Sub ViewData()
        Dim oBase As New BasePage
        Dim oDt As New DataTable
        Dim mySQL As String = ""
        mySQL = "select UoMCode, " & _
                "       UoMName " & _
                "From UoM " & _
                "Where UoMCode='" & SqlText(Trim(txtCode.Text)) & "' "
        oDt = oBase.GetSQLQuery(mySQL, CType(Session("dbName"), String))
        For Each dr In oDt.Rows
            txtName.Text = dr("UoMName")
            Exit For
        Next
    End Sub
    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
    End Sub

    Sub EnableFields(ByVal mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' The code stays locked because the update uses it as the key, and a disabled txtCode is also
    ''' what makes ValidateFields skip the duplicate check.
    ''' </summary>
    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnAddConversion.Visible = True
        cboAltUoM.Enabled = True
        txtBaseQty.Enabled = True
    End Sub

    ''' <summary>
    ''' Chooses insert or update by whether Session("code") is empty, then returns the form to
    ''' read-only view mode.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If (ValidateFields()) Then
            'Save record
            Dim mySQL As String = ""
            Dim oBase As New BasePage
            If Session("code") = "" Then
                'Insert a new record
                mySQL = "Insert Into UoM (" & _
                        " UoMCode, " & _
                        " UoMName, " & _
                        " isActive, " & _
                        " dtAdded, " & _
                        " addedByUser " & _
                        " ) " & _
                        "Values ( " & _
                        " '" & SqlText(Trim(txtCode.Text)) & "', " & _
                        " '" & SqlText(Trim(txtName.Text)) & "', " & _
                        " '1', " & _
                        " now(), " & _
                        " '" & Session("usercd") & "'" & _
                        " ) "
            Else
                'Update an existing record
                mySQL = "Update UoM set " & _
                        "   UoMName = '" & SqlText(Trim(txtName.Text)) & "', " & _
                        "   dtlastModified = now(), " & _
                        "   lastModifiedByUser = '" & Session("usercd") & "' " & _
                        "Where UoMCode= '" & SqlText(Trim(txtCode.Text)) & "'"
            End If
            oBase.RunSQL(mySQL, Session("dbName"))
            ShowPopupMessage("Record Successfully Updated!", "Saved!")
            EnableFields(False)
            ' Storing the saved code switches later postbacks to existing-record mode, so the next
            ' save updates and delete and conversions target this code.
            Session("code") = txtCode.Text
            txtBaseUoM.Text = txtCode.Text
            txtAltQty.Text = "1"
            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnDelete.Visible = True
            btnAddNew.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Stops at the first failed check, showing a message and focusing the field at fault.
    ''' </summary>
    Function ValidateFields() As Boolean
        '- Validates entries before saving/updating
        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a code", "No Code")
            txtCode.Focus()
            Return False
        End If
        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a Name", "No Name")
            txtName.Focus()
            Return False
        End If

        'Check duplicate code
        Dim oDt As New DataTable
        Dim oBase As New BasePage
        Dim myCode As String = ""

        ' An enabled code box occurs only in new-record mode, so the duplicate lookup runs just
        ' for inserts.
        If txtCode.Enabled = True Then
            'Entering a new record
            myCode = "select UoMCode " & _
                     "From UoM " & _
                     "Where UoMCode='" & SqlText(Trim(txtCode.Text)) & "'"
            oDt = oBase.GetSQLQuery(myCode, CType(Session("dbName"), String))
            If oDt.Rows.Count > 0 Then
                'Record Exists
                ShowPopupMessage("Code already exists", "Code exists")
                txtCode.Focus()
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Clearing the session code puts the page in new-record mode; PopulateItems then binds the
    ''' grid to the empty code.
    ''' </summary>
    Protected Sub btnAddNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddNew.Click
        Session("code") = ""
        ClearFields()
        EnableFields(True)
        PopulateItems()
        btnAddNew.Visible = False
        btnDelete.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    ''' <summary>
    ''' ValidatePopUp makes btnOk2 the extender's OK control and shows it, while every other type
    ''' uses btnOk; heading and text are set before Show.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String, Optional ByVal messageType As PopupMessageType = PopupMessageType.Message)
        If messageType = PopupMessageType.ValidatePopUp Then
            Me.mpeMessagePopup.OkControlID = "btnOk2"
            btnOk.Visible = False
            btnOk2.Visible = True
        Else
            Me.mpeMessagePopup.OkControlID = "btnOk"
            btnOk.Visible = True
            btnOk2.Visible = False
        End If
        Me.lblMessagePopupHeading.Text = messageHeading
        Me.lblMessagePopupText.Text = message
        Me.mpeMessagePopup.Show()
    End Sub

    ''' <summary>
    ''' Only ValidatePopUp changes ShowPopupMessage's behaviour; the other values all take the btnOk
    ''' branch.
    ''' </summary>
    Enum PopupMessageType
        [Error]
        Message
        Warning
        Success
        ValidatePopUp
    End Enum

    ''' <summary>
    ''' Deactivates rather than deletes: isactive = 0 drops the unit from the isActive=1 list in
    ''' PopulateAltUoM, and its conversion rows are left in place.
    ''' </summary>
    Protected Sub btnDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim mySQL As String = ""
        Dim oBase As New BasePage
        mySQL = "Update UoM set " & _
                "   isactive = 0, " & _
                "   dtDeleted = now(), " & _
                "   deletedByUser = '" & Session("usercd") & "' " & _
                "Where UoMCode = '" & SqlText(Trim(Session("code"))) & "'"

        ' The statement was built from Session("code") above, so clearing it here is safe, and it
        ' makes a later visit to this page open in new-record mode.
        Session("code") = ""
        oBase.RunSQL(mySQL, Session("dbName"))
        Response.Redirect("UoMListForm.aspx")
    End Sub

    ''' <summary>
    ''' Grid row handler; the sender's CommandArgument must hold the alternative code, a semicolon
    ''' and the base code, e.g. "BOX;PCS" splits into altUoMCode BOX and baseUoMCode PCS.
    ''' </summary>
    Protected Sub DeleteRecord(sender As Object, e As EventArgs)
        Dim mySQL As String = ""
        Dim oBase As New BasePage
        'altUoMCode
        'baseUoMCode
        'Get command argument

        Dim Args As String() = (TryCast(sender, LinkButton)).CommandArgument.ToString().Split(New Char() {";"c})
        Dim altUoMCode As String = Args(0)
        Dim baseUoMCode As String = Args(1)

        'Delete row from table and GridView
        mySQL = "Delete From uomconversion " & _
                "Where altUoMCode='" & SqlText(Trim(altUoMCode)) & "' " & _
                "      and baseUoMCode='" & SqlText(Trim(baseUoMCode)) & "'"
        oBase.RunSQL(mySQL, Session("dbName"))
        ' Redirecting to the same URL makes a fresh GET, so Page_Load rebuilds the form;
        ' Session("code") is unchanged, so the page comes back in view mode.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub

    ''' <summary>
    ''' Adds a conversion row for the current unit from the dropdown and the quantity boxes.
    ''' </summary>
    Protected Sub btnAddConversion_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddConversion.Click
        'Insert a new record
        'altUoMCode
        'altUoMUnit
        'baseUoMCode
        'baseUoMUnit
        If cboAltUoM.SelectedIndex = 0 Then
            ShowPopupMessage("Please select an alternative UoM.", "No Alt. UoM")
            Exit Sub
        End If
        ' Only an empty box or the exact text "0" is rejected here; other text that CDbl cannot
        ' convert throws inside the Try and its message is shown by the Catch.
        If Trim(txtBaseQty.Text) = "" Or Trim(txtBaseQty.Text) = "0" Then
            ShowPopupMessage("Please enter based qty.", "No based qty")
            Exit Sub
        End If
        Dim mySQL As String = ""
        Dim oBase As New BasePage

        ' The row means altUoMUnit of the alternative unit equals baseUoMUnit of this unit. For
        ' example, 1 BOX = 12 PCS is stored as (BOX, 1, PCS, 12).
        ' The CDbl conversions, the insert and the refresh are all guarded.
        Try
            mySQL = "Insert Into uomconversion (altUoMCode, altUoMUnit, baseUoMCode, baseUoMUnit ) " & _
                    "Values " & _
                    "('" & SqlText(cboAltUoM.SelectedValue) & "', " & _
                     "'" & CDbl(txtAltQty.Text) & "', " & _
                     "'" & SqlText(Trim(txtBaseUoM.Text)) & "', " & _
                     "'" & CDbl(txtBaseQty.Text) & "' )"
            oBase.RunSQL(mySQL, Session("dbName"))
            ShowPopupMessage("UoM Conversion successfully saved", "Saved!")
            ' Refreshes the grid, then resets the inputs to the same defaults LoadData uses in
            ' view mode.
            PopulateItems()
            txtAltQty.Text = "1"
            txtBaseUoM.Text = txtCode.Text
            txtBaseQty.Text = ""
            cboAltUoM.SelectedIndex = 0

        Catch ex As Exception
            ShowPopupMessage(ex.Message, "Error!")
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing; otherwise MySqlHelper.EscapeString escapes quote and
    ''' backslash characters so the text can sit between single quotes in the concatenated SQL.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If value Is Nothing Then Return ""
        Return MySqlHelper.EscapeString(value.ToString())
    End Function
End Class
