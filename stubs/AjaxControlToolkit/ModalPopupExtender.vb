' Stand-in for the AjaxControlToolkit library, written from BeldeTix's callers (not the real toolkit):
' the popup panel is hidden unless Show() was called in this request or the target is clicked;
' the OK and Cancel controls hide it again in the browser.
Imports System.Collections.Generic
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace AjaxControlToolkit

    Public Class ModalPopupExtender
        Inherits ExtenderBase

        Private shown As Boolean

        Public Property PopupControlID As String = ""
        Public Property BackgroundCssClass As String = ""
        Public Property OkControlID As String = ""
        Public Property CancelControlID As String = ""
        Public Property DropShadow As Boolean

        Public Sub Show()
            shown = True
        End Sub

        Public Sub Hide()
            shown = False
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            Dim popup As Control = FindById(PopupControlID)
            If TypeOf popup Is WebControl Then
                DirectCast(popup, WebControl).Style("display") = "none"
            ElseIf TypeOf popup Is HtmlControl Then
                DirectCast(popup, HtmlControl).Style("display") = "none"
            End If
            RegisterCall("modal", New Dictionary(Of String, Object) From {
                {"p", ClientIdOf(PopupControlID)}, {"t", ClientIdOf(TargetControlID)},
                {"ok", ClientIdOf(OkControlID)}, {"cancel", ClientIdOf(CancelControlID)},
                {"bg", BackgroundCssClass}, {"shadow", DropShadow}, {"show", shown}})
        End Sub

    End Class

End Namespace
