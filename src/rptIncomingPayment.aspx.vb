' Renders the incoming payment document selected in session as a PDF and sends the browser to the
' print display page. The IncomingPayment stored procedure is called with the session's
' searchDockey, and its first result table becomes the incomingpayment report's data source. The
' report is set on the viewer and exported to a per-user, per-second file under Uploads, whose
' path is stored in session.
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web

Partial Class rptIncomingPayment
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Redirect ends the response here, so the page never queries without a logged-in user.
        If Trim(Session("usercd")) = "" Then
            Response.Redirect("../LoginForm.aspx")
        End If
        Dim SubBasePage As New BasePage
        Dim dt As New DataTable
        Dim conn As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim crvw As New incomingpayment
        conn = SubBasePage.GetConnection(LCase(Session("dbName")))
        ' The connection is opened before the Try, so the Finally block covers only the steps
        ' after a successful open.
        conn.Open()
        Try
        cmd.Connection = conn
        cmd.CommandText = "IncomingPayment"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("DocKey", Session("searchDockey"))
        cmd.CommandTimeout = 360
        da = New MySqlDataAdapter(cmd)
        da.Fill(ds)
        dt = ds.Tables(0)
        crvw.SetDataSource(dt)
        CrystalReportViewer1.ReportSource = crvw
        Dim moDiskOpts As New CrystalDecisions.Shared.DiskFileDestinationOptions()
        Dim moPDFOpts As New PdfRtfWordFormatOptions
        ' The user code plus a timestamp to the second gives each export its own file name per
        ' user.
        Dim vcFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
        moDiskOpts.DiskFileName = Server.MapPath("~/Uploads/" & vcFileName & ".pdf")
        With crvw.ExportOptions
            .ExportDestinationType = ExportDestinationType.DiskFile
            .ExportFormatType = ExportFormatType.PortableDocFormat
            .DestinationOptions = moDiskOpts
            .FormatOptions = moPDFOpts
        End With
        crvw.Export()
        ' DisplayPrintForm is reached next, and this session entry carries the virtual path of the
        ' exported file there.
        Session("pagePrint") = "~/Uploads/" & vcFileName & ".pdf"
        Finally
            conn.Close()
            crvw.Close()
            crvw.Dispose()
        End Try
        Response.Redirect("DisplayPrintForm.aspx")
    End Sub
End Class
