' While a user is logged in, the page reloads itself one minute before the session would expire,
' so each reload renews the session.
Imports System.Web.UI

Partial Public Class KeepSessionAlive
    Inherits System.Web.UI.Page

    Protected WindowStatusText As String = ""
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

        Dim sessionTimeoutMinutes As Double = Session.Timeout
        If Trim(Session.Item("usercd")) <> "" Then
            ' For example, a 20-minute timeout gives 1140 seconds. The ticks value makes each
            ' refresh URL unique.
            Me.MetaRefresh.Attributes("content") = Convert.ToString(CDbl((sessionTimeoutMinutes * 60.0)) - (60.0)) + ";url=KeepSessionAlive.aspx?q=" + DateTime.Now.Ticks.ToString()
            WindowStatusText = "Last refresh " + DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString()
        End If

    End Sub
End Class
