' Builds the data-driven parts of a delivery form page: dimension column headers, the print layout
' menu, user-defined field (UDF) inputs, and customer address and child dropdowns. Header UDF
' inputs are built when pnlUDF initialises. Line UDFs are first added as grid TemplateFields, and
' gvlist_RowCreated then matches each field's description against the header text to place an
' input in every data row. Every query runs through BasePage.GetSQLQuery against the session's
' database name, and quoted text values go through EscapeSql first. The address and child
' dropdowns start with an entry whose value is empty.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.Services
Imports System.Web.Script.Services
Imports Newtonsoft.Json
Imports System.Web.UI.HtmlControls
Imports MySql.Data.MySqlClient

Partial Public Class DeliveryForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Relabels or hides the five dimension columns using the dimension table. For example, if the
    ''' row for "Dimension 3" has dimActive 1 and DimDesc "Region", the header cell reading
    ''' "Dimension 3" becomes "Region". If dimActive is 0, that column is hidden. A dimension with
    ''' no row leaves its flag as "", so its column is hidden too.
    ''' </summary>
    Public Sub ShowAndHideDimension(ByRef gvRow As GridViewRow, ByRef gv As GridView)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        Dim dimen1 As String = ""
        Dim dimen2 As String = ""
        Dim dimen3 As String = ""
        Dim dimen4 As String = ""
        Dim dimen5 As String = ""
        Dim dimname1 As String = ""
        Dim dimname2 As String = ""
        Dim dimname3 As String = ""
        Dim dimname4 As String = ""
        Dim dimname5 As String = ""
        strSQL = "Select dimName, " _
                & "      ifnull(dimActive,0) as dimActive, " _
                & "      ifnull(DimDesc,'') as DimDesc " _
                & "From dimension Order by dimcode "

        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        For Each row1 In dt.Rows
            Select Case row1("dimName")
                Case "Dimension 1"
                    dimen1 = row1("dimActive")
                    dimname1 = row1("DimDesc")
                Case "Dimension 2"
                    dimen2 = row1("dimActive")
                    dimname2 = row1("DimDesc")
                Case "Dimension 3"
                    dimen3 = row1("dimActive")
                    dimname3 = row1("DimDesc")
                Case "Dimension 4"
                    dimen4 = row1("dimActive")
                    dimname4 = row1("DimDesc")
                Case "Dimension 5"
                    dimen5 = row1("dimActive")
                    dimname5 = row1("DimDesc")
            End Select
        Next row1
        ' cellpos advances for every cell, matched or not, so it stays the index used for
        ' gv.Columns.
        Dim cellpos As Integer = 0
        For Each cell As DataControlFieldCell In gvRow.Cells
            Select Case cell.Text
                Case "Dimension 1"
                    If dimen1 = "1" Then
                        cell.Text = dimname1
                    Else
                        gv.Columns(cellpos).Visible = False
                    End If
                Case "Dimension 2"
                    If dimen2 = "1" Then
                        cell.Text = dimname2
                    Else
                        gv.Columns(cellpos).Visible = False
                    End If
                Case "Dimension 3"
                    If dimen3 = "1" Then
                        cell.Text = dimname3
                    Else
                        gv.Columns(cellpos).Visible = False
                    End If
                Case "Dimension 4"
                    If dimen4 = "1" Then
                        cell.Text = dimname4
                    Else
                        gv.Columns(cellpos).Visible = False
                    End If
                Case "Dimension 5"
                    If dimen5 = "1" Then
                        cell.Text = dimname5
                    Else
                        gv.Columns(cellpos).Visible = False
                    End If
            End Select
            cellpos = cellpos + 1
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the print dropdown with one item per active layout for module 35 and the current
    ''' document type. Each item opens PrintReportForm in a new window, passing the module, the
    ''' layoutID and the session's transNo.
    ''' </summary>
    Public Sub GetPrintLayout()
        Dim bp As New BasePage
        Dim dt As New DataTable

        Dim strSQL As String = ""
        Dim html As String = ""

        ulPrint.Controls.Clear()

        ' Only the first character of the selected document type is matched against docType. An
        ' empty selection gives an empty string.
        strSQL = "SELECT layoutID, " _
                & "        layoutName " _
                & "FROM RPTLOUT Where isActive=1 " _
                & "     and moduleID = '" & 35 & "' " _
                & "     and docType = '" & EscapeSql(Mid(cboDocType.SelectedValue, 1, 1)) & "' "

        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        For Each dr In dt.Rows
            ' layoutName is written into the markup exactly as stored.
            html = "<li style='padding-6'>" _
                    & "        <a class='dropdown-item noloader' href='#' onclick='window.open(""../Reports/PrintReportForm.aspx?m=" & 35 & "&l=" & dr("layoutID") & "&t=" & Session("transNo") & """); return false;'>  " _
                    & "         <div class='dropdown-message small'>" & dr("layoutName") & "</div> " _
                    & "       </a> " _
                    & "       <div class='dropdown-divider'></div>  " _
                    & " </li> "

            ulPrint.Controls.Add(New LiteralControl(html))
        Next
    End Sub

    ''' <summary>
    ''' Runs on Init, so the dynamic UDF controls are rebuilt on every request before posted values
    ''' are applied to them. Nothing is built while the session has no database name.
    ''' </summary>
    Sub pnlUDF_Init(sender As Object, e As EventArgs) Handles pnlUDF.Init
        If Trim(Session("dbName")) <> "" Then
            CreateHeaderUDF()
            CreateLineUDF()
        End If
    End Sub

    ''' <summary>
    ''' Adds a form group to pnlUDF for each active header UDF: a label plus a textbox
    ''' (validationType "N") or a dropdown ("V"). Any other validationType gets only the label.
    ''' Control IDs are built from aliasID with the prefixes lblU_, txtU_ and cboU_.
    ''' </summary>
    Public Sub CreateHeaderUDF()
        Dim dt As New DataTable
        Dim strSQL As String = ""
        dt = CustomFields(g_TableName)
        ' With no header fields, the main cell takes the full width and the UDF cell is hidden.
        If dt.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else
            For Each dr In dt.Rows
                Dim div1 As New HtmlGenericControl("div")
                div1.ID = "myDiv" & dr("aliasID")
                div1.Attributes.Add("class", "form-group")

                Dim txt1 As New Label
                txt1.ID = "lblU_" & dr("aliasID") & ""
                txt1.Text = dr("descr")
                txt1.Attributes.Add("for", "txtU_" & dr("aliasID"))
                div1.Controls.Add(txt1)

                Select Case dr("validationType")
                    Case "N"
                        Dim txt As New TextBox
                        txt.ID = "txtU_" & dr("aliasID") & ""
                        txt.CssClass = "form-control"
                        txt.Text = ""
                        ' datatype A gives a single-line box, T a multi-line box, N a number
                        ' input, and D a date input. For D, a structuretype of "T" gives a time
                        ' input instead, and any other structuretype falls back to date.
                        Select Case dr("datatype")
                            Case "A"
                                txt.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txt.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txt.Attributes.Add("type", "number")
                            Case "D"
                                Select Case dr("structuretype")
                                    Case "D"
                                        txt.Attributes.Add("type", "date")
                                    Case "T"
                                        txt.Attributes.Add("type", "time")
                                    Case Else
                                        txt.Attributes.Add("type", "date")
                                End Select
                        End Select
                        div1.Controls.Add(txt)
                    Case "V"
                        Dim cbo As New DropDownList
                        cbo.ID = "cboU_" & dr("aliasID")
                        PopulateDropDownUDF(cbo, dr("tableID"), dr("FieldID"))
                        cbo.CssClass = "form-control"
                        cbo.SelectedIndex = 0
                        div1.Controls.Add(cbo)
                End Select
                pnlUDF.Controls.Add(div1)
            Next dr
        End If
    End Sub

    ''' <summary>
    ''' Appends one TemplateField per active line UDF, using the field's descr as the header text.
    ''' The inputs inside these columns are added per row by gvlist_RowCreated, which finds each
    ''' column by that same header text.
    ''' </summary>
    Public Sub CreateLineUDF()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        dt = CustomFields(g_TableNameLine)
        If dt.Rows.Count > 0 Then
            For Each dr In dt.Rows
                Dim templateField1 As New TemplateField()
                templateField1.HeaderText = dr("descr")
                gvList.Columns.Add(templateField1)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the active OUDF definitions for the given table. The header builder, the line column
    ''' builder and gvlist_RowCreated each call it, so it runs once per data row as well.
    ''' </summary>
    Public Function CustomFields(tableID As String) As DataTable
        Dim bp As New BasePage
        Dim dt As New DataTable
        Dim strSQL As String = ""

        strSQL = "Select tableID, " _
                & "       fieldID, " _
                & "       aliasID, " _
                & "       descr, " _
                & "       datatype, " _
                & "       structureType, " _
                & "       typeSize, " _
                & "       validationType, " _
                & "       isActive, " _
                & "       notNull " _
                & "from OUDF " _
                & "Where isActive = 1 " _
                & "   and tableID = '" & EscapeSql(tableID) & "' "
        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        Return dt
    End Function

    ''' <summary>
    ''' Clears the dropdown and fills it from UDF1 in indexID order, with descr as the shown text
    ''' and fldvalue as the value.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        strSQL = "select fldvalue, " _
        & "       descr " _
        & "from UDF1 where tableID='" & EscapeSql(tableID) & "' " _
        & "   and fieldID = '" & EscapeSql(fieldID) & "' Order by indexID "
        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        cboUDF.Items.Clear()
        For Each dr In dt.Rows
            cboUDF.Items.Add(New ListItem(dr("descr"), dr("fldvalue")))
        Next
    End Sub

    ''' <summary>
    ''' For data rows only, creates one input per line UDF, using the same type rules as the header
    ''' fields. Unlike the header inputs, these get no form-control class. Each GridViewRow is a
    ''' naming container, so repeating txtU_ and cboU_ IDs in every row does not collide.
    ''' </summary>
    Protected Sub gvlist_RowCreated(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowCreated
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then
            dt = CustomFields(g_TableNameLine)
            For Each dr In dt.Rows
                Select Case dr("validationType")
                    Case "N"
                        Dim columPosition As Integer = 0
                        Dim txt As New TextBox
                        txt.ID = "txtU_" & dr("aliasID")
                        Select Case dr("datatype")
                            Case "A"
                                txt.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txt.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txt.Attributes.Add("type", "number")
                            Case "D"
                                Select Case dr("structuretype")
                                    Case "D"
                                        txt.Attributes.Add("type", "date")
                                    Case "T"
                                        txt.Attributes.Add("type", "time")
                                    Case Else
                                        txt.Attributes.Add("type", "date")
                                End Select
                        End Select
                        ' columPosition counts every header cell, so it equals the cell index in
                        ' the data row. For example, if descr matches the third header cell, the
                        ' textbox goes into e.Row.Cells(2). If no header text matches, no control
                        ' is added.
                        For Each cell As DataControlFieldCell In gvList.HeaderRow.Cells
                            If cell.Text = dr("descr") Then
                                e.Row.Cells(columPosition).Controls.Add(txt)
                            End If
                            columPosition = columPosition + 1
                        Next

                    Case "V"
                        Dim columPosition As Integer = 0
                        Dim cbo As New DropDownList
                        cbo.ID = "cboU_" & dr("aliasID")
                        PopulateDropDownUDF(cbo, dr("tableID"), dr("FieldID"))
                        cbo.SelectedIndex = 0
                        ' Same header-text search as the textbox case, placing the dropdown in the
                        ' matching cell.
                        For Each cell As DataControlFieldCell In gvList.HeaderRow.Cells
                            If cell.Text = dr("descr") Then
                                e.Row.Cells(columPosition).Controls.Add(cbo)
                            End If
                            columPosition = columPosition + 1
                        Next
                End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills cboShipTo with the customer's ship-to addresses (AdresType 'S'), using the address
    ''' text as both text and value.
    ''' </summary>
    Public Sub PopulateShipToAddress(customerCode As String)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""

        strSQL = "SELECT Address FROM customeraddress WHERE CardCode = '" & EscapeSql(customerCode) & "' AND AdresType = 'S'"

        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        cboShipTo.Items.Clear()
        ' The placeholder has an empty value, so no chosen address shows up as "".
        cboShipTo.Items.Add(New ListItem("Select Ship To", ""))

        For Each dr In dt.Rows
            cboShipTo.Items.Add(New ListItem(dr("Address"), dr("Address")))
        Next
    End Sub

    ''' <summary>
    ''' Same as the ship-to list, but for bill-to addresses (AdresType 'B') into cboBillTo.
    ''' </summary>
    Public Sub PopulateBillToAddress(customerCode As String)
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""

        strSQL = "SELECT Address FROM customeraddress WHERE CardCode = '" & EscapeSql(customerCode) & "' AND AdresType = 'B'"

        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        cboBillTo.Items.Clear()
        cboBillTo.Items.Add(New ListItem("Select Bill To", ""))

        For Each dr In dt.Rows
            cboBillTo.Items.Add(New ListItem(dr("Address"), dr("Address")))
        Next
    End Sub

    ''' <summary>
    ''' Lists the customers whose fathercard equals the trimmed code in txtCustomerCode, ordered by
    ''' name descending. The code is the value and the name is the shown text.
    ''' </summary>
    Public Sub PopulateChildBP()
        Dim dt As New DataTable
        Dim bp As New BasePage
        Dim strSQL As String = ""

        strSQL = "SELECT `code`, " _
               & "       customername " _
               & "FROM customer WHERE fathercard = '" & EscapeSql(Trim(txtCustomerCode.Text)) & "' " _
               & "ORDER BY customername DESC"

        dt = bp.GetSQLQuery(strSQL, Session("dbName"))
        cboChildBP.Items.Clear()
        ' The first entry, with an empty value, stands for having no child customer.
        cboChildBP.Items.Add(New ListItem("- No Child BP -", ""))

        For Each dr In dt.Rows
            cboChildBP.Items.Add(New ListItem(dr("customername"), dr("code")))
        Next
    End Sub

    ''' <summary>
    ''' Turns Nothing into an empty string, then uses MySqlHelper.EscapeString to escape quotes and
    ''' special characters so the value can sit inside the single-quoted literals of the SQL strings
    ''' above.
    ''' </summary>
    Private Function EscapeSql(value As String) As String
        Return MySqlHelper.EscapeString(If(value, ""))
    End Function
End Class
