' Stand-in for the AjaxControlToolkit library, written from BeldeTix's callers (not the real toolkit):
' a small date picker under the target text box that writes the picked date in Format.
Imports System.Collections.Generic

Namespace AjaxControlToolkit

    Public Class CalendarExtender
        Inherits ExtenderBase

        Public Property Format As String = "MM/dd/yyyy"

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            RegisterCall("cal", New Dictionary(Of String, Object) From {{"t", ClientIdOf(TargetControlID)}, {"f", Format}})
        End Sub

    End Class

End Namespace
