' Stand-in for the Crystal Reports runtime, written from BeldeTix's callers (not the real runtime):
' the viewer shows the report's data as HTML tables, the report and each subreport that is not
' suppressed: its name as caption, a header row of column names, then one row per data row.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine

Namespace CrystalDecisions.Web

    Public Class CrystalReportViewer
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Public Property ReportSource As Object

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            Dim report = TryCast(ReportSource, ReportDocument)
            If report IsNot Nothing Then RenderReport(writer, report)
        End Sub

        Private Sub RenderReport(writer As HtmlTextWriter, report As ReportDocument)
            writer.RenderBeginTag(HtmlTextWriterTag.Table)
            writer.RenderBeginTag(HtmlTextWriterTag.Caption)
            writer.WriteEncodedText(report.Title())
            writer.RenderEndTag()
            If report.Data IsNot Nothing Then
                writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                For Each col As DataColumn In report.Data.Columns
                    writer.RenderBeginTag(HtmlTextWriterTag.Th)
                    writer.WriteEncodedText(col.ColumnName)
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
                For Each row As DataRow In report.Data.Rows
                    writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                    For Each value In row.ItemArray
                        writer.RenderBeginTag(HtmlTextWriterTag.Td)
                        writer.WriteEncodedText(Convert.ToString(value))
                        writer.RenderEndTag()
                    Next
                    writer.RenderEndTag()
                Next
            End If
            writer.RenderEndTag()
            For Each sro In report.VisibleSubreports()
                RenderReport(writer, sro.OpenSubreport(sro.SubreportName))
            Next
        End Sub
    End Class

End Namespace
