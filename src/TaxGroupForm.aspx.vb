' Runs a single-record maintenance page for tax groups, where the session value "code" decides the
' mode: empty means a new record and anything else means viewing or editing the row with that
' code. Page_Load fills the form once through LoadData, and the Edit, Add New and Post handlers
' then switch between a read-only view and an editable form by toggling field enablement and
' button visibility. Posting runs ValidateFields, writes an insert or update inside one
' transaction, and then stores the saved code back into the session. After that it reloads the row
' through ViewData, so later posts become updates.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports VB = Microsoft.VisualBasic

Public Class TaxGroupForm
    Inherits System.Web.UI.Page

    Private Sub TaxGroupForm_Init(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Tax Group Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("TaxGroupListForm.aspx")
    End Sub

    ''' <summary>
    ''' Sends users with no "usercd" in session to the login page, which by default ends the
    ''' response. Otherwise it copies the user name, branch and department from session into labels
    ''' on the master page and shows mTitle as the module caption.
    ''' </summary>
    Public Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim mLabel As New System.Web.UI.WebControls.Label
        mLabel = CType(Me.Page.Master.FindControl("lblName"), Web.UI.WebControls.Label)
        mLabel.Text = Session("usernm")

        mLabel = CType(Me.Page.Master.FindControl("lblBranch"), Web.UI.WebControls.Label)
        mLabel.Text = Session("brnme")

        mLabel = CType(Me.Page.Master.FindControl("lblDepartment"), Web.UI.WebControls.Label)
        mLabel.Text = Session("departmentName")

        mLabel = CType(Me.Page.Master.FindControl("lblModule"), Web.UI.WebControls.Label)
        mLabel.Text = mTitle
    End Sub

    ''' <summary>
    ''' An empty session code starts a blank, editable form with only Post and Cancel shown. Any
    ''' other code loads that row read-only with Edit, Print and Add New shown.
    ''' </summary>
    Sub LoadData()
        If Session("code") = "" Then
            ClearFields()
            EnableFields(True)

            btnEdit.Visible = False
            btnPost.Visible = True
            btnCancel.Visible = True
            btnPrint.Visible = False
            btnAddNew.Visible = False
            txtCode.Focus()
        Else
            EnableFields(False)
            ViewData()

            btnEdit.Visible = True
            btnPost.Visible = False
            btnCancel.Visible = False
            btnPrint.Visible = True
            btnAddNew.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Reads the row whose code matches the session code and copies only the first match into the
    ''' controls. If no row matches, the controls keep whatever they already held.
    ''' </summary>
    Sub ViewData()
        Dim mBasePage As New BasePage
        Dim mDt As New DataTable
        Dim mySQL As String = ""
        Dim dr As Object

        mySQL = "select " &
                "   name, " &
                "   category, " &
                "   effecDate, " &
                "   rate, " &
                "   account " &
                "From TaxGroup p " &
                "Where p.code='" & SqlEscape(Trim(Session("code"))) & "'"

        mDt = mBasePage.GetSQLQuery(mySQL, Session("dbName"))
        For Each dr In mDt.Rows
            txtCode.Text = Session("code")
            txtName.Text = dr("name")
            cboCategory.SelectedValue = dr("category")
            ' The date is shown as month/day/year; btnPost_Click later parses this text back with
            ' CDate before writing it as yyyy-MM-dd.
            txtEffectivity.Text = Format(CDate(dr("effecDate")), "MM/dd/yyyy")
            txtRate.Text = FormatModule.FormatPercent(dr("rate"))
            txtAccount.Text = dr("account")

            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resets the form for a new entry, with the category on its first item and the rate at "0" so
    ''' the numeric check passes unless the user types something else.
    ''' </summary>
    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        cboCategory.SelectedIndex = 0
        txtRate.Text = "0"
        txtEffectivity.Text = ""
        txtAccount.Text = ""
    End Sub

    Sub EnableFields(ByVal mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        cboCategory.Enabled = mEnable
        txtRate.Enabled = mEnable
        txtEffectivity.Enabled = mEnable
        txtAccount.Enabled = mEnable
    End Sub

    ''' <summary>
    ''' Unlocks every field except the code, because the code is the key the update's WHERE clause
    ''' matches on.
    ''' </summary>
    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        txtCode.Enabled = False

        btnEdit.Visible = False
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False
        txtName.Focus()
    End Sub
    ''' <summary>
    ''' Only runs when every check in ValidateFields passes. The empty-or-not session code picks
    ''' INSERT or UPDATE, and both run on the same connection under one ReadCommitted transaction.
    ''' </summary>
    Protected Sub btnPost_Click(sender As Object, e As EventArgs) Handles btnPost.Click
        Dim mBasePage As New BasePage
        Dim mySQL As String = ""

        If ValidateFields() = True Then
            Dim conn As New MySql.Data.MySqlClient.MySqlConnection
            Dim cmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim Trans As MySql.Data.MySqlClient.MySqlTransaction
            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter
            Dim ds As New DataSet

            conn = mBasePage.GetConnection(Session("dbName"))
            conn.Open()
            Trans = conn.BeginTransaction(IsolationLevel.ReadCommitted)
            With cmd
                .Connection = conn
                .Transaction = Trans
            End With

            Try
                ' New rows are stamped active, with the server time from now() and the adding user
                ' from session; updates only stamp dtLastModified.
                If Session("code") = "" Then
                    mySQL = "Insert Into taxGroup (" &
                            " code, " &
                            " name, " &
                            " category, " &
                            " rate, " &
                            " effecDate, " &
                            " account, " &
                            " isActive, " &
                            " dtAdded, " &
                            " addedByUser " &
                            " ) Values ( " &
                            " '" & Trim(SqlEscape(txtCode.Text)) & "', " &
                            " '" & Trim(SqlEscape(txtName.Text)) & "', " &
                            " '" & cboCategory.SelectedValue & "', " &
                            " '" & CDbl(txtRate.Text) & "', " &
                            " '" & Format(CDate(txtEffectivity.Text), "yyyy-MM-dd") & "', " &
                            " '" & Trim(SqlEscape(txtAccount.Text)) & "', " &
                            " '1', " &
                            " now(), " &
                            " '" & Session("usercd") & "' " &
                            " ) "
                    With cmd
                        .CommandText = mySQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With
                Else
                    mySQL = "Update taxGroup Set " &
                            "   name = '" & Trim(SqlEscape(txtName.Text)) & "', " &
                            "   category = '" & cboCategory.SelectedValue & "', " &
                            "   rate = '" & CDbl(txtRate.Text) & "', " &
                            "   effecDate = '" & Format(CDate(txtEffectivity.Text), "yyyy-MM-dd") & "', " &
                            "   account = '" & Trim(SqlEscape(txtAccount.Text)) & "', " &
                            "   dtLastModified = now() " &
                            " Where code = '" & Trim(SqlEscape(txtCode.Text)) & "' "
                    With cmd
                        .CommandText = mySQL
                        .CommandType = CommandType.Text
                        .ExecuteNonQuery()
                    End With
                End If

                ' Storing the posted code in the session is what turns the page into view mode for
                ' this record. Any later Post then takes the UPDATE branch instead of inserting
                ' again.
                Trans.Commit()
                da.Dispose()
                cmd.Dispose()
                conn.Close()
                Session("code") = txtCode.Text

                EnableFields(False)
                ViewData()

                btnEdit.Visible = True
                btnPost.Visible = False
                btnCancel.Visible = False
                btnPrint.Visible = True
                btnAddNew.Visible = True

                ShowPopupMessage("Record Successfully Saved!", "Saved!")
            Catch ex As Exception
                ' Any failure in either statement rolls the transaction back and shows the
                ' exception text in the popup; the form stays editable with the user's input.
                Trans.Rollback()
                da.Dispose()
                cmd.Dispose()
                conn.Close()

                ShowPopupMessage("Error in saving: " & ex.Message, "Transaction not saved!")
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Checks run in order and stop at the first failure, each showing its own popup. For example,
    ''' an empty name with an invalid rate reports only the name.
    ''' </summary>
    Function ValidateFields() As Boolean
        If Trim(txtCode.Text) = "" Then
            ShowPopupMessage("Please enter a Code .", "No Code")
            Return False
        End If

        If Trim(txtName.Text) = "" Then
            ShowPopupMessage("Please enter a name .", "No Name")
            Return False
        End If

        If Trim(cboCategory.SelectedValue) = "" Then
            ShowPopupMessage("Please select a category .", "No Category")
            Return False
        End If

        If Not IsNumeric(txtRate.Text) Then
            ShowPopupMessage("Please enter a valid numeric value for Rate (%).", "Not a valid rate")
            Return False
        End If

        If Not IsDate(txtEffectivity.Text) Then
            ShowPopupMessage("Please enter a valid effectivity date .", "Not valid effectivity date")
            Return False
        End If

        'validate if code already exists
        Dim mDt As New DataTable
        Dim mySQL As String = ""
        Dim mBasePage As New BasePage

        ' The duplicate-code lookup runs only for new records, since in edit mode the code field
        ' is locked.
        If Session("code") = "" Then
            mySQL = "SELECT code From TaxGroup where code = '" & SqlEscape(Trim(txtCode.Text)) & "' "
            mDt = mBasePage.GetSQLQuery(mySQL, Session("dbName"))

            If mDt.Rows.Count > 0 Then
                ShowPopupMessage("Code already exists.", "Code exists.!")
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Doubles backslashes and single quotes so the value can sit inside a single-quoted SQL
    ''' literal. For example, O'Brien\A becomes O''Brien\\A.
    ''' </summary>
    Private Function SqlEscape(ByVal mValue As String) As String
        Return Replace(Replace(mValue, "\", "\\"), "'", "''")
    End Function

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("TaxGroupListForm.aspx")
    End Sub

    ''' <summary>
    ''' JavaScriptStringEncode escapes the texts so they fit inside the single-quoted arguments of
    ''' the client-side AlertMessage call. Because the script key is always "Alert", a second call
    ''' in the same request does not register a second block.
    ''' </summary>
    Private Sub ShowPopupMessage(message As String, messageHeading As String)
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(System.Web.UI.Page), "Alert", "AlertMessage('" & System.Web.HttpUtility.JavaScriptStringEncode(message) & "', '" & System.Web.HttpUtility.JavaScriptStringEncode(messageHeading) & "');", True)
    End Sub
    ''' <summary>
    ''' Unlike LoadData, this runs on a postback, so it has to clear the session code itself before
    ''' putting the page into new-record mode.
    ''' </summary>
    Protected Sub btnAddNew_Click(sender As Object, e As EventArgs) Handles btnAddNew.Click
        'clear fields and flags so it will do as new transaction.
        Session("code") = ""
        ClearFields()
        EnableFields(True)

        btnEdit.Visible = False
        btnPost.Visible = True
        btnCancel.Visible = True
        btnPrint.Visible = False
        btnAddNew.Visible = False
        txtCode.Focus()
    End Sub

End Class
