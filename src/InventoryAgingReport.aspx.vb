' Runs the InventoryAgingReport stored procedure for the warehouse, item group and branch code
' kept in the session, fills a CRInventoryAging document from the first result table and exports
' it to a PDF under ~/Uploads. Page_Load does all of this, records the PDF's virtual path in
' Session("pagePrint") and redirects to DisplayPrintForm.aspx.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls.Expressions
Imports System.Web.Services

Imports CrystalDecisions
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class InventoryAgingReport
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing or blank user code sends the browser to the login page and ends the response
        ' before any query runs.
        If Trim(Session("usercd")) = "" Then
            Response.Redirect("../LoginForm.aspx")
        End If

        Dim clsBase As New BasePage
        Dim dtlResult As New DataTable
        Dim mycon As New MySql.Data.MySqlClient.MySqlConnection
        Dim mycmd As New MySql.Data.MySqlClient.MySqlCommand
        Dim mydataadap As New MySql.Data.MySqlClient.MySqlDataAdapter
        Dim dataset As New DataSet

        Dim rptDocument As New CRInventoryAging

        ' The session database name is lowercased first, so "Main" and "main" pass the same name
        ' to GetConnection.
        mycon = clsBase.GetConnection(LCase(Session("dbName")))
        mycon.Open()
        Try

        mycmd.Connection = mycon
        mycmd.CommandText = "InventoryAgingReport"
        mycmd.CommandType = CommandType.StoredProcedure

        mycmd.Parameters.AddWithValue("vwarehouse", Session("vwarehouse"))
        mycmd.Parameters.AddWithValue("vitemgrp", Session("vitemgrp"))
        mycmd.Parameters.AddWithValue("vbrcode", Session("brcode"))

        ' Six minutes, since the command timeout is given in seconds.
        mycmd.CommandTimeout = 360
        mydataadap = New MySql.Data.MySqlClient.MySqlDataAdapter(mycmd)
        mydataadap.Fill(dataset)

        dtlResult = dataset.Tables(0)
        rptDocument.SetDataSource(dtlResult)
        CrystalReportViewer2.ReportSource = rptDocument


        Dim strDocName, strDateTime As String
        Dim DiskOpts As New DiskFileDestinationOptions
        Dim vFormatPDFOpts As New PdfRtfWordFormatOptions

        ' The stamp is 14 digits and HH is the 24-hour hour, so 14:05:09 ends the name with
        ' 140509.
        strDateTime = Format(Now(), "yyyyMMddHHmmss")
        strDocName = Session("usercd") & strDateTime

        DiskOpts.DiskFileName = Server.MapPath("~/Uploads/" & strDocName & ".pdf")

        With rptDocument.ExportOptions
            .ExportDestinationType = ExportDestinationType.DiskFile
            .ExportFormatType = ExportFormatType.PortableDocFormat
            .DestinationOptions = DiskOpts
            .FormatOptions = vFormatPDFOpts
        End With
        ' Export must follow SetDataSource and the export options above, because it writes the PDF
        ' from the filled report to the configured file.
        rptDocument.Export()

        'write code for print preview
        Session("pagePrint") = "~/Uploads/" & strDocName & ".pdf"
        Finally
            mycon.Close()
            rptDocument.Close()
            rptDocument.Dispose()
        End Try
        ' Relative URL, so DisplayPrintForm.aspx is resolved in this page's own folder.
        Response.Redirect("DisplayPrintForm.aspx")
    End Sub

End Class
