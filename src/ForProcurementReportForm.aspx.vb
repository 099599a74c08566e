Imports System.Data
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

''' <summary>
''' On load, fills the procurement report with rows from the query text held in session, writes it
''' to a PDF in Uploads and sends the user to the print page.
''' </summary>
Public Class ForProcurementReportForm
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Trim(Session("usercd")) = "" Then
            Response.Redirect("../LoginForm.aspx")
        End If

        Dim ObjBase As New BasePage
        Dim dt As New DataTable
        Dim Con As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim report As New ForProcurementReport
        Try


        ' Runs the query text stored under "query" against the session's database. The columns it
        ' returns must match the fields the report expects.
        dt = ObjBase.GetSQLQuery(Session("query"), Session("dbName"))

        report.SetDataSource(dt)
        CrystalReportViewer1.ReportSource = report

        Dim crSections As Sections
        Dim crSection As Section
        Dim crSubreportObject As SubreportObject

        'Export as PDF
        Dim DiskOpts As New DiskFileDestinationOptions
        Dim PdfOptions As New PdfRtfWordFormatOptions
        ' The file name is the user code plus a timestamp to the second, which keeps PDFs from
        ' different users apart.
        Dim filename As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")

        DiskOpts.DiskFileName = Server.MapPath("~/Uploads/" & filename & ".pdf")
        With report.ExportOptions
            .ExportDestinationType = ExportDestinationType.DiskFile
            .ExportFormatType = ExportFormatType.PortableDocFormat
            .DestinationOptions = DiskOpts
            .FormatOptions = PdfOptions
        End With
        report.Export()

        ' Set only after Export returns, so a failed export leaves the previous pagePrint value in
        ' place.
        Session("pagePrint") = "~/Uploads/" & filename & ".pdf"
        Finally
            ' The report is released even if the query or export throws.
            report.Close()
            report.Dispose()
        End Try
        ' This is outside the Try, so the redirect happens only when the export succeeded.
        Response.Redirect("DisplayPrintForm.aspx")

    End Sub

End Class
