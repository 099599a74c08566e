' Backs several parts of the sales quotation page: it fills a line's distribution code from a
' dimension search grid, lists open quotation lines for closing, builds print layout links,
' generates user-defined field controls, and fills the ship-to, bill-to and child customer
' dropdowns. Every lookup goes through BasePage.GetSQLQuery against the database named in
' Session("dbName"). The OUDF field definitions drive two things: the controls in the header
' panel, and the extra template columns added to gvList. Per-row controls are later placed into
' the gvList columns whose header text equals the field description. This works only because
' CreateLineUDF, called from pnlUDF.Init, adds those columns before any gvList rows are created.
Imports BeldeTix.ModalPopup
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports QCore.DataFilter
Imports QCore.Utils
Imports System.Data
Imports CoreFunctions.BasePage
Imports System.Xml
Imports System.Web
Imports System.Web.Script.Serialization
Imports CrystalDecisions.Web
Imports CoreFunctions.WebServices
Imports System.Net.Mail

Partial Public Class SalesQuotationForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' In the selected search row, cell 0 holds the dimension value, and cell 2 holds hidden labels
    ''' naming the target dimension (1 to 5) and the gvList row the search was opened for. For
    ''' example, lblGvDimcoded "3" with lblGvRow "2" writes the value into txtOcrCode3 of gvList row
    ''' 2.
    ''' </summary>
    Protected Sub OnSelectedDimensionIndexChanged(sender As Object, e As EventArgs) Handles gvDimensionList.SelectedIndexChanged
        Dim dimValue As String = gvDimensionList.SelectedRow.Cells(0).Text
        Dim lblDimCode As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvDimcoded"), Label)
        Dim lblRow As Label = TryCast(gvDimensionList.SelectedRow.Cells(2).FindControl("lblGvRow"), Label)
        ' lblRow.Text must be a numeric, in-range index into gvList.Rows, otherwise CInt or the
        ' indexer throws.
        Dim row As GridViewRow = gvList.Rows(CInt(lblRow.Text))
        Dim txtOcrCode As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode"), TextBox)
        Dim txtOcrCode2 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode2"), TextBox)
        Dim txtOcrCode3 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode3"), TextBox)
        Dim txtOcrCode4 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode4"), TextBox)
        Dim txtOcrCode5 As TextBox = TryCast(row.Cells(0).FindControl("txtOcrCode5"), TextBox)

        ' The label text is compared numerically against the integer cases. A code outside 1 to 5
        ' matches nothing, so no textbox changes, but the search grid is still cleared below.
        Select Case lblDimCode.Text
            Case 1
                txtOcrCode.Text = dimValue
            Case 2
                txtOcrCode2.Text = dimValue
            Case 3
                txtOcrCode3.Text = dimValue
            Case 4
                txtOcrCode4.Text = dimValue
            Case 5
                txtOcrCode5.Text = dimValue
        End Select

        ' Unbinding and hiding the grid drops the search results; the registered script then calls
        ' HideSearchDimension, which must be defined in the page's client script.
        gvDimensionList.DataSource = Nothing
        gvDimensionList.DataBind()
        gvDimensionList.Visible = False
        ScriptManager.RegisterClientScriptBlock(Me.Page, GetType(Page), "Pop", "HideSearchDimension();", True)
    End Sub

    ''' <summary>
    ''' Binds the close-document grid to the lines of the current transaction that still have an
    ''' open quantity above zero, sorted by item name. Each bound row then receives its reason
    ''' dropdown in OnRowCloseDocumentDataBound.
    ''' </summary>
    Public Sub PopulateForClosing()
        Dim dtData As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""

        ' Backslashes and single quotes in the trimmed transaction number are doubled before the
        ' number is placed inside the quoted literal.
        strSQL = "select itemcd,        itemnm,        sqlid,        openQty from salesquotationl Where transno = '" & Replace(Replace(Trim(txtTransNo.Text), "\", "\\"), "'", "''") & "'    and openQty > 0 Order by itemnm "
        dtData = oBase.GetSQLQuery(strSQL, CStr(Session("dbName")))
        gvCloseDocumentList.DataSource = dtData
        gvCloseDocumentList.DataBind()
    End Sub

    ''' <summary>
    ''' Runs for every row the grid binds, but only data rows get a reason list, and SOClosing is
    ''' queried once per such row.
    ''' </summary>
    Protected Sub OnRowCloseDocumentDataBound(sender As Object, e As GridViewRowEventArgs) Handles gvCloseDocumentList.RowDataBound
        Dim dtData As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim cboReason As DropDownList = CType(e.Row.FindControl("cboGvReason"), DropDownList)
            strSQL = "select code,name from SOClosing Order by name "
            dtData = oBase.GetSQLQuery(strSQL, CStr(Session("dbName")))
            cboReason.DataSource = dtData
            ' Both the shown text and the value are the code column, so users pick from codes even
            ' though the query also returns names.
            cboReason.DataTextField = "code"
            cboReason.DataValueField = "code"
            cboReason.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Clears ulPrint and adds one link per active layout of module 33 whose docType equals the
    ''' first character of cboDocType's selected value; for example, a selected value "ABC" matches
    ''' docType "A". An empty selection yields an empty docType.
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim oBase As New BasePage
        Dim dtData As New DataTable
        Dim strSQL As String = ""
        Dim strHtml As String = ""

        ulPrint.Controls.Clear()
        strSQL = "SELECT layoutID,         layoutName FROM RPTLOUT Where isActive=1      and moduleID = '" & 33 & "'      and docType = '" & Mid(cboDocType.SelectedValue, 1, 1) & "' "
        dtData = oBase.GetSQLQuery(strSQL, CStr(Session("dbName")))

        For Each row In dtData.Rows
            ' The layout id and transaction number are URL-encoded separately, so characters such
            ' as & or spaces cannot break the query string.
            Dim strUrl As String = "../Reports/PrintReportForm.aspx?m=" & 33 & "&l=" & HttpUtility.UrlEncode(CStr(row("layoutID"))) & "&t=" & HttpUtility.UrlEncode(Trim(txtTransNo.Text))
            ' The URL sits inside a JavaScript string inside an onclick attribute, so it is
            ' JavaScript-encoded first and then attribute-encoded; the layout name is HTML-encoded
            ' as element text.
            strHtml = "<li style='padding-6'>        <a class='dropdown-item noloader' href='#' onclick='window.open(""" & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(strUrl)) & """); return false;'>  " &
                      "         <div class='dropdown-message small'>" & HttpUtility.HtmlEncode(CStr(row("layoutName"))) & "</div> " &
                      "       </a> " &
                      "       <div class='dropdown-divider'></div>  " &
                      " </li> "
            ulPrint.Controls.Add(New LiteralControl(strHtml))
        Next
    End Sub

    ''' <summary>
    ''' Dynamic controls and columns are rebuilt during Init on every request so they exist before
    ''' view state and posted values are loaded; nothing is built while no database name is in
    ''' session.
    ''' </summary>
    Public Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(CStr(Session("dbName"))) <> "" Then
            CreateHeaderUDF()
            CreateLineUDF()
        End If
    End Sub

    ''' <summary>
    ''' When no header fields are active, it hides the UDF cell and widens the main cell to full
    ''' width. Otherwise it adds one form-group div per field, with IDs built from aliasID (lblU_,
    ''' txtU_ or cboU_). Code that reads the entered values must find the controls under those IDs.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim dtUDF As New DataTable
        Dim strSQL As String = ""

        dtUDF = CustomFields(g_TableName)

        If dtUDF.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else
            For Each row In dtUDF.Rows
                Dim divGroup As New HtmlGenericControl("div")
                divGroup.ID = "myDiv" & row("aliasID")
                divGroup.Attributes.Add("class", "form-group")

                Dim lblUDF As New Label
                lblUDF.ID = "lblU_" & row("aliasID") & ""
                lblUDF.Text = row("descr")
                lblUDF.Attributes.Add("for", "txtU_" & row("aliasID"))
                divGroup.Controls.Add(lblUDF)

                ' A validationType of "N" means free entry in a textbox, and "V" means a dropdown
                ' filled from UDF1. Any other validation type produces a div holding only the
                ' label.
                Select Case row("validationType")
                    Case "N"
                        Dim txtUDF As New TextBox
                        txtUDF.ID = "txtU_" & row("aliasID") & ""
                        txtUDF.CssClass = "form-control"
                        txtUDF.Text = ""

                        ' A maps to a single-line box, T to multiline, and N to an HTML number
                        ' input. D becomes a time input when structuretype is T, and a date input
                        ' for every other structuretype. Any unlisted datatype keeps the plain
                        ' textbox defaults.
                        Select Case row("datatype")
                            Case "A"
                                txtUDF.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtUDF.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtUDF.Attributes.Add("type", "number")
                            Case "D"
                                Select Case row("structuretype")
                                    Case "D"
                                        txtUDF.Attributes.Add("type", "date")
                                    Case "T"
                                        txtUDF.Attributes.Add("type", "time")
                                    Case Else
                                        txtUDF.Attributes.Add("type", "date")
                                End Select
                        End Select

                        divGroup.Controls.Add(txtUDF)
                    Case "V"
                        Dim cboUDF As New DropDownList
                        cboUDF.ID = "cboU_" & row("aliasID")
                        PopulateDropDownUDF(cboUDF, row("tableID"), row("FieldID"))
                        cboUDF.CssClass = "form-control"
                        cboUDF.SelectedIndex = 0
                        divGroup.Controls.Add(cboUDF)
                End Select

                pnlUDF.Controls.Add(divGroup)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each active line field becomes an empty TemplateField whose header text is the field
    ''' description. The cells get their controls in gvlist_RowCreated, which finds the column by
    ''' matching that same header text.
    ''' </summary>
    Public Sub CreateLineUDF()
        Dim dtUDF As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""

        dtUDF = CustomFields(g_TableNameLine)

        Dim tfUDF As TemplateField
        If dtUDF.Rows.Count > 0 Then
            For Each row In dtUDF.Rows
                tfUDF = New TemplateField
                tfUDF.HeaderText = row("descr")
                gvList.Columns.Add(tfUDF)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns every definition column for the active OUDF rows of one table id. It is called for
    ''' the header, for the line columns, and again for each data row of gvList.
    ''' </summary>
    Public Function CustomFields(tableID As String) As DataTable
        Dim dtData As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""

        strSQL = "Select tableID,        fieldID,        aliasID,        descr,        datatype,        structureType,        typeSize,        validationType,        isActive,        notNull from OUDF Where isActive = 1    and tableID = '" & tableID & "' "
        dtData = oBase.GetSQLQuery(strSQL, CStr(Session("dbName")))
        Return dtData
    End Function

    ''' <summary>
    ''' Replaces the list items with the UDF1 values for one table and field, in indexID order,
    ''' showing descr and posting fldvalue.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, tableID As String, fieldID As String)
        Dim dtData As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""

        strSQL = "select fldvalue,        descr from UDF1 where tableID='" & tableID & "'    and fieldID = '" & fieldID & "' Order by indexID "
        dtData = oBase.GetSQLQuery(strSQL, CStr(Session("dbName")))

        cboUDF.Items.Clear()
        For Each row In dtData.Rows
            cboUDF.Items.Add(New ListItem(CStr(row("descr")), CStr(row("fldvalue"))))
        Next
    End Sub

    ''' <summary>
    ''' For each data row, re-reads the line field definitions and adds a textbox or dropdown to the
    ''' cell whose column header text equals the field description. Fields with any other validation
    ''' type add nothing.
    ''' </summary>
    Protected Sub gvlist_RowCreated(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowCreated
        Dim dtUDF As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""

        If e.Row.RowType = DataControlRowType.DataRow Then
            dtUDF = CustomFields(g_TableNameLine)

            For Each row In dtUDF.Rows
                Select Case row("validationType")
                    Case "N"
                        Dim i As Integer = 0
                        Dim txtUDF As New TextBox
                        ' Every row reuses the same ID, and the GridView row acts as the naming
                        ' container that keeps the rendered IDs distinct per row.
                        txtUDF.ID = "txtU_" & row("aliasID")

                        Select Case row("datatype")
                            Case "A"
                                txtUDF.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtUDF.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtUDF.Attributes.Add("type", "number")
                            Case "D"
                                Select Case row("structuretype")
                                    Case "D"
                                        txtUDF.Attributes.Add("type", "date")
                                    Case "T"
                                        txtUDF.Attributes.Add("type", "time")
                                    Case Else
                                        txtUDF.Attributes.Add("type", "date")
                                End Select
                        End Select

                        ' Header cells and data-row cells share positions, so counter i, advanced
                        ' for every header cell, indexes the matching cell in e.Row. This relies
                        ' on the header row being created before the data rows.
                        Dim headerRow As GridViewRow = gvList.HeaderRow
                        For Each cell As DataControlFieldCell In headerRow.Cells
                            If cell.Text = row("descr") Then
                                e.Row.Cells(i).Controls.Add(txtUDF)
                            End If
                            i += 1
                        Next
                    Case "V"
                        ' The same header-text match as the textbox branch, counted with j, places
                        ' the dropdown in its column.
                        Dim j As Integer = 0
                        Dim cboUDF As New DropDownList
                        cboUDF.ID = "cboU_" & row("aliasID")
                        PopulateDropDownUDF(cboUDF, row("tableID"), row("FieldID"))
                        cboUDF.SelectedIndex = 0

                        Dim headerRow As GridViewRow = gvList.HeaderRow
                        For Each cell As DataControlFieldCell In headerRow.Cells
                            If cell.Text = row("descr") Then
                                e.Row.Cells(j).Controls.Add(cboUDF)
                            End If
                            j += 1
                        Next
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Starts with a "Select Ship To" item whose value is empty, then adds each of the customer's
    ''' type 'S' addresses, using the address text as both label and value.
    ''' </summary>
    Public Sub PopulateShipToAddress(customerCode As String)
        Dim dtData As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""

        strSQL = "SELECT Address FROM customeraddress WHERE CardCode = '" & Replace(Replace(customerCode, "\", "\\"), "'", "''") & "' AND AdresType = 'S'"
        dtData = oBase.GetSQLQuery(strSQL, CStr(Session("dbName")))

        cboShipTo.Items.Clear()
        cboShipTo.Items.Add(New ListItem("Select Ship To", ""))
        For Each row In dtData.Rows
            cboShipTo.Items.Add(New ListItem(CStr(row("Address")), CStr(row("Address"))))
        Next
    End Sub

    ''' <summary>
    ''' The bill-to counterpart: a "Select Bill To" item with an empty value, then the customer's
    ''' type 'B' addresses, with the address text as both label and value.
    ''' </summary>
    Public Sub PopulateBillToAddress(customerCode As String)
        Dim dtData As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""

        strSQL = "SELECT Address FROM customeraddress WHERE CardCode = '" & Replace(Replace(customerCode, "\", "\\"), "'", "''") & "' AND AdresType = 'B'"
        dtData = oBase.GetSQLQuery(strSQL, CStr(Session("dbName")))

        cboBillTo.Items.Clear()
        cboBillTo.Items.Add(New ListItem("Select Bill To", ""))
        For Each row In dtData.Rows
            cboBillTo.Items.Add(New ListItem(CStr(row("Address")), CStr(row("Address"))))
        Next
    End Sub

    ''' <summary>
    ''' Lists the customers whose fathercard equals the trimmed customer code, sorted by name
    ''' descending and posting their code. The first item, "- No Child BP -", has an empty value and
    ''' remains the only item when no children exist.
    ''' </summary>
    Public Sub PopulateChildBP()
        Dim dtData As New DataTable
        Dim oBase As New BasePage
        Dim strSQL As String = ""

        strSQL = "SELECT `code`,        customername FROM customer WHERE fathercard = '" & Replace(Replace(Trim(txtCustomerCode.Text), "\", "\\"), "'", "''") & "' ORDER BY customername DESC"
        dtData = oBase.GetSQLQuery(strSQL, CStr(Session("dbName")))

        cboChildBP.Items.Clear()
        cboChildBP.Items.Add(New ListItem("- No Child BP -", ""))
        For Each row In dtData.Rows
            cboChildBP.Items.Add(New ListItem(CStr(row("customername")), CStr(row("code"))))
        Next
    End Sub

End Class
