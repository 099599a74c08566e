' Stand-in for the Crystal Reports runtime, written from BeldeTix's callers (not the real runtime):
' the PDF export, handed on to the PDFsharp package.
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Namespace CrystalDecisions.CrystalReports.Engine

    ''' <summary>Writes a report's lines to A4 pages, the first line (the title) in bold.</summary>
    Friend Module PdfExport
        Private ReadOnly FontLock As New Object
        Private Const Margin As Double = 40, LineHeight As Double = 14

        Friend Sub Write(fileName As String, lines As List(Of String))
            SyncLock FontLock
                ' PDFsharp finds no system fonts on Linux; its fail-safe resolver embeds a font it ships.
                If GlobalFontSettings.FontResolver Is Nothing Then
                    GlobalFontSettings.FontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
                End If
            End SyncLock
            Dim font As New XFont("Arial", 10), titleFont As New XFont("Arial", 14, XFontStyleEx.Bold)
            Dim doc As New PdfDocument()
            doc.Info.Title = lines(0)
            Dim page As PdfPage = Nothing, gfx As XGraphics = Nothing, y As Double
            For i = 0 To lines.Count - 1
                If gfx Is Nothing OrElse y > page.Height.Point - Margin Then
                    If gfx IsNot Nothing Then gfx.Dispose()
                    page = doc.AddPage()
                    gfx = XGraphics.FromPdfPage(page)
                    y = Margin
                End If
                If lines(i) <> "" Then
                    gfx.DrawString(lines(i), If(i = 0, titleFont, font), XBrushes.Black, New XPoint(Margin, y), XStringFormats.TopLeft)
                End If
                y += If(i = 0, 2 * LineHeight, LineHeight)
            Next
            gfx.Dispose()
            doc.Save(fileName)
        End Sub
    End Module

End Namespace
