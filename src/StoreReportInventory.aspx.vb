' Builds the store inventory report for the logged-in user and hands it off as a PDF for printing.
' It runs a stored procedure with the date, item and warehouse filters held in Session, then binds
' the first result table to the report and the viewer. It exports the report to a file under
' Uploads, stores that path in Session and redirects to the print display page.
Imports System.Web.UI
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports QCore
Imports System.Data

Public Class StoreReportInventory
    Inherits Page

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load


        If Trim(Session("usercd")) = "" Then
            Response.Redirect("../LoginForm.aspx")
        End If

        Dim bp As New BasePage
        Dim ds As New DataTable
        Dim Conn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim dsx As New DataSet
        Dim rpt As New CRStoreInventoryReport


        ' The connection opens before Try, so the Finally below runs only after the open has
        ' succeeded.
        Conn = bp.GetConnection(LCase(Session("dbName")))
        Conn.Open()
        Try

        cmd.Connection = Conn
        cmd.CommandText = "StoreInventoryReport"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.AddWithValue("vdtFrom", Session("txtFromDate"))
        cmd.Parameters.AddWithValue("vitmcd", Session("vitmcd"))
        cmd.Parameters.AddWithValue("vwrhse", Session("vwrhse"))

        ' Allows the procedure up to 360 seconds.
        cmd.CommandTimeout = 360
        da = New MySqlDataAdapter(cmd)
        da.Fill(dsx)
        ds = dsx.Tables(0)
    

        rpt.SetDataSource(ds)
        CrystalReportViewer2.ReportSource = rpt

        'Exports .pdf file to Uploads directory
        Dim CrExportOptions As ExportOptions
        Dim CrDiskFileDestinationOptions As New DiskFileDestinationOptions()
        Dim CrFormatTypeOptions As New PdfRtfWordFormatOptions()

        ' The name is the user code followed by a yyyyMMddHHmmss stamp, so names differ for one
        ' user only down to the second.
        Dim strOutputFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")

        CrDiskFileDestinationOptions.DiskFileName = Server.MapPath("~/Uploads/" & strOutputFileName & ".pdf")

        CrExportOptions = rpt.ExportOptions
        With CrExportOptions
            .ExportDestinationType = ExportDestinationType.DiskFile
            .ExportFormatType = CrystalDecisions.[Shared].ExportFormatType.PortableDocFormat
            .DestinationOptions = CrDiskFileDestinationOptions
            .FormatOptions = CrFormatTypeOptions

        End With
        rpt.Export()

        'Open dialog for printing
        Session("pagePrint") = "~/Uploads/" & strOutputFileName & ".pdf"
        Finally
            ' The connection and report are released even when the query or export fails. In that
            ' case the exception carries on past Finally and the redirect below is skipped.
            Conn.Close()
            rpt.Close()
            rpt.Dispose()
        End Try
        Response.Redirect("DisplayPrintForm.aspx")
    End Sub
End Class
