' Sends the PDF named by the virtual path in Session("pagePrint") inline to the browser, then
' deletes it from disk. Any error sends control to the GoOn label, which registers a script that
' closes the browser window.
Imports System.IO
Imports System.Web.UI
Public Class DisplayPrintForm
    Inherits System.Web.UI.Page

    Protected ReadOnly Property PdfFileToDisplay() As String
        Get
            ' ViewState is checked before the request. When neither holds a value, ViewState is
            ' set to an empty string and an ArgumentException is thrown.
            Dim param As Object = ViewState("PdfFileToDisplay")
            If param Is Nothing Then param = Request("PdfFileToDisplay")

            If param Is Nothing Then
                param = String.Empty
                ViewState("PdfFileToDisplay") = String.Empty
                Throw New ArgumentException("Invalid access to this page.", New Exception("No PdfFileToDisplay found."))
            End If
            Return param
        End Get
    End Property

    Private Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Dim cPdfFileToDisplay As String = Session("pagePrint")
        Dim filePath As String = Server.MapPath(cPdfFileToDisplay)

        ' From here on, the missing-file exception and any later runtime error jump to GoOn
        ' instead of reaching the user.
        On Error GoTo GoOn
        If Not File.Exists(filePath) Then
            Throw New ArgumentException("File " & filePath & " not found.", New Exception("Pdf File not found."))
        End If


        ' Buffering is turned off and all prior output and headers are cleared, so the browser
        ' receives only the PDF bytes with the inline disposition.
        Response.BufferOutput = False
        Response.Charset = String.Empty
        Response.Clear()
        Response.ClearContent()
        Response.ClearHeaders()
        Response.ContentType = "application/pdf"
        Response.AppendHeader("content-disposition", "inline; filename=PdfFile.pdf")

        Response.WriteFile(filePath)
        ' Once the file is deleted, a repeat request for the same path fails the File.Exists check
        ' and ends at GoOn.
        File.Delete(filePath)
        Response.Flush()
        Response.Close()

        Response.End()
        Exit Sub

GoOn:

        ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "close", "window.close();", True)
    End Sub

End Class
