Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
''' <summary>
''' Page for viewing, adding and editing one user-defined field row in the oudf table, identified by
''' the tableid and AliasID values it keeps in session; adding a field also adds a matching U_
''' column to the target table.
''' </summary>
Public Class UDFMgmtForm
    Inherits System.Web.UI.Page

    Protected WithEvents lblHeader As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lnkBack As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblHeader3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtAlias As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDescription As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlDataType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlStructure As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtTypeSize As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlValidationType As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkNotNull As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkIndex As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnAdd As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnEdit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtSearchShrm As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSearchShrm As Global.System.Web.UI.WebControls.Button
    Protected WithEvents UpdatePanelShrm As Global.System.Web.UI.UpdatePanel
    Protected WithEvents gvShrmList As Global.System.Web.UI.WebControls.GridView

    ''' <summary>
    ''' Init runs on every request, postbacks included, so the login check and the master-page
    ''' labels are applied before Page_Load on each round trip.
    ''' </summary>
    Private Sub UDFMgmtForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("User Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("UDFMgmtTblListForm.aspx")
    End Sub

    ''' <summary>
    ''' Redirects to the login page when no usercd is in session; Response.Redirect with one
    ''' argument ends the request, so the master labels are only filled when a user code exists.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        ' The variable is pointed at each master-page label in turn; if FindControl finds no such
        ' label, the following Text assignment fails.
        Dim lblMainHeader As New Label
        lblMainHeader = CType(Page.Master.FindControl("lblName"), Label)
        lblMainHeader.Text = CStr(Session("usernm"))
        lblMainHeader = CType(Page.Master.FindControl("lblBranch"), Label)
        lblMainHeader.Text = CStr(Session("brnme"))
        lblMainHeader = CType(Page.Master.FindControl("lblDepartment"), Label)
        lblMainHeader.Text = CStr(Session("departmentName"))
        lblMainHeader = CType(Page.Master.FindControl("lblModule"), Label)
        lblMainHeader.Text = mTitle
    End Sub

    ''' <summary>
    ''' On first load, copies the four query-string keys into session so postbacks can read them
    ''' from there. It then picks the mode: view mode (fields locked, Add/Edit/Save/Cancel shown)
    ''' when tableid, ctgid and aliasid are all non-empty, otherwise new-field mode (fields open,
    ''' only Save and Cancel shown).
    ''' </summary>
    Sub LoadData()
        If Not IsPostBack Then
            ' A missing key stores Nothing, which VB compares as equal to "", so for example a URL
            ' without AliasID leads to new-field mode.
            For Each key As String In New String() {"tableid", "ctgid", "subctgid", "AliasID"}
                Session(key) = Request.QueryString(key)
            Next
            lblHeader.Text = Session("ctgid")
            lnkBack.Text = Session("tableid") + " " + Session("subctgid")
            lnkBack.Attributes.Add("href", "UDFMgmtTblListForm.aspx")
            lblHeader3.Text = Session("AliasID")
            PopulateStructuretype()
        End If
        ' Session keys are case-insensitive, so "aliasid" here reads the value stored under
        ' "AliasID".
        If Session("tableid") <> "" And Session("ctgid") <> "" And Session("aliasid") <> "" Then
            EnableFields(False)
            ViewData()
            btnAdd.Visible = True
            btnEdit.Visible = True
            btnSave.Visible = True
            btnCancel.Visible = True
        Else
            EnableFields(True)
            ClearFields()
            btnAdd.Visible = False
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Loads the oudf row for the session alias and table into the controls; if several rows came
    ''' back, the last one's values would remain.
    ''' </summary>
    Sub ViewData()
        Dim dt As New DataTable
        Dim base As New BasePage
        Dim fsql As String = ""

        If Session("tableid") <> "" And Session("ctgid") <> "" And Session("AliasID") <> "" Then
            fsql = "select * from oudf where aliasid ='" + Session("AliasID") + "' and tableid = '" + Session("tableid") + "' "
            dt = base.GetSQLQuery(fsql, Session("dbName"))
            For Each FDR As Object In dt.Rows
                txtAlias.Text = FDR("AliasID")
                txtDescription.Text = FDR("Descr")
                ddlDataType.SelectedValue = FDR("datatype")
                ' The structure list depends on the data type, so it is rebuilt before selecting
                ' the stored structure; selecting "T" while the list holds only "R" would throw.
                PopulateStructuretype()
                ddlStructure.SelectedValue = FDR("structuretype")
                txtTypeSize.Text = FDR("typeSize")
                ddlValidationType.SelectedValue = FDR("validationType")
                ' These lines only ever check the boxes; a value other than "Y" leaves each box in
                ' its current state.
                If FDR("notNull") = "Y" Then chkNotNull.Checked = True
                If FDR("isIndex") = "Y" Then chkIndex.Checked = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Resets every input to blank or to the first list item; it does not rebuild the structure
    ''' list for the reset data type.
    ''' </summary>
    Sub ClearFields()
        txtAlias.Text = ""
        txtDescription.Text = ""
        txtTypeSize.Text = ""
        ddlDataType.SelectedIndex = 0
        ddlStructure.SelectedIndex = 0
        ddlValidationType.SelectedIndex = 0
        chkIndex.Checked = False
        chkNotNull.Checked = False
    End Sub

    Sub EnableFields(ByVal mEnable As Boolean)
        txtAlias.Enabled = mEnable
        txtDescription.Enabled = mEnable
        txtTypeSize.Enabled = mEnable
        ddlDataType.Enabled = mEnable
        ddlStructure.Enabled = mEnable
        ddlValidationType.Enabled = mEnable
        chkIndex.Enabled = mEnable
        chkNotNull.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Opens only the description and validation type, the two columns the update branch of
    ''' btnSave_Click writes; alias, type and size stay locked.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        txtDescription.Enabled = True
        ddlValidationType.Enabled = True
        btnEdit.Visible = False
        btnAdd.Visible = False
        btnSave.Visible = True
    End Sub

    ''' <summary>
    ''' An empty session aliasid means a new field, which is inserted; otherwise the existing row is
    ''' updated. After a successful insert, the session alias is set so the next Save takes the
    ''' update path.
    ''' </summary>
    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If ValidateFields() Then
            Dim fsql As String = ""
            Dim base As New BasePage

            If Session("aliasid") = "" Then
                ' Date and numeric columns take no size in AlterTable, so their stored size is
                ' fixed at "1".
                txtTypeSize.Text = IIf(ddlDataType.SelectedValue = "D" Or ddlDataType.SelectedValue = "N", "1", txtTypeSize.Text)

                ' INSERT ... SELECT with no column list, so the selected values must match oudf's
                ' column order and count; the aliases are only labels. FieldID is the table's
                ' highest FieldID plus one, and 0 when the table has no rows yet, because MAX over
                ' no rows is NULL. For example, existing IDs 0, 1 and 2 give 3.
                fsql = "insert into oudf" +
                            " Select '" + Session("tableid") + "' TableID, " +
                            " IFNULL(Max(FieldID) + 1, 0) FieldID, " +
                            "'" + txtAlias.Text.Trim + "' AliasID, " +
                            "'" + SqlEscape(txtDescription.Text.Trim) + "'  Descr, " +
                            "'" + ddlDataType.SelectedValue + "'  datatype, " +
                            "'" + ddlStructure.SelectedValue + "'  structureType, " +
                            "'" + SqlEscape(txtTypeSize.Text.Trim) + "'  typeSize, " +
                            "'" + ddlValidationType.SelectedValue + "'  validationType, " +
                             " '" & IIf(chkNotNull.Checked, "Y", "N") & "' notNull,  " +
                             "'" & IIf(chkIndex.Checked, "Y", "N") & "' isIndex, 1 isActive,  " +
                             " CURDATE(),  '" + Session("usercd") + "' ,null,null,null,null    " +
                             "From oudf Where TableID = '" + Session("tableid") + "' ; "

                ' The ALTER TABLE text is appended, so the row insert and the new column go to
                ' RunSQL as one statement string.
                fsql += AlterTable(Session("tableid"), txtAlias.Text, ddlDataType.SelectedValue, txtTypeSize.Text, chkNotNull.Checked, chkIndex.Checked)
            Else

                fsql = "Update oudf Set " +
                   "   descr= '" + SqlEscape(Trim(txtDescription.Text)) + "', " +
                   "   validationtype = '" + ddlValidationType.SelectedValue + "' " +
                   " Where aliasid= '" + Trim(Session("aliasid")) + "' and tableid = '" + Trim(Session("tableid")) + "' "
            End If

            Try
                base.RunSQL(fsql, Session("dbName"))
                ShowPopupMessage("Record Successfully Saved!", "Saved!")
                ' The freshly saved alias becomes the session key, so ViewData reloads this row
                ' and a later Save updates it.
                Session("aliasid") = txtAlias.Text

                EnableFields(False)
                txtDescription.Enabled = False
                ddlValidationType.Enabled = False
                ViewData()
                btnEdit.Visible = True
                btnSave.Visible = False
                btnCancel.Visible = True
                btnAdd.Visible = True
            Catch ex As Exception
                ' Apostrophes are removed because ShowPopupMessage places the text inside a
                ' single-quoted JavaScript string.
                ShowPopupMessage("Error: " & Replace(ex.Message, "'", ""), "Error Occurred!")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds the SQL that adds the user column, named U_ plus the alias. A/T gives varchar(size),
    ''' N gives decimal(18,6) and D gives datetime; any other code gives no type. For example, table
    ''' T1, alias Color, A, 20, not null and indexed gives " ALTER TABLE T1 ADD U_Color  varchar(20)
    ''' not null; create INDEX `U_Color_idx` on T1 (`U_Color`)  ;".
    ''' </summary>
    Function AlterTable(ByVal tableid As String, ByVal aliasid As String, ByVal datatype As String, ByVal typesize As String, ByVal notnull As Boolean, ByVal isindex As Boolean) As String
        Dim fsql As String = ""
        fsql = " ALTER TABLE " + tableid + " ADD U_" + aliasid.Trim + " "

        If datatype = "A" Or datatype = "T" Then
            fsql = fsql + " varchar(" + typesize + ")"
        End If

        If datatype = "N" Then
            fsql += "decimal(18,6)"
        End If

        If datatype = "D" Then
            fsql += "datetime"
        End If

        If notnull = True Then
            fsql += " not null"
        End If

        If isindex = True Then
            fsql = fsql + "; create INDEX `U_" + aliasid.Trim + "_idx` on " + tableid + " (`U_" + aliasid.Trim + "`)  ;"
        End If

        Return fsql

    End Function

    ''' <summary>
    ''' Checks run in order, and the first failure shows one popup and returns False. The alias may
    ''' hold only letters, digits and $, so "Cost-1" is rejected on the "-". Size is required and
    ''' must be digits only for A and T types alone.
    ''' </summary>
    Function ValidateFields() As Boolean
        If Trim(txtAlias.Text) = "" Then
            ShowPopupMessage("Please enter a code.", "No Code")
            Return False
        ElseIf System.Text.RegularExpressions.Regex.IsMatch(txtAlias.Text, "[^A-Za-z0-9$]") = True Then
            ShowPopupMessage("Alias can only accept Alpha and Numeric values.", "Special Characters found.")
            Return False
        ElseIf Trim(txtDescription.Text) = "" Then
            ShowPopupMessage("Please enter a description.", "No description")
            Return False
        ElseIf ddlDataType.SelectedValue = "" Then
            ShowPopupMessage("Please select a datatype.", "No datatype")
            Return False
        ElseIf ddlStructure.SelectedValue = "" Then
            ShowPopupMessage("Please select a structuretype.", "No structuretype")
            Return False
        ElseIf ddlValidationType.SelectedValue = "" Then
            ShowPopupMessage("Please select a validationtype.", "No validationtype")
            Return False
        ElseIf txtTypeSize.Text = "" And (ddlDataType.SelectedValue = "A" Or ddlDataType.SelectedValue = "T") Then
            ShowPopupMessage("Please select a type size.", "No type size")
            Return False
        ElseIf (ddlDataType.SelectedValue = "A" Or ddlDataType.SelectedValue = "T") And Not System.Text.RegularExpressions.Regex.IsMatch(txtTypeSize.Text.Trim, "^[0-9]+$") Then
            ShowPopupMessage("Please enter a numeric type size.", "Invalid type size")
            Return False
        Else
            Dim dt As New DataTable
            Dim base As New BasePage
            Dim fsql As String = ""

            ' The alias box is enabled only when adding a field, so the duplicate check skips
            ' edits, where the row's own alias already exists.
            If txtAlias.Enabled = True Then
                fsql = "select 1 from oudf where tableid = '" & Session("tableid") & "' and aliasid = '" & txtAlias.Text.Trim & "'"
                dt = base.GetSQLQuery(fsql, Session("dbName"))

                If dt.Rows.Count > 0 Then
                    ShowPopupMessage("Alias already exists in table", "Alias exists")
                    Return False
                End If
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' MySqlHelper.EscapeString escapes quote and backslash characters so the text can sit inside a
    ''' single-quoted MySQL literal.
    ''' </summary>
    Private Function SqlEscape(ByVal value As String) As String
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(value)
    End Function

    ''' <summary>
    ''' The script calls AlertMessage on the client; scripts registered with the same type and key
    ''' are duplicates, so only the first "Alert" in a request is added.
    ''' </summary>
    Private Sub ShowPopupMessage(ByVal message As String, ByVal messageHeading As String)
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Alert", "AlertMessage('" + messageHeading + "', '" + message + "');", True)
    End Sub

    ''' <summary>
    ''' Clearing AliasID in session switches btnSave_Click to the insert path.
    ''' </summary>
    Protected Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        Session("AliasID") = ""
        ClearFields()
        EnableFields(True)
        btnAdd.Visible = False
        btnEdit.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
    End Sub

    Protected Sub btnSearchShrm_Click(sender As Object, e As EventArgs) Handles btnSearchShrm.Click
        Dim dt As New DataTable
        Dim base As New BasePage
        Dim fsql As String = ""

        ' Matches cost centers whose code starts with the search text or whose name contains it,
        ' limited to dimcode '2' and sorted by name; "AB" matches code "AB10" and name "Lab".
        fsql = "select prcCode as prcCode, " & _
              "       prcName From costcenter  where (prcCode like '" + SqlEscape(Trim(Me.txtSearchShrm.Text)) + "%' " & _
              "   or prcName like '%" + SqlEscape(Trim(Me.txtSearchShrm.Text)) + "%') " & _
              "   and dimcode='2' Order by prcName "

        dt = base.GetSQLQuery(fsql, Session("dbName"))

        gvShrmList.DataSource = dt
        gvShrmList.DataBind()

        ' The grid is bound on the server first, then the client is told to show the search popup
        ' holding it.
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Popup", "ShowSearchShrm();", True)
    End Sub

    Protected Sub OnSelectedShrmIndexChanged(sender As Object, e As EventArgs) Handles gvShrmList.SelectedIndexChanged
        ' GridView cell text is HTML-encoded, so it is decoded to recover the raw code from the
        ' first column.
        Dim mSrch As String = HttpUtility.HtmlDecode(Me.gvShrmList.SelectedRow.Cells(0).Text)

        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchShrm();", True)
    End Sub

    ''' <summary>
    ''' Shows the search popup without running a query, so the grid keeps whatever it was last bound
    ''' to.
    ''' </summary>
    Protected Sub lnkSearchShrm_Click(sender As Object, e As EventArgs)
        System.Web.UI.ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "ShowSearchShrm();", True)
    End Sub

    ''' <summary>
    ''' A and T enable size and validation type; N enables only validation type; D disables both.
    ''' The structure list is then rebuilt for the new type.
    ''' </summary>
    Protected Sub ddlDataType_SelectedIndexChanged(sender As Object, e As EventArgs)
        If ddlDataType.SelectedValue = "A" Or ddlDataType.SelectedValue = "T" Then
            txtTypeSize.Enabled = True
            ddlValidationType.Enabled = True
        End If
        If ddlDataType.SelectedValue = "N" Then
            txtTypeSize.Enabled = False
            ddlValidationType.Enabled = True
        End If
        If ddlDataType.SelectedValue = "D" Then
            txtTypeSize.Enabled = False
            ddlValidationType.Enabled = False
        End If

        PopulateStructuretype()
    End Sub

    ''' <summary>
    ''' Clears and refills the list, which drops any prior selection: D offers Date (D) and Time
    ''' (T), and every other type offers only Regular (R). Callers needing a stored structure must
    ''' select it afterwards, as ViewData does.
    ''' </summary>
    Sub PopulateStructuretype()
        ddlStructure.Items.Clear()
        If ddlDataType.SelectedValue = "D" Then
            ddlStructure.Items.Add(New ListItem("Date", "D"))
            ddlStructure.Items.Add(New ListItem("Time", "T"))
        Else
            ddlStructure.Items.Add(New ListItem("Regular", "R"))
        End If
    End Sub

End Class
