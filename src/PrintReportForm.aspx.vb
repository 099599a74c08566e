Imports QCore.QAccess
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports MySql.Data.MySqlClient

''' <summary>
''' Code-behind for a page that renders a transaction as a PDF and sends the browser to a display
''' page. Page_Load tries a table-driven path first: a layout row names a Crystal file and a stored
''' procedure. If that path does not export, it falls back to a chain of fixed queries chosen by
''' Session("transType"). Each finished path writes the PDF under ~/Uploads, stores its app-relative
''' path in Session("pagePrint") and redirects.
''' </summary>
Public Class PrintReportForm
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Every report path below assigns ReportSource before exporting. Each of those paths then
    ''' redirects, so the viewer is only rendered when no path produces a report.
    ''' </summary>
    Protected WithEvents CrystalReportViewer1 As Global.CrystalDecisions.Web.CrystalReportViewer

    ''' <summary>
    ''' Runs in a fixed order: session check, then the layout-driven branch, then the transType
    ''' chain. A Response.Redirect ends the request, so at most one report is exported per request.
    ''' Query string keys are m (module), l (layout) and t (transaction number). The transType chain
    ''' reads the transaction number from session instead of the query string.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


        ' Trim turns a missing session value (Nothing) into an empty string. A session without a
        ' user code is therefore also sent to the login page, and the redirect ends the request
        ' before any query runs.
        If Trim(Session("usercd")) = "" Then
            Response.Redirect("../LoginForm.aspx")
        End If


        ' BasePage is used only as a helper: GetSQLQuery returns a DataTable for a SQL string and
        ' database name, and GetConnection returns a MySQL connection.
        Dim _basePage As New BasePage
        Dim _dt As New DataTable
        Dim _sql As String = ""
        ' Each of these can be Nothing when the key is absent. SqlValue turns Nothing into an
        ' empty string, so a missing l searches for layoutID = ''.
        Dim moduleID As String = Request.QueryString("m")
        Dim layoutId As String = Request.QueryString("l")

        ' The transaction number from the query string is used only by the layout-driven branch.
        ' The fixed branches further down read Session("transNo") instead.
        Dim transno As String = Request.QueryString("t")
        '-- check layout and SP name --'
        _sql = "Select * From RPTLOUT where layoutID = '" & SqlValue(layoutId) & "' "
        ' The layout row must provide at least the columns spname (stored procedure name) and
        ' crystalPath (virtual path of the .rpt file), which are read below.
        _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))
        ' With no matching layout row, control drops straight to the transType chain.
        If _dt.Rows.Count > 0 Then

            ' Rows are handled one at a time. The first row whose procedure has parameters exports
            ' and redirects, which ends the request, so later rows are only reached when earlier
            ' ones are skipped.
            For Each dr In _dt.Rows

                Dim SQLconnection As New MySql.Data.MySqlClient.MySqlConnection
                Dim SQLcommand As New MySql.Data.MySqlClient.MySqlCommand
                Dim SQLAdapter As New MySql.Data.MySqlClient.MySqlDataAdapter
                Dim _ds As New DataSet
                Dim _dtSP As New DataTable

                ' INFORMATION_SCHEMA.parameters lists the declared parameters of routines in the
                ' current database. The row count tells whether the procedure exists with
                ' parameters, and the names are reused below to bind values.
                _sql = "SELECT parameter_name, ordinal_position FROM INFORMATION_SCHEMA.parameters WHERE SPECIFIC_SCHEMA ='" & SqlValue(Session("dbName")) & "' " &
                "   AND SPECIFIC_NAME ='" & SqlValue(Trim(dr("spname"))) & "' "

                _dtSP = _basePage.GetSQLQuery(_sql, Session("dbName"))

                ' A procedure that has no parameters, or that is not found in this schema, yields
                ' zero rows. That layout row is then skipped without exporting, and control can
                ' fall through to the transType chain.
                If _dtSP.Rows.Count > 0 Then
                    Dim ReportDocument As ReportDocument
                    ReportDocument = New ReportDocument

                    ' crystalPath is a virtual or relative path; MapPath turns it into the
                    ' physical file the Crystal engine loads.
                    ReportDocument.Load(Server.MapPath(dr("crystalPath")))

                    ' The database name is lower-cased for the connection lookup but not for the
                    ' schema query above. The connection is opened before the Try, so the Finally
                    ' only covers work done after a successful Open.
                    SQLconnection = _basePage.GetConnection(LCase(Session("dbName")))
                    SQLconnection.Open()
                    Try
                    SQLcommand.Connection = SQLconnection
                    ' The procedure name comes straight from the layout row and runs as a stored
                    ' procedure, so the parameters added next must match its declared names.
                    SQLcommand.CommandText = dr("spname")
                    SQLcommand.CommandType = Data.CommandType.StoredProcedure


                    ' This one procedure gets two named values: the session user code and the
                    ' transaction number. Every other procedure takes the generic binding in the
                    ' Else branch.
                    If dr("spname") = "SalesOrderItem_Report_V2" Then
                        SQLcommand.Parameters.AddWithValue("vuserCode", Session("usercd"))
                        SQLcommand.Parameters.AddWithValue("pTransNo", transno)
                    Else
                        ' Each declared parameter name is bound to the same transaction number.
                        ' Example: with t=1001 and parameters pTransNo and pRef, both receive
                        ' "1001". Parameters are added in schema row order, but binding is by
                        ' name.
                        For Each int As DataRow In _dtSP.Rows
                            SQLcommand.Parameters.AddWithValue(int("parameter_name"), transno)
                        Next
                    End If


                    ' Allows the procedure up to 360 seconds, six minutes, before the command
                    ' times out.
                    SQLcommand.CommandTimeout = 360

                    SQLAdapter = New MySqlDataAdapter(SQLcommand)
                    ' Fill runs the procedure on the already open connection. A procedure
                    ' returning several result sets fills several tables.
                    SQLAdapter.Fill(_ds)
                    ' Only the first result set feeds the main report; any further tables from the
                    ' procedure are ignored.
                    _dt = _ds.Tables(0)

                    ' The main report is bound before the subreport loop. This matters because _dt
                    ' is overwritten there and the main report keeps the table given here.
                    ReportDocument.SetDataSource(_dt)
                    CrystalReportViewer1.ReportSource = ReportDocument


                    ' Walks every section and object of the loaded report to find embedded
                    ' subreports, which need their own data source.
                    Dim ries As Sections = ReportDocument.ReportDefinition.Sections

                    For Each sec As Section In ries
                        Dim ros As ReportObjects = sec.ReportObjects
                        For Each ro In ros
                            ' Only subreport objects are handled; text, fields and other objects
                            ' are passed over.
                            If ro.Kind = ReportObjectKind.SubreportObject Then
                                Dim sro As SubreportObject = CType(ro, SubreportObject)
                                Dim srd As ReportDocument = sro.OpenSubreport(sro.SubreportName)
                                ' The Location of the subreport's first table is used as the name
                                ' of the procedure to call. A subreport with no tables would make
                                ' Tables(0) fail.
                                Dim test As String = srd.Database.Tables(0).Location

                                ' Subreports whose first table has an empty Location get no data
                                ' from this page and keep whatever the .rpt file defines.
                                If String.IsNullOrEmpty(test) = False Then
                                    ' The same command object is reused. It is still a
                                    ' stored-procedure call on the open connection with the
                                    ' parameters bound above, so the procedure named by Location
                                    ' must accept those same parameter names.
                                    SQLcommand.CommandText = test
                                    _ds = New DataSet
                                    SQLAdapter = New MySqlDataAdapter(SQLcommand)
                                    SQLAdapter.Fill(_ds)
                                    ' A fresh DataSet per subreport keeps the tables of one
                                    ' subreport from mixing into the next; again only the first
                                    ' result set is bound.
                                    _dt = _ds.Tables(0)
                                    srd.SetDataSource(_dt)
                                End If
                            End If
                        Next
                    Next


                    ' Export settings: write to a file on disk, in PDF, with default PDF/RTF/Word
                    ' format options.
                    Dim defOptions As New DiskFileDestinationOptions
                    Dim formatOptions As New PdfRtfWordFormatOptions
                    ' File name is the user code followed by a 14-digit timestamp from year down
                    ' to seconds. The same user exporting twice within one second gets the same
                    ' name.
                    Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
                    ' Resolves to a physical path in the application's Uploads folder, which is
                    ' where the PDF is written.
                    defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")

                    Dim reportExportOption As ExportOptions

                    ' ExportOptions is taken from the report itself, so the With block changes
                    ' that report's own settings before Export reads them.
                    reportExportOption = ReportDocument.ExportOptions
                    With reportExportOption
                        .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                        .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                        .DestinationOptions = defOptions
                        .FormatOptions = formatOptions
                    End With

                    ' Writes the PDF to disk synchronously using the options set above. The viewer
                    ' assignment is not what produces the output file.
                    ReportDocument.Export()

                    Dim _access As New UserAccess
                    Dim blnIsPrinted As Boolean = False

                    ' Marks the transaction as printed for the module from m, the transaction from
                    ' t and the current user. This only happens after a successful export and only
                    ' when a user code is present; the result is kept in blnIsPrinted.
                    If Session("usercd") <> "" Then

                        blnIsPrinted = _access.TaggedAsPrinted(moduleID, transno, Session("usercd"), Session("dbName"))

                    End If

                    ' App-relative path of the file just written, stored in session before the
                    ' redirect that follows.
                    Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
                    Finally
                        ' Runs whether filling, binding or exporting succeeded or threw. It
                        ' releases the connection and the Crystal engine's hold on the loaded
                        ' report.
                        SQLconnection.Close()
                        ReportDocument.Close()
                        ReportDocument.Dispose()
                    End Try
                    ' Sits after the Try, so it is reached only when everything inside the Try
                    ' completed. The redirect ends the request, so neither later layout rows nor
                    ' the transType chain run.
                    Response.Redirect("DisplayPrintForm.aspx")

                End If
            Next

        End If

        ' Each branch queries one transaction by Session("transNo") (GRPO uses
        ' Session("grpotransNo")), binds the rows to a report, exports a PDF, stores its path and
        ' redirects. If transType matches no branch, nothing is exported and the page renders
        ' normally.
        If Session("transType") = "PO" Then

            Dim purOrder As New ReportDocument
            ' Unlike the branches below, this one loads its .rpt file from a fixed path instead of
            ' creating a report class.
            purOrder.Load(Server.MapPath("~/Reports/Purchasing/PurchaseOrderReport.rpt"))


            ' Left joins give one row per purchase order line with the header and vendor columns
            ' repeated. A header with no lines still returns one row, with null line columns.
            _sql = "Select A.transno," & _
                           "        A.documentDate," & _
                           "        c.code as 'SupplierCode'," & _
                           "        c.vendorname as 'SupplierName'," & _
                           "        b.itemnm as 'ItemDescription'," & _
                           "        b.qty as 'RequiredQuantity'," & _
                           "        b.unitprice as 'ProjectedPrice'," & _
                           "        b.UomCode as 'UnitofMeasure'," & _
                           "        b.LinetotalLocal as 'LineTotal'," & _
                           "        b.taxAmount," & _
                           "        b.discount," & _
                           "        b.linecurrency," & _
                           "        b.taxCode," & _
                           "        a.status," & _
                           "        a.remarks from purchaseorderh A" & _
                           " left join purchaseorderl B on A.transno = B.transno" & _
                           " left join vendor C on A.vendorcode = C.code" & _
                           " WHERE a.transNo = '" & SqlValue(Session("transNo")) & "'"


            ' The column aliases such as SupplierName and LineTotal are the field names the report
            ' binds to, so renaming an alias breaks the matching report field.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))


            ' The DataTable becomes the report's data; the report shows whatever rows the query
            ' returned, including none.
            purOrder.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = purOrder


            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            ' Same naming as the layout path: user code plus a seconds-resolution timestamp.
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")

            Dim reportExportOption As ExportOptions

            reportExportOption = purOrder.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            ' The report is closed and disposed right after the export, since only the PDF on disk
            ' is used afterwards.
            purOrder.Export()
            purOrder.Close()
            purOrder.Dispose()
            ' DisplayPrintForm.aspx is reached with this path in session.
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            ' Redirect ends the request, so no later branch or code runs.
            Response.Redirect("DisplayPrintForm.aspx")

        ElseIf Session("transType") = "PPMP" Then

            ' Procurement plan report, filled from the procurementh and procurementl tables with
            ' department names.
            Dim _forPPMP As New PPMPReport


            'With New Select Command Text.
            _sql = "Select" & _
                   "        A.transno," & _
                   "        A.documentDate," & _
                   "        c.departmentcode," & _
                   "        c.departmentname," & _
                   "        a.budgetyear as 'BudgetYear'," & _
                   "        b.itemnm as 'ItemDescription'," & _
                   "        b.qty as 'Quantity'," & _
                   "        b.unitprice as 'ProjectedPrice'," & _
                   "        b.UomCode as 'UnitofMeasure'," & _
                   "        b.LinetotalLocal as 'LineTotal'," & _
                   "        a.status " & _
                   "  from procurementh A " & _
                " left join procurementl B on A.transno = B.transno " & _
                " left join department C on A.departmentcode = C.departmentcode " & _
                 " WHERE a.transNo = '" & SqlValue(Session("transNo")) & "'"

            ' Here the department is joined through the header's departmentcode, so every line
            ' shows the header's department; budgetyear comes from the header too.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))


            _forPPMP.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = _forPPMP

            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))

            _forPPMP.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = _forPPMP

            'Export Options' 
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")

            Dim reportExportOption As ExportOptions

            reportExportOption = _forPPMP.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            ' Export, close and dispose follow the same sequence as every other branch.
            _forPPMP.Export()
            _forPPMP.Close()
            _forPPMP.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")

        ElseIf Session("transType") = "APP" Then

            ' Same columns as the PPMP branch, read from the aprocurementh and aprocurementl
            ' tables.
            Dim _forpro As New APPReport


            'With New Select Command Text.
            _sql = "Select" & _
                   "        A.transno," & _
                   "        A.documentDate," & _
                   "        c.departmentcode," & _
                   "        c.departmentname," & _
                   "        a.budgetyear as 'BudgetYear'," & _
                   "        b.itemnm as 'ItemDescription'," & _
                   "        b.qty as 'Quantity'," & _
                   "        b.unitprice as 'ProjectedPrice'," & _
                   "        b.UomCode as 'UnitofMeasure'," & _
                   "        b.LinetotalLocal as 'LineTotal'," & _
                   "        a.status " & _
                   "  from aprocurementh A " & _
                " left join aprocurementl B on A.transno = B.transno " & _
                " left join department C on B.departmentcode = C.departmentcode " & _
                 " WHERE a.transNo = '" & SqlValue(Session("transNo")) & "'"

            ' Unlike PPMP, the department is joined on each line's departmentcode. Lines of one
            ' transaction can therefore show different departments, and a line without a code gets
            ' null department columns.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))


            _forpro.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = _forpro

            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))

            _forpro.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = _forpro

            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")

            Dim reportExportOption As ExportOptions

            reportExportOption = _forpro.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            ' Export writes the file under ~/Uploads named from the user code and timestamp
            ' computed just above.
            _forpro.Export()
            _forpro.Close()
            _forpro.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")

        ElseIf Session("transType") = "PR" Then

            ' Purchase request report.
            Dim forpur As New PurchaseRequestReport
            ' The header column used for the department join is department, not departmentcode as
            ' in the procurement branches.
            _sql = "Select" & _
                   "        A.transno," & _
                   "        A.documentDate," & _
                   "        c.departmentcode," & _
                   "        c.departmentname," & _
                   "        b.itemnm as 'ItemDescription'," & _
                   "        b.qty as 'RequiredQuantity'," & _
                   "        b.unitprice as 'ProjectedPrice'," & _
                   "        b.UomCode as 'UnitofMeasure'," & _
                   "        b.LinetotalLocal as 'LineTotal'," & _
                   "        a.status, " & _
                   "        a.remarks " & _
                   "  from purchaserequesth A " & _
                   " left join purchaserequestl B on A.transno = B.transno " & _
                   " left join department C on A.department = C.departmentcode " & _
                   " WHERE a.transNo = '" & SqlValue(Session("transNo")) & "'"



            ' One row per request line, with remarks and status repeated from the header.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))


            forpur.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = forpur

            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))

            forpur.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = forpur

            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")

            Dim reportExportOption As ExportOptions

            reportExportOption = forpur.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            forpur.Export()
            forpur.Close()
            forpur.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")

            'Quotation Report.
        ElseIf Session("transType") = "PQ" Then


            ' Quotation report; its column set mirrors the purchase order branch so the same field
            ' names are available.
            Dim forpq As New PurchaseQuotationReport
            ' Vendor details come from the header's vendorcode; tax, discount and currency are per
            ' line.
            _sql = "Select" & _
                   "        A.transno," & _
                   "        A.documentDate," & _
                   "        c.code as 'SupplierCode'," & _
                   "        c.vendorname as 'SupplierName'," & _
                   "        b.itemnm as 'ItemDescription'," & _
                   "        b.qty as 'RequiredQuantity'," & _
                   "        b.unitprice as 'ProjectedPrice'," & _
                   "        b.UomCode as 'UnitofMeasure'," & _
                   "        b.LinetotalLocal as 'LineTotal'," & _
                   "        b.taxAmount," & _
                   "        b.discount," & _
                   "        b.linecurrency," & _
                   "        b.taxCode," & _
                   "        a.status, " & _
                   "        a.remarks " & _
                   "  from purchasequotationh A  " & _
                   " left join purchasequotationl B on A.transno = B.transno " & _
                   " left join vendor C on A.vendorcode = C.code " & _
                   " WHERE a.transNo = '" & SqlValue(Session("transNo")) & "'"

            ' An unknown transNo returns no rows, and the report is still exported with only its
            ' static content.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))


            forpq.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = forpq

            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))

            forpq.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = forpq

            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")

            Dim reportExportOption As ExportOptions

            reportExportOption = forpq.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            forpq.Export()
            forpq.Close()
            forpq.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")


        ElseIf Session("transType") = "TOlcp" Then

            ' Transfer report built from trout and troutln, the same tables as the TO branch, with
            ' a different column set.
            Dim isRept As New InventoryTransfer

            ' FromWarehouse is the raw warehouse code from the header, while ToWarehouse is the
            ' warehouse name looked up from the header's toWareHouse code.
            _sql = "Select" & _
                   "        A.transno," & _
                   "        A.documentDate," & _
                   "        A.fromWarehouse as 'FromWarehouse'," & _
                   "        w.warehousename as 'ToWarehouse'," & _
                   "        b.itemcd as 'ItemCode'," & _
                   "        b.itemnm as 'ItemDescription'," & _
                   "        b.qty as 'IssuedQuantity'," & _
                   "        b.UomCode as 'UnitofMeasure'," & _
                   "        a.remarks " & _
                   " from trout A  " & _
                    " left join troutln B on A.transno = B.transno " & _
                    " Left Join Warehouse w on w.warehousecode=A.toWareHouse" & _
                 " WHERE a.transNo = '" & SqlValue(Session("transNo")) & "'"


            ' A toWareHouse code with no warehouse row leaves ToWarehouse null, because the join
            ' is a left join.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))


            isRept.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = isRept

            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))

            isRept.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = isRept

            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")

            Dim reportExportOption As ExportOptions

            reportExportOption = isRept.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            isRept.Export()
            isRept.Close()
            isRept.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")

            'Goods Issue Report
        ElseIf Session("transType") = "GI" Then

            ' Goods issue report.
            Dim _forg As New GoodsIssue

            ' The warehouse comes from each line (B.Wrhse), so lines issued from different
            ' warehouses show their own code and name.
            _sql = "Select" & _
                   "        A.transno," & _
                   "        A.transDate," & _
                   "        A.issuetype," & _
                   "        B.Wrhse as WarehouseCode," & _
                   "        c.warehouseName as WhaseName," & _
                   "        B.itemcd,        B.itemnm," & _
                   "        B.qty, " & _
                   "        B.UoMCode, " & _
                   "        B.lnstatus, " & _
                   "        B.usercd, " & _
                   "        A.docReference as Reference " & _
                   " from gissueh A " & _
                " left join gissuel B on A.transno = B.transno" & _
                " left join warehouse as C on B.wrhse = C.warehousecode" & _
                " WHERE a.transNo = '" & SqlValue(Session("transNo")) & "'"

            ' Here the query runs once and its rows are bound once; the report shows one row per
            ' issue line.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))

            _forg.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = _forg

            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")

            Dim reportExportOption As ExportOptions

            reportExportOption = _forg.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            _forg.Export()
            _forg.Close()
            _forg.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")

            'Goods Receipt Report
        ElseIf Session("transType") = "GR" Then

            ' Goods receipt report; the query has the same shape as goods issue, read from
            ' greceipth and greceiptl.
            Dim _forgr As New Goodsreceipt

            ' Columns and aliases match the goods issue query, so both reports can use the same
            ' field names.
            _sql = "Select" & _
                   "        A.transno," & _
                   "        A.transDate," & _
                   "        A.issuetype," & _
                   "        B.Wrhse as WarehouseCode," & _
                   "        c.warehouseName as WhaseName," & _
                   "        B.itemcd,        B.itemnm," & _
                   "        B.qty, " & _
                   "        B.UoMCode, " & _
                   "        B.lnstatus, " & _
                   "        B.usercd, " & _
                   "        A.docReference as Reference " & _
                   " from greceipth A " & _
                " left join greceiptl B on A.transno = B.transno" & _
                " left join warehouse as C on B.wrhse = C.warehousecode" & _
                " WHERE a.transNo = '" & SqlValue(Session("transNo")) & "'"

            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))

            _forgr.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = _forgr

            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")

            Dim reportExportOption As ExportOptions

            reportExportOption = _forgr.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            _forgr.Export()
            _forgr.Close()
            _forgr.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")

            'Transfer Out Report
        ElseIf Session("transType") = "TO" Then

            ' Transfer-out report, also from trout and troutln.
            Dim _forto As New TransferOut

            ' Both warehouse codes are taken from the line table, not the header, and no warehouse
            ' names are joined.
            _sql = "Select" & _
                   "        A.transno," & _
                   "        A.transDate," & _
                   "        A.Remarks," & _
                   "        B.fromWarehouse," & _
                   "        B.Wrhse as toWarehouse," & _
                   "        B.itemcd,        B.itemnm," & _
                   "        B.qty, " & _
                   "        B.UoMCode, " & _
                   "        B.lnstatus, " & _
                   "        B.usercd " & _
                   " from trout as A " & _
                " left join troutln as B on A.transno = B.transno" & _
                " WHERE a.transNo = '" & SqlValue(Session("transNo")) & "'"

            ' One row per transfer line; a header without lines yields one row of nulls for the
            ' line columns.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))

            _forto.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = _forto

            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")

            Dim reportExportOption As ExportOptions

            reportExportOption = _forto.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            _forto.Export()
            _forto.Close()
            _forto.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")


            'Transfer In Report
        ElseIf Session("transType") = "TI" Then

            ' Transfer-in report.
            Dim _forti As New TransferIn

            ' Two joins to the warehouse table: C names the line's destination warehouse, and D
            ' names the header's source warehouse. prfNo is exposed as Reference.
            _sql = "Select" & _
                   "        A.transno," & _
                   "        A.transDate," & _
                   "        B.fromWarehouse," & _
                   "        D.warehouseName as fromWhsename," & _
                   "        B.Wrhse as toWarehouse," & _
                   "        c.warehouseName as toWhaseName," & _
                   "        B.itemcd,        B.itemnm," & _
                   "        B.qty, " & _
                   "        B.UoMCode, " & _
                   "        B.fromWarehouse," & _
                   "        B.lnstatus, " & _
                   "        B.usercd, " & _
                   "        A.prfNo as Reference " & _
                   "from trinh as A " & _
                   " left join trinl as B on A.transno = B.transno" & _
                   " left join warehouse as C on B.wrhse = C.warehousecode" & _
                   " left join warehouse as D on A.fromwarehouse = D.warehouseCode" & _
                   " WHERE a.transNo = '" & SqlValue(Session("transNo")) & "'"
            ' When C or D finds no warehouse row, the matching name column is null while the code
            ' columns still show.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))

            _forti.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = _forti

            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")

            Dim reportExportOption As ExportOptions

            reportExportOption = _forti.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            _forti.Export()
            _forti.Close()
            _forti.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")

        ElseIf Session("transType") = "RET" Then

            ' Delivery return report.
            Dim _forret As New DeliveryReturnReport
            ' The lines join on delID = dellID, not on transno. itemdetails and customerrefno are
            ' fixed text literals, not table data. A picklist match needs both the based
            ' transaction and the item code, so several picklist rows for one item repeat that
            ' return line.
            _sql = "Select" & _
                   "        A.transno as 'ReturnNo'," & _
                   "        A.deliveryDate as ReturnDate," & _
                   "        D.code as BPCode," & _
                   "        D.customername," & _
                   "        B.itemcd as itemcode," & _
                   "        E.itmnme as ItemDescription," & _
                   "        'sample' as itemdetails," & _
                   "        B.Qty," & _
                   "        B.UoMCode, " & _
                   "        A.remarks," & _
                   "        f.parentID as 'PicklistNo', " & _
                   "        f.transno as 'SO No'," & _
                   "        'add customer ref no' as customerrefno," & _
                   "        g.name as Reason" & _
                   " from returnh A  " & _
                   " left join returnl B on A.delID = B.dellID" & _
                   " left join customer D on A.customercode = D.Code" & _
                   " left join item E on B.itemcd = E.itmcode" & _
                   " left join picklistl F on B.basedtransno = f.transno and b.itemcd = f.itemcode" & _
                   " left join retclosing G on B.returnReason = G.Code" & _
                   " WHERE a.transNo = '" & SqlValue(Session("transNo")) & "' "
            ' The item description comes from the item master (E.itmnme), not from the line; an
            ' item code missing from the master leaves it null.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))

            _forret.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = _forret

            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")

            Dim reportExportOption As ExportOptions

            reportExportOption = _forret.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            _forret.Export()
            _forret.Close()
            _forret.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")

        ElseIf Session("transType") = "GRPO" Then

            'For New Select Command Text.
            Dim _forgrpo As New GRPOReport

            ' Same column layout as the purchase order query, read from grpoh and grpol.
            _sql = "Select" & _
                    "       A.transno," & _
                    "       A.documentDate," & _
                    "       c.code as 'SupplierCode'," & _
                    "       c.vendorname as 'SupplierName'," & _
                    "       b.itemnm as 'ItemDescription'," & _
                    "       b.qty as 'RequiredQuantity'," & _
                    "       b.unitprice as 'ProjectedPrice'," & _
                    "       b.UomCode as 'UnitofMeasure'," & _
                    "       b.LinetotalLocal as 'LineTotal'," & _
                    "       b.taxAmount," & _
                    "       b.discount," & _
                    "       b.linecurrency," & _
                    "       b.taxCode," & _
                    "       a.status," & _
                    "       a.remarks " & _
                    " from grpoh A  " & _
                    " left join grpol B on A.transno = B.transno " & _
                    " left join vendor C on A.vendorcode = C.code " & _
                    " WHERE a.transNo = '" & SqlValue(Session("grpotransNo")) & "'"

            ' This is the only branch filtered by Session("grpotransNo"), so setting only transNo
            ' selects nothing here.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))


            _forgrpo.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = _forgrpo


            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")


            Dim reportExportOption As ExportOptions

            reportExportOption = _forgrpo.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            _forgrpo.Export()
            _forgrpo.Close()
            _forgrpo.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")


        ElseIf Session("transType") = "GRT" Then

            ' Goods return slip report.
            Dim _grt As New ReturnSlipReport

            ' ifnull turns missing values into '' or 0, and MySQL FORMAT renders two decimals with
            ' thousands separators as text. Example: unitPrice 12.5 and qty 4 give Price '12.50'
            ' and LineTotal '50.00'. If either is null, the product is null and LineTotal becomes
            ' '0.00'.
            _sql = "Select h.purchaseOrderReference as Docnum," & _
            "        h.transdate as DocDate," & _
            "        h.deliveryDate as DocDueDate," & _
            "        ifnull(v.vendorName,'') as CardName," & _
            "        ifnull(h.totalPaymentDue, 0) as  DocTotal," & _
            "        ifnull(v.address,'') as Address," & _
            "        ifnull(h.remarks,'') as Comments," & _
            "        ifnull(l.itemnm,'') as Dscription," & _
            "        ifnull(i.purchasingUoM,'') as unitMsr," & _
            "        ifnull(l.qty,'0') as Quantity," & _
            "        format(ifnull(l.unitPrice,'0'),2) as Price," & _
            "        format(ifnull(l.unitPrice * l.qty,'0'),2) as LineTotal," & _
            "        ifnull(h.paymentTerms,'') as PymntGroup," & _
            "        ifnull(h.receivingSlip,'') as U_PRNo," & _
            "        ifnull(h.PurchaseOrderReference,'') as `PO DOC NUMBER`," & _
            "        ifnull(h.PurchaseRequisition,'') as `PR DOC NUMBER`" & _
            " FROM goodsreturnh h" & _
            " left Join goodsreturnl l on h.transNo = l.transNo" & _
            " left Join Item i on i.itmcode = l.itemcd" & _
            " left Join vendor v on h.vendorCode = v.code" & _
            " WHERE h.transNo = '" & SqlValue(Session("transNo")) & "' "

            ' Price and LineTotal arrive as strings because of FORMAT, so the report receives text
            ' rather than numbers for them.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))


            _grt.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = _grt


            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")


            Dim reportExportOption As ExportOptions

            reportExportOption = _grt.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            _grt.Export()
            _grt.Close()
            _grt.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")


        ElseIf Session("transType") = "SO" Then

            ' Sales order report.
            Dim salesOrdReport As New SalesOrdersReport

            ' The b.qty > 0 filter drops zero-quantity lines. Because it tests a line column, it
            ' also drops a header with no lines, so such an order returns no rows. AmountBefDisc
            ' is price times quantity before discount, e.g. 10 x 3 = 30. Freight, Wtax and
            ' Approvedby are constants.
            _sql = "Select " & _
                   "        b.transno, " & _
                   "        0 as 'Freight', " & _
                   "        0 as 'Wtax', " & _
                   "        a.currencycode, " & _
                   "        c.code as 'CustomerCode', " & _
                   "        c.customername, " & _
                   "        c.address, " & _
                   "        c.Tinno, " & _
                   "        a.documentdate, " & _
                   "        a.customerRefNo, " & _
                   "        a.customercontactPerson, " & _
                   "        a.remarks, " & _
                   "        'JOHN Q. SAMPLE' as Approvedby, " & _
                   "        b.solID, " & _
                   "        b.itemcd, " & _
                   "        b.itemnm, " & _
                   "        b.qty, " & _
                   "        b.UoMCode, " & _
                   "        b.UnitPrice, " & _
                   "        (b.UnitPrice * b.qty) as 'AmountBefDisc', " & _
                   "        b.discount, " & _
                   "        b.taxAmount, " & _
                   "        b.linetotallocal  " & _
                   " from salesorderh A  " & _
                   " left join salesorderl B on A.transno = B.transno " & _
                   " left join customer c on A.customercode = c.code " & _
                   " where b.qty > 0        and a.transNo = '" & SqlValue(Session("transNo")) & "' " & _
                 " order by a.transno"

            ' Rows are ordered by transno, and all rows share the same transno, so line order is
            ' whatever the database returns.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))


            salesOrdReport.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = salesOrdReport

            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")


            Dim reportExportOption As ExportOptions

            reportExportOption = salesOrdReport.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            salesOrdReport.Export()
            salesOrdReport.Close()
            salesOrdReport.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")


        ElseIf Session("transType") = "TEST" Then

            ' This branch uses a different report class, testwithhyperlink.
            Dim salesOrdReport As New testwithhyperlink


            ' There is no WHERE clause, so every sales order is listed. DISTINCT over header-only
            ' columns collapses the per-line rows of the join back to one row per order;
            ' InvoiceType, PaidAmount and OutstandingBalance are constants.
            _sql = "Select distinct " & _
                    "        A.transno, " & _
                    "        A.transDate as 'TransactionDate', " & _
                    "        '' as 'InvoiceType', " & _
                    "        A.deliveryDate as 'DueDate', " & _
                    "        A.customercode as 'CustomerCode', " & _
                    "        C.customername as 'CustomerName', " & _
                    "        A.totalPaymentDue as 'TotalAmount', " & _
                    "        0 as 'PaidAmount', " & _
                    "        0 as 'OutstandingBalance', " & _
                    "        A.status as 'Status' " & _
                    " FROM salesOrderh A  " & _
                    " left join salesOrderl B on A.transno = B.Transno " & _
                    " left join customer C on A.customercode = C.code "

            ' The result holds one row per sales order in the database, so its size grows with the
            ' whole table.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))

            salesOrdReport.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = salesOrdReport

            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")


            Dim reportExportOption As ExportOptions

            reportExportOption = salesOrdReport.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            salesOrdReport.Export()
            salesOrdReport.Close()
            salesOrdReport.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")

        ElseIf Session("transType") = "DELIVERY" Then

            ' Delivery receipt report.
            Dim _deliveryRep As New DeliveryReceipt


            ' The customer's name, address and mobile number come from the header's customercode;
            ' the amounts are per line.
            _sql = "Select A.documentDate," & _
                   "        C.customername," & _
                   "        C.address," & _
                   "        C.mobileNo," & _
                   "        A.customerRefNo," & _
                   "        B.itemnm," & _
                   "        B.qty," & _
                   "        B.UoMCode," & _
                   "        B.unitPrice," & _
                   "        B.lineTotalLocal from deliveryh as A" & _
                   " left join deliveryl as B on A.transno = B.transno" & _
                   " left join customer as C on A.customercode = C.code" & _
                   " WHERE A.transNo = '" & SqlValue(Session("transNo")) & "'"


            ' One row per delivery line, with customer fields repeated on each row.
            _dt = _basePage.GetSQLQuery(_sql, Session("dbName"))


            _deliveryRep.SetDataSource(_dt)
            CrystalReportViewer1.ReportSource = _deliveryRep

            'Export Options'
            Dim defOptions As New DiskFileDestinationOptions
            Dim formatOptions As New PdfRtfWordFormatOptions
            Dim uniqueFileName As String = Session("usercd") & Format(Now, "yyyyMMddHHmmss")
            defOptions.DiskFileName = Server.MapPath("~/Uploads/" & uniqueFileName & ".pdf")


            Dim reportExportOption As ExportOptions

            reportExportOption = _deliveryRep.ExportOptions
            With reportExportOption
                .ExportDestinationType = CrystalDecisions.Shared.ExportDestinationType.DiskFile
                .ExportFormatType = CrystalDecisions.Shared.ExportFormatType.PortableDocFormat
                .DestinationOptions = defOptions
                .FormatOptions = formatOptions
            End With

            _deliveryRep.Export()
            _deliveryRep.Close()
            _deliveryRep.Dispose()
            Session("pagePrint") = "~/Uploads/" & uniqueFileName & ".pdf"
            Response.Redirect("DisplayPrintForm.aspx")

        End If

    End Sub

    ''' <summary>
    ''' Makes a value safe to splice inside a single-quoted SQL literal. Nothing and DBNull become
    ''' an empty string; anything else is converted with CStr and escaped, so A'B becomes A\'B.
    ''' </summary>
    Private Shared Function SqlValue(ByVal value As Object) As String
        ' A missing session value therefore produces a comparison with '' instead of a failure,
        ' and the query simply matches nothing or only blank keys.
        If value Is Nothing OrElse TypeOf value Is DBNull Then
            Return ""
        End If
        ' EscapeString puts a backslash before quotes and backslashes. This keeps the value inside
        ' the surrounding quotes, but it does not add the quotes itself, so callers must wrap the
        ' result in '...'.
        Return MySqlHelper.EscapeString(CStr(value))
    End Function

End Class
