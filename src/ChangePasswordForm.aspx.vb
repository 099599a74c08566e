Imports System.Web.UI.WebControls
Imports QCore
Imports VBDBHelper
Imports MySql.Data.MySqlClient
''' <summary>
''' This page checks two password entries against each other and stores the new password, encrypted,
''' on the signed-in user's row.
''' </summary>
Public Class ChangePasswordForm
    Inherits System.Web.UI.Page

    Private Sub ChangePasswordForm_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitiatePageDisplay("Change Password Form")
    End Sub

    ''' <summary>
    ''' A visitor with no usercd in session is sent to the login page. Otherwise the master page's
    ''' name, branch and module labels are filled from session values and the title.
    ''' </summary>
    Sub InitiatePageDisplay(ByVal mTitle As String)
        If Session("usercd") = Nothing Then
            Response.Redirect("~/LoginForm.aspx")
        End If
        Dim lbl As New Label
        lbl = DirectCast(Page.Master.FindControl("lblName"), Label)
        lbl.Text = Session("usernm")
        lbl = DirectCast(Page.Master.FindControl("lblBranch"), Label)
        lbl.Text = Session("brnme")
        lbl = DirectCast(Page.Master.FindControl("lblModule"), Label)
        lbl.Text = mTitle
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response.Redirect("default.aspx")
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim obj As New BasePage
        Dim sqlStr As String = ""

        ' The checks run in order and stop at the first failure. Each one compares trimmed text,
        ' so leading and trailing spaces never become part of the stored password.
        If Trim(TxtNewPassword.Text) = "" Then
            LblNote.Text = "Please enter a new password"
        ElseIf Trim(TxtRePassword.Text) = "" Then
            LblNote.Text = "Please re enter the new password"
        ElseIf Trim(TxtRePassword.Text) <> Trim(TxtNewPassword.Text) Then
            ' Both boxes are cleared on a mismatch, so the user has to retype both.
            TxtNewPassword.Text = ""
            TxtRePassword.Text = ""
            LblNote.Text = "Password did not match. Please re enter a new password."
        ElseIf Regex.IsMatch(Trim(TxtNewPassword.Text), "[^A-Za-z0-9$]") Then
            LblNote.Text = "Password can only accept Alpha and Numeric values."

        Else
            ' Both values are escaped with MySqlHelper.EscapeString before being placed inside
            ' quoted literals. MySQL's aes_encrypt encrypts the password on the server with the
            ' given key string.
            sqlStr = "Update Users set    pswrd = aes_encrypt('" & MySqlHelper.EscapeString(Trim(TxtNewPassword.Text)) & "','YOUR_ENCRYPTION_KEY') Where usercd= '" & MySqlHelper.EscapeString(Trim(Session("usercd"))) & "'"
            ' The update returns no row count, so the redirect below follows whether or not any
            ' user row matched.
            obj.RunSQL(sqlStr, Session("dbName"))
            Response.Redirect("default.aspx")
        End If
    End Sub

End Class
