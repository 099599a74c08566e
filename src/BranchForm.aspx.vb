' Views, edits or adds one branch, depending on Session("code") as set by BranchListForm. An empty
' code opens blank, editable fields. Otherwise the record is loaded read-only and the Edit button
' unlocks it. Save validates the fields, then inserts or updates according to the same session
' value. It then either resets the form for another entry or returns to the list. The code box
' stays disabled while an existing branch is edited, and ValidateFields relies on that state to
' decide whether to check for duplicate codes.
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient

Public Class BranchForm
    Inherits System.Web.UI.Page


    Private Sub BranchForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Branch Details")
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'LoadData
        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("BranchListForm.aspx")
    End Sub

    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If

        Dim lblName As New Label()
        lblName = Page.Master.FindControl("lblName")
        lblName.Text = Session("usernm")
        lblName = Page.Master.FindControl("lblBranch")
        lblName.Text = Session("brnme")
        lblName = Page.Master.FindControl("lblDepartment")
        lblName.Text = Session("departmentName")
        lblName = Page.Master.FindControl("lblModule")
        lblName.Text = mTitle
    End Sub

    Public Sub LoadData()
        If Session("code") = "" Then
            ClearFields()
            EnableFields(True)
            btnEdit.Visible = False
            btnSave.Visible = True
            btnCancel.Visible = True
        Else

            EnableFields(False)
            ' The code box is filled before ViewData runs, because ViewData reads its key from
            ' that box.
            txtCode.Text = Session("code")
            txtCode.Enabled = False
            ViewData()
            btnEdit.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = True
        End If
    End Sub

    Sub ViewData()
        Dim BP As New BasePage()
        Dim dt As New DataTable()
        Dim sql As String = ""

        sql = "select brCode, " & _
              "       brNme, " & _
              "       Type From branch Where brCode='" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "'"
        dt = BP.GetSQLQuery(sql, Session("dbName"))

        ' Only the first matching row is used. With no row, the name and type keep their current
        ' values.
        For Each Row In dt.Rows
            txtName.Text = Row("brNme")
            cboType.SelectedValue = Row("Type")
            Exit For
        Next
    End Sub

    Sub ClearFields()
        txtCode.Text = ""
        txtName.Text = ""
        ' An index of -1 leaves no type selected, which ValidateFields reports as a missing type.
        cboType.SelectedIndex = -1
    End Sub

    Sub EnableFields(ByVal mEnable As Boolean)
        txtCode.Enabled = mEnable
        txtName.Enabled = mEnable
        cboType.Enabled = mEnable
    End Sub

    Protected Sub btnEdit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEdit.Click
        EnableFields(True)
        ' The code stays locked while editing, so the saved code equals the session key. It also
        ' makes ValidateFields skip its duplicate check.
        txtCode.Enabled = False
        btnEdit.Visible = False
        btnSave.Visible = True
    End Sub

    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        If ValidateFields() = True Then
            Dim sql As String = ""
            Dim BP As New BasePage()
            ' An empty session code means a new branch and takes the insert path; otherwise the
            ' record is updated.
            If Session("code") = "" Then
                sql = "Insert Into Branch ( " & _
                                   "brCode, " & _
                                   " brnMe, " & _
                                   " type " & _
                                   " ) Values ( " & _
                                   " '" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "', " & _
                                   " '" & MySqlHelper.EscapeString(Trim(txtName.Text)) & "', " & _
                                   " '" & MySqlHelper.EscapeString(cboType.SelectedValue) & "' " & _
                                   " ) "
            Else
                ' The Where clause matches on the session code, the key the record was opened
                ' with, rather than on the text box.
                sql = "Update Branch set    brCode= '" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "',    brnMe = '" & MySqlHelper.EscapeString(Trim(txtName.Text)) & "',    type = '" & MySqlHelper.EscapeString(cboType.SelectedValue) & "' Where brCode= '" & MySqlHelper.EscapeString(Trim(Session("code"))) & "'"
            End If

            BP.RunSQL(sql, Session("dbName"))

            ' The default button is No. Yes keeps the user on this page for a fresh entry, while
            ' No returns to the list.
            If MsgBox("Record Successfully Saved!" + vbCrLf + "Do you want to add new record?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, "Saved!") = MsgBoxResult.Yes Then

                ' Clearing the session code makes the next save an insert instead of another
                ' update of this record.
                Session("code") = ""
                ClearFields()
                EnableFields(True)
                btnEdit.Visible = False
                btnSave.Visible = True
                btnCancel.Visible = True
            Else
                Response.Redirect("BranchListForm.aspx")
            End If
        End If
    End Sub

    Function ValidateFields() As Boolean
        ' Checks run in order. The first failure shows a message, focuses the offending control
        ' and returns False.
        If Trim(txtCode.Text) = "" Then
            Call MsgBox("Please enter a code.", MsgBoxStyle.Exclamation, "No Code")

            txtCode.Focus()
            Return False
        End If

        If Trim(txtName.Text) = "" Then
            Call MsgBox("Please enter a Name.", MsgBoxStyle.Exclamation, "No Name")

            txtName.Focus()
            Return False
        End If

        If cboType.SelectedIndex = -1 Then
            Call MsgBox("Please select a Type.", MsgBoxStyle.Exclamation, "No Type")

            cboType.Focus()
            Return False
        End If

        Dim dt As New DataTable()
        Dim BP As New BasePage()
        Dim sql As String = ""

        ' The enabled code box marks a new branch. Entering a code such as A1 that already exists
        ' blocks the insert, while edits skip this check.
        If txtCode.Enabled = True Then
            sql = "select brCode, " & _
                      "       brNme, " & _
                      "       Type From branch Where brCode='" & MySqlHelper.EscapeString(Trim(txtCode.Text)) & "'"
            dt = BP.GetSQLQuery(sql, Session("dbName"))

            If dt.Rows.Count > 0 Then
                Call MsgBox("Code already exists", MsgBoxStyle.Exclamation, "Code exists")

                txtCode.Focus()
                Return False
            End If
        End If

        Return True
    End Function
End Class
