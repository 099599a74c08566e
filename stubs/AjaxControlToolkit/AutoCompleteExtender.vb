' Stand-in for the AjaxControlToolkit library, written from BeldeTix's callers (not the real toolkit):
' while the user types in the target text box, the browser posts {prefixText, count[, contextKey]}
' as JSON to ServicePath/ServiceMethod (the page itself where ServicePath is empty) and lists the
' answers under the box. Picking one writes its value (its text where it has none) into the box.
Imports System.Collections.Generic
Imports System.Web.Script.Serialization

Namespace AjaxControlToolkit

    Public Class AutoCompleteExtender
        Inherits ExtenderBase

        Public Property ServicePath As String = ""
        Public Property ServiceMethod As String = ""
        Public Property MinimumPrefixLength As Integer = 3
        Public Property CompletionSetCount As Integer = 10
        Public Property CompletionInterval As Integer = 1000
        Public Property CompletionListCssClass As String = ""
        Public Property UseContextKey As Boolean
        Public Property ContextKey As String = ""

        ' One list entry carrying a display text and a value, as a JSON pair {"First":text,"Second":value}.
        Public Shared Function CreateAutoCompleteItem(text As String, value As String) As String
            Return New JavaScriptSerializer().Serialize(New Dictionary(Of String, String) From {{"First", text}, {"Second", value}})
        End Function

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            RegisterCall("ac", New Dictionary(Of String, Object) From {
                {"t", ClientIdOf(TargetControlID)},
                {"path", If(String.IsNullOrEmpty(ServicePath), "", ResolveUrl(ServicePath))},
                {"method", ServiceMethod}, {"min", MinimumPrefixLength}, {"count", CompletionSetCount},
                {"delay", CompletionInterval}, {"css", CompletionListCssClass},
                {"useKey", UseContextKey}, {"key", ContextKey}})
        End Sub

    End Class

End Namespace
