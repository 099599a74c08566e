Imports System.Data
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
''' <summary>
''' On every load, runs the delivery list procedure for a date range held in session, exports the
''' bound report to a PDF in Uploads and then redirects to the print page.
''' </summary>
Public Class DeliveryReport
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Trim(Session("usercd")) = "" Then
            Response.Redirect("../LoginForm.aspx")
            ' Return stops the report from running for a user with no session.
            Return
        End If

        Dim ObjBase As New BasePage
        Dim dt As New DataTable
        Dim Con As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim report As New DeliveryListReport
        Dim crSections As Sections
        Dim crSection As Section
        Dim crSubreportObject As SubreportObject
        Con = ObjBase.GetConnection(LCase(Session("dbName")))
        ' The file name is built before the Try so it can still be used after the Finally block,
        ' when pagePrint is set.
        Dim filename As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
        Try
        Con.Open()

        cmd.Connection = Con
        cmd.CommandText = "DeliveryListReport"
        cmd.CommandType = CommandType.StoredProcedure
        ' The date range comes from session values stored by the page that sends the user here.
        ' This page has no inputs of its own.
        cmd.Parameters.AddWithValue("vdtFrom", Session("vdtFrom"))
        cmd.Parameters.AddWithValue("vdtTo", Session("vdtTo"))
        cmd.CommandTimeout = 360

        da = New MySqlDataAdapter(cmd)
        da.Fill(ds)

        dt = ds.Tables(0)
        report.SetDataSource(dt)
        CrystalReportViewer1.ReportSource = report


        'Export as PDF
        Dim DiskOpts As New DiskFileDestinationOptions
        Dim PdfOptions As New PdfRtfWordFormatOptions

        DiskOpts.DiskFileName = Server.MapPath("~/Uploads/" & filename & ".pdf")
        With report.ExportOptions
            .ExportDestinationType = ExportDestinationType.DiskFile
            .ExportFormatType = ExportFormatType.PortableDocFormat
            .DestinationOptions = DiskOpts
            .FormatOptions = PdfOptions
        End With
        report.Export()
        Finally
            ' The connection and the report are released whether or not the query or export
            ' throws. On success, the code then continues to the redirect below.
            Con.Close()
            Con.Dispose()
            report.Close()
            report.Dispose()
        End Try


        ' This is reached only when no exception occurred, so pagePrint always points to a PDF
        ' that was written.
        Session("pagePrint") = "~/Uploads/" & filename & ".pdf"
        Response.Redirect("~/Reports/DisplayPrintForm.aspx")
    End Sub

End Class
