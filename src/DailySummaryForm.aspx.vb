Imports System.Data
Imports MySql.Data.MySqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO

''' <summary>
''' Page where the user picks a report type, a branch and a date range. It runs the matching stored
''' procedure, binds the rows to the Crystal report file chosen by GetPath, exports the result as a
''' PDF under Uploads and opens the print page in a new window.
''' </summary>
Public Class DailySummaryForm
    Inherits System.Web.UI.Page
    Dim hashPath As Hashtable
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Trim turns a missing session value into an empty string, so both a missing and a blank
        ' user code send the user to the login page.
        If Trim(Session("usercd")) = "" Then
            Response.Redirect("../LoginForm.aspx")
        End If

        ' The branch list is filled only on the first request. Refilling it on a postback would
        ' reset the user's branch choice before the print button handler reads it.
        If Not IsPostBack Then
            PopulateBranch()
        End If


    End Sub
    ''' <summary>
    ''' Releases the Crystal report that the print handler bound to the viewer. On requests where no
    ''' report was bound, the TryCast gives Nothing and nothing is closed.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        Dim rpt As ReportDocument = TryCast(CrystalReportViewer1.ReportSource, ReportDocument)
        If rpt IsNot Nothing Then
            rpt.Close()
            rpt.Dispose()
        End If
    End Sub
    Private Sub PopulateBranch()
        Dim dtBranch As New DataTable
        Dim ObjBase As New BasePage
        Dim strSQL As String = ""

        strSQL = "select brcode,brnme from branch "
        dtBranch = ObjBase.GetSQLQuery(strSQL, Session("dbName"))

        ' The list is cleared first, so the branch query's rows appear once, followed by the extra
        ' item added below.
        ddlBranch.Items.Clear()
        For Each dr In dtBranch.Rows
            ddlBranch.Items.Add(New ListItem(dr("brnme"), dr("brcode")))
        Next
        ' "All" goes in at index 0 with the same text and value, so it is the default choice and
        ' is passed to the stored procedure as the literal branchCode "All".
        ddlBranch.Items.Insert(0, "All")
    End Sub
    Private Sub btnPrintReportForm_Click(sender As Object, e As EventArgs) Handles btnPrintReportForm.Click
        Dim ObjBase As New BasePage
        Dim Con As New MySqlConnection
        Dim cmd As New MySqlCommand
        Dim da As New MySqlDataAdapter
        Dim ds As New DataSet
        Dim dtMain As DataTable


        Dim type As String = ddlType.SelectedValue
        ' Stops when the posted type is not one of the dropdown's values, because the type is used
        ' both as a procedure name and as a report file key.
        If ddlType.Items.FindByValue(type) Is Nothing Then
            Return
        End If
        Dim branch As String = ddlBranch.SelectedValue
        ' Date.Parse uses the server culture and throws on empty or invalid text, before any
        ' connection is opened. Both dates are reformatted as year/month/day with slashes for the
        ' procedure.
        Dim dateFrom As String = Date.Parse(txtFrom.Text).ToString("yyyy/MM/dd")
        Dim dateTo As String = Date.Parse(txtTo.Text).ToString("yyyy/MM/dd")
        Dim path As String = "~/Reports/Sales/" & GetPath(type)

        Try
        ' FinancialTemp takes its own branch because its report also has a subreport fed by a
        ' second procedure. Every other type uses the shared path below.
        If type <> "FinancialTemp" Then
            Dim report As New ReportDocument
            report.Load(Server.MapPath(path))

            Con = ObjBase.GetConnection(LCase(Session("dbName")))
            Con.Open()

            cmd.Connection = Con
            ' The selected type value is also the stored procedure name. Each dropdown value must
            ' therefore match a procedure that accepts startDate, endDate and branchCode.
            cmd.CommandText = type
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("startDate", dateFrom)
            cmd.Parameters.AddWithValue("endDate", dateTo)
            cmd.Parameters.AddWithValue("branchCode", branch)
            cmd.CommandTimeout = 360

            da = New MySqlDataAdapter(cmd)
            da.Fill(ds)

            ' Only the first result set is bound; any further tables the procedure returns are
            ' ignored.
            dtMain = ds.Tables(0)
            report.SetDataSource(dtMain)
            CrystalReportViewer1.ReportSource = report


            'Export as PDF
            Dim DiskOpts As New DiskFileDestinationOptions
            Dim PdfOptions As New PdfRtfWordFormatOptions
            ' The file name is the user code plus a timestamp to the second, so exports by
            ' different users cannot collide. Two exports by the same user in the same second map
            ' to the same file.
            Dim filename As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")

            DiskOpts.DiskFileName = Server.MapPath("~/Uploads/" & filename & ".pdf")
            With report.ExportOptions
                .ExportDestinationType = ExportDestinationType.DiskFile
                .ExportFormatType = ExportFormatType.PortableDocFormat
                .DestinationOptions = DiskOpts
                .FormatOptions = PdfOptions
            End With
            report.Export()


            ' DisplayPrintForm reads this session path to show the PDF, so it must be set before
            ' the popup script runs in the browser.
            Session("pagePrint") = "~/Uploads/" & filename & ".pdf"
            ' The script runs on the client after this postback returns. The report opens in a new
            ' window and the form keeps its selections.
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "window.open('../Reports/DisplayPrintForm.aspx','_blank')", True)
        Else
            Dim report As New ReportDocument
            report.Load(Server.MapPath(path))

            Con = ObjBase.GetConnection(LCase(Session("dbName")))
            Con.Open()

            cmd.Connection = Con
            cmd.CommandText = "FinancialTemp"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("startDate", dateFrom)
            cmd.Parameters.AddWithValue("endDate", dateTo)
            cmd.Parameters.AddWithValue("branchCode", branch)
            cmd.CommandTimeout = 360

            da = New MySqlDataAdapter(cmd)
            da.Fill(ds)

            dtMain = ds.Tables(0)
            report.SetDataSource(dtMain)

            Dim dtSub As New DataTable
            ' Looks up the subreport object by name in the main report. CType throws if the report
            ' file has no object with that name or it is not a subreport.
            Dim subreportObj As SubreportObject = CType(report.ReportDefinition.ReportObjects("FinancialTempSUB"), SubreportObject)

            Dim sc As New MySqlCommand
            sc.Connection = Con
            sc.CommandText = "FinancialTempSUB"
            sc.CommandType = CommandType.StoredProcedure
            sc.Parameters.AddWithValue("startDate", dateFrom)
            sc.Parameters.AddWithValue("endDate", dateTo)
            sc.Parameters.AddWithValue("branchCode", branch)
            sc.CommandTimeout = 360

            Dim sbda As New MySqlDataAdapter
            Dim ds1 As New DataSet
            sbda = New MySqlDataAdapter(sc)
            sbda.Fill(ds1)

            dtSub = ds1.Tables(0)
            ' Binds data to the first subreport in the collection. This is expected to be the same
            ' subreport found by name above.
            report.Subreports(0).SetDataSource(dtSub)

            ' An empty sub result hides the subreport object, so no blank section prints. Any rows
            ' make it visible again, because the setting is applied either way.
            If dtSub.Rows.Count = 0 Then
                subreportObj.ObjectFormat.EnableSuppress = True
            Else
                subreportObj.ObjectFormat.EnableSuppress = False
            End If

            CrystalReportViewer1.ReportSource = report

            'Export as PDF
            Dim DiskOpts As New DiskFileDestinationOptions
            Dim PdfOptions As New PdfRtfWordFormatOptions
            Dim filename As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")

            DiskOpts.DiskFileName = Server.MapPath("~/Uploads/" & filename & ".pdf")
            With report.ExportOptions
                .ExportDestinationType = ExportDestinationType.DiskFile
                .ExportFormatType = ExportFormatType.PortableDocFormat
                .DestinationOptions = DiskOpts
                .FormatOptions = PdfOptions
            End With
            report.Export()
            Session("pagePrint") = "~/Uploads/" & filename & ".pdf"
            ScriptManager.RegisterClientScriptBlock(Page, GetType(Page), "Popup", "window.open('../Reports/DisplayPrintForm.aspx','_blank')", True)
        End If
        Finally
            ' Con starts as a new MySqlConnection, so it is never Nothing here, even when
            ' Date.Parse or the report load throws before GetConnection. The report itself is
            ' released in Page_Unload through the viewer.
            Con.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Matching is case-insensitive. For example, "sumsales" returns DailySalesReport.rpt, and any
    ''' unlisted value, including an empty one, falls back to DailySummaryReport.rpt.
    ''' </summary>
    Public Function GetPath(ByVal SPName As String) As String
        If SPName.ToUpper = "SUMTAX" Then
            Return "TaxServiceReport.rpt"
        ElseIf SPName.ToUpper = "SUMSALES" Then

            Return "DailySalesReport.rpt"
        ElseIf SPName.ToUpper = "SUMTENDERTOTALS" Then
            Return "TendersTotalReport.rpt"
        ElseIf SPName.ToUpper = "FINANCIALTEMP" Then
            Return "FinancialReport.rpt"
        ElseIf SPName.ToUpper = "HOURLYPMIXTEMP" Then
            Return "HourlyPMIXTemp.rpt"
        ElseIf SPName.ToUpper = "DAYPARTPMIXTEMP" Then
            Return "DaypartPMIXTemp.rpt"
        Else
            Return "DailySummaryReport.rpt"
        End If

    End Function
End Class
