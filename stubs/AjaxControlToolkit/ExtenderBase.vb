' Stand-in for the AjaxControlToolkit library, written from BeldeTix's callers (not the real toolkit):
' the base of the four extenders. It renders no markup of its own; each extender hands its
' settings to the small client script in ToolkitScript.js.
Imports System.Collections.Generic
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Web.UI

Namespace AjaxControlToolkit

    Public MustInherit Class ExtenderBase
        Inherits Control

        Private Shared ReadOnly Library As String = LoadLibrary()

        Public Property TargetControlID As String = ""

        Private Shared Function LoadLibrary() As String
            Using reader As New StreamReader(GetType(ExtenderBase).Assembly.GetManifestResourceStream("AjaxControlToolkit.ToolkitScript.js"))
                Return reader.ReadToEnd()
            End Using
        End Function

        ' Finds a control by its server ID from this extender's naming container outwards.
        Protected Function FindById(id As String) As Control
            If String.IsNullOrEmpty(id) Then Return Nothing
            Dim container As Control = NamingContainer
            Do While container IsNot Nothing
                Dim found As Control = container.FindControl(id)
                If found IsNot Nothing Then Return found
                container = container.NamingContainer
            Loop
            Return Nothing
        End Function

        Protected Function ClientIdOf(id As String) As String
            Dim found As Control = FindById(id)
            If found Is Nothing Then Return If(id, "")
            Return found.ClientID
        End Function

        ' Registers "ajt.<func>(<options as JSON>);" after the library, through the ScriptManager where
        ' the page has one so that it also runs after an UpdatePanel's partial postback.
        Protected Sub RegisterCall(func As String, options As Dictionary(Of String, Object))
            Dim js As String = "ajt." & func & "(" & New JavaScriptSerializer().Serialize(options) & ");"
            Register("AjaxControlToolkit", Library)
            Register(UniqueID, js)
        End Sub

        Private Sub Register(key As String, js As String)
            If ScriptManager.GetCurrent(Page) IsNot Nothing Then
                ScriptManager.RegisterStartupScript(Page, GetType(ExtenderBase), key, js, True)
            Else
                Page.ClientScript.RegisterStartupScript(GetType(ExtenderBase), key, js, True)
            End If
        End Sub

    End Class

End Namespace
