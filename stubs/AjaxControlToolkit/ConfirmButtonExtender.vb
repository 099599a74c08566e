' Stand-in for the AjaxControlToolkit library, written from BeldeTix's callers (not the real toolkit):
' the target button asks confirm(ConfirmText) and posts back only when the user agrees.
Imports System.Collections.Generic

Namespace AjaxControlToolkit

    Public Class ConfirmButtonExtender
        Inherits ExtenderBase

        Public Property ConfirmText As String = ""

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            RegisterCall("confirm", New Dictionary(Of String, Object) From {{"t", ClientIdOf(TargetControlID)}, {"text", ConfirmText}})
        End Sub

    End Class

End Namespace
