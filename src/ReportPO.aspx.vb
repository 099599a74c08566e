' Builds the purchase order report as a PDF and sends the user to DisplayPrintForm.aspx. Page_Load
' takes the database name, date range, document type and status from Session, runs the
' PurchaseOrder_Report procedure, and binds its first result table to a CRPurchaseOrderReport. The
' report is attached to CrystalReportViewer1 and exported under ~/Uploads, and the file's virtual
' path goes into Session("pagePrint"). The Finally block closes the connection and disposes the
' report whether or not the export succeeds.
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Public Class ReportPO
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' If the user code is blank or missing, Redirect sends the visitor to login and ends the
        ' response.
        If VB.Trim(Session("usercd")) = "" Then
            Response.Redirect("../LoginForm.aspx")
        End If

        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim conn As New MySqlConnection
        Dim mySqlComm As New MySqlCommand
        Dim mySqlDA As New MySqlDataAdapter
        Dim mySqlDS As New DataSet
        Dim rptname As New CRPurchaseOrderReport
        Dim crSection As Section
        Dim crDetailSection As Section
        Dim crSubreportObject As SubreportObject

        ' BasePage receives the lowercased database name and returns an unopened connection, which
        ' is opened here.
        conn = bp.GetConnection(VB.LCase(Session("dbName")))
        conn.Open()
        Try
        mySqlComm.Connection = conn
        mySqlComm.CommandText = "PurchaseOrder_Report"
        mySqlComm.CommandType = CommandType.StoredProcedure
        mySqlComm.Parameters.AddWithValue("vdtFrom", Session("txtFromDate"))
        mySqlComm.Parameters.AddWithValue("vdtTo", Session("txtToDate"))
        mySqlComm.Parameters.AddWithValue("vdocType", Session("cboDocType"))
        mySqlComm.Parameters.AddWithValue("vStatus", Session("cboStatus"))

        ' 360 seconds gives the procedure six minutes before the command fails.
        mySqlComm.CommandTimeout = 360

        mySqlDA = New MySqlDataAdapter(mySqlComm)
        mySqlDA.Fill(mySqlDS)
        ' The connection closes right after Fill because the report reads only the DataTable.
        conn.Close()
        dt = mySqlDS.Tables(0)
        rptname.SetDataSource(dt)

        CrystalReportViewer1.ReportSource = rptname

        'Export Report to PDF Format'
        Dim myddo As New DiskFileDestinationOptions
        Dim exOpts As ExportOptions
        Dim pdfOpts As New PdfRtfWordFormatOptions

        Dim reportfilename As String
        ' HH is the 24-hour clock: user u1 at 14:05:09 gives u1, then yyyyMMdd, then 140509.
        reportfilename = Session("usercd") & VB.Format(Now(), "yyyyMMddHHmmss")
        ' The PDF is written to the physical path under ~/Uploads that MapPath returns.
        myDDO.DiskFileName = Server.MapPath("~/Uploads/" & reportfilename & ".pdf")

        exOpts = rptname.ExportOptions
        With exOpts
            .ExportDestinationType = ExportDestinationType.DiskFile
            .ExportFormatType = ExportFormatType.PortableDocFormat
            .DestinationOptions = myDDO
            .FormatOptions = pdfOpts
        End With
        rptname.Export()

        ' The display page receives the virtual path.
        Session("pagePrint") = "~/Uploads/" & reportfilename & ".pdf"
        Finally
            conn.Close()
            rptname.Close()
            rptname.Dispose()
        End Try
        ' If export throws, Finally runs and this redirect is skipped.
        Response.Redirect("DisplayPrintForm.aspx")
    End Sub

End Class
