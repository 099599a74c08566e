' Runs the GRPOReport stored procedure with a date range, document type and status from the
' session, loads the first result table into a GRPOListReport and exports it as a PDF under
' ~/Uploads. Page_Load does all of this, stores the PDF's virtual path in Session("pagePrint") and
' then redirects to the print display page.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext

Imports MySql.Data.MySqlClient

Imports System.Web.UI.WebControls.Expressions
Imports System.Web.Services

Imports CrystalDecisions
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class GRPOReport1
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Redirect ends the response here, so a session with a missing or blank user code never
        ' reaches the database steps.
        If Trim(Session("usercd")) = "" Then
            Response.Redirect("../LoginForm.aspx")
        End If

        Dim clsBase As New BasePage
        Dim dtlResult As New DataTable
        Dim mycon As New MySqlConnection
        Dim mycmd As New MySqlCommand
        Dim mydataadap As New MySqlDataAdapter
        Dim dataset As New DataSet

        Dim rptDocument As New GRPOListReport

        mycon = clsBase.GetConnection(LCase(Session("dbName")))
        mycon.Open()
        Try

        mycmd.Connection = mycon
        mycmd.CommandText = "GRPOReport"
        mycmd.CommandType = CommandType.StoredProcedure

        mycmd.Parameters.AddWithValue("vdtFrom", Session("dtFrom"))
        mycmd.Parameters.AddWithValue("vdtTo", Session("dtTo"))
        mycmd.Parameters.AddWithValue("vdocType", Session("docType"))
        mycmd.Parameters.AddWithValue("vStatus", Session("status"))

    
        ' The timeout is in seconds, so the procedure gets up to six minutes.
        mycmd.CommandTimeout = 360
        mydataadap = New MySqlDataAdapter(mycmd)
        mydataadap.Fill(dataset)

        ' Fill creates a table for each result set; if the procedure returns none, Tables(0)
        ' throws before anything is exported.
        dtlResult = dataset.Tables(0)
        rptDocument.SetDataSource(dtlResult)
        CrystalReportViewer1.ReportSource = rptDocument

        Dim strDocName, strDateTime As String
        Dim DiskOpts As New DiskFileDestinationOptions
        Dim vFormatPDFOpts As New PdfRtfWordFormatOptions

        ' The stamp is 14 digits and HH is the 24-hour hour, so user U01 at 14:05:09 gets a name
        ' ending in 140509.
        strDateTime = Format(Now(), "yyyyMMddHHmmss")
        ' One user exporting twice within the same second produces the same file name.
        strDocName = Session("usercd") & strDateTime

        DiskOpts.DiskFileName = Server.MapPath("~/Uploads/" & strDocName & ".pdf")

        With rptDocument.ExportOptions
            .ExportDestinationType = ExportDestinationType.DiskFile
            .ExportFormatType = ExportFormatType.PortableDocFormat
            .DestinationOptions = DiskOpts
            .FormatOptions = vFormatPDFOpts
        End With
        rptDocument.Export()

        'write code for print preview
        Session("pagePrint") = "~/Uploads/" & strDocName & ".pdf"
        Finally
            ' Runs even when a step above throws, so the connection and report are released either
            ' way.
            mycon.Close()
            rptDocument.Close()
            rptDocument.Dispose()
        End Try
        ' Reached only when the Try block finished without an exception.
        Response.Redirect("~/Reports/DisplayPrintForm.aspx")
    End Sub
End Class
