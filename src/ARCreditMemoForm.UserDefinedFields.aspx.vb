' Builds the user-defined field inputs for the credit memo page from the active metadata rows in
' OUDF. Header fields become labelled textboxes or dropdowns inside pnlUDF. Line fields take two
' steps. CreateLineUDF first adds one grid column per field, titled with its descr. Then, as each
' data row is created, gvlist_RowCreated puts a control into the cell whose header text matches
' that descr, so the columns must already exist. Dropdown options come from UDF1, and every
' control ID is built from aliasID.
Imports Newtonsoft.Json
Imports System.Data
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Partial Class ARCreditMemoForm
    Inherits System.Web.UI.Page


#Region "UDF"
    ''' <summary>
    ''' Reads the header field metadata for g_TableName and builds one form-group div per row, or
    ''' collapses the UDF cell when there are no fields.
    ''' </summary>
    Public Sub CreateHeaderUDF()

        Dim dtUDF As DataTable = New DataTable
        Dim TableID As String = ""
        dtUDF = CustomFields(g_TableName)

        ' When no fields are active, tdUDF is hidden and tdMain takes the full width, so no empty
        ' side panel is shown.
        If dtUDF.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"
        Else
            For Each row In dtUDF.Rows

                Dim divUDF As HtmlGenericControl = New HtmlGenericControl("div")
                ' IDs come from aliasID, so aliasID "Ref" yields myDivRef, lblU_Ref and txtU_Ref
                ' or cboU_Ref.
                divUDF.ID = "myDiv" & row("aliasID")
                divUDF.Attributes.Add("class", "form-group")

                '' Label 
                Dim lblUDF As Label = New Label()
                lblUDF.ID = "lblU_" & row("aliasID") & ""
                lblUDF.Text = row("descr")
                ' The label's for attribute always names the txtU_ ID, whatever control follows.
                lblUDF.Attributes.Add("for", "txtU_" & row("aliasID"))
                divUDF.Controls.Add(lblUDF)


                ''TextBox

                Select Case row("validationType")

                    ' A validationType of "N" gives a textbox and "V" gives a dropdown; for any
                    ' other value the div holds only the label.
                    Case "N"
                        Dim txtUDF As TextBox = New TextBox()
                        txtUDF.ID = "txtU_" & row("aliasID") & ""
                        txtUDF.CssClass = "form-control"
                        txtUDF.Text = ""
                        ' A datatype of A gives single-line, T multiline and N a number input; any
                        ' other datatype keeps the default single-line box.
                        Select Case row("datatype")
                            Case "A"
                                txtUDF.TextMode = TextBoxMode.SingleLine
                            Case "T"
                                txtUDF.TextMode = TextBoxMode.MultiLine
                            Case "N"
                                txtUDF.Attributes.Add("type", "number")
                            Case "D"
                                ' A structuretype of T gives a time input, and D or any other
                                ' value gives a date input.
                                Select Case row("structuretype")
                                    Case "D"
                                        txtUDF.Attributes.Add("type", "date")
                                    Case "T"
                                        txtUDF.Attributes.Add("type", "time")
                                    Case Else
                                        txtUDF.Attributes.Add("type", "date")
                                End Select
                        End Select
                        divUDF.Controls.Add(txtUDF)

                    Case "V"
                        Dim cboUDF As DropDownList = New DropDownList()
                        cboUDF.ID = "cboU_" & row("aliasID")
                        ' The list is filled before SelectedIndex is set, so the first UDF1 option
                        ' becomes the initial choice.
                        PopulateDropDownUDF(cboUDF, row("tableID"), row("FieldID"))
                        cboUDF.CssClass = "form-control"
                        cboUDF.SelectedIndex = 0
                        divUDF.Controls.Add(cboUDF)
                End Select
                pnlUDF.Controls.Add(divUDF)
            Next

        End If
    End Sub
    ''' <summary>
    ''' Adds one TemplateField per active line field, with its descr as the header text; the columns
    ''' carry no controls themselves, because gvlist_RowCreated fills their cells.
    ''' </summary>
    Public Sub CreateLineUDF()

        Dim dtLineUDF As DataTable = New DataTable
        Dim baseSQL As BasePage = New BasePage()
        Dim SQL As String = ""
        dtLineUDF = CustomFields(g_TableNameLine)

        If dtLineUDF.Rows.Count > 0 Then
            For Each row In dtLineUDF.Rows
                Dim templateUDF As New TemplateField
                templateUDF.HeaderText = row("descr")
                gvList.Columns.Add(templateUDF)

            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns the active OUDF rows for tableID from the database named in Session("dbName"); the
    ''' callers use aliasID, descr, datatype, structureType, validationType, tableID and fieldID.
    ''' </summary>
    Function CustomFields(ByVal tableID As String) As DataTable

        Dim dtUDF As DataTable = New DataTable
        Dim baseSQL As BasePage = New BasePage()
        Dim SQL As String = ""


        ' The table ID goes through EscapeSqlValue before being placed inside the quoted literal.
        SQL = "Select tableID, " & _
               "       fieldID, " & _
               "       aliasID, " & _
               "       descr, " & _
               "       datatype, " & _
               "       structureType, " & _
               "       typeSize, " & _
               "       validationType, " & _
               "       isActive, " & _
               "       notNull from OUDF Where isActive = 1    and tableID = '" & EscapeSqlValue(tableID) & "' "


        dtUDF = baseSQL.GetSQLQuery(SQL, Session("dbName"))
        Return dtUDF
    End Function
    ''' <summary>
    ''' Clears the list and adds one item per UDF1 row for this table and field, with descr as the
    ''' text and fldvalue as the value, in indexID order.
    ''' </summary>
    Public Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)


        Dim dt As DataTable = New DataTable
        Dim baseSQL As BasePage = New BasePage()
        Dim SQL As String = ""

        SQL = "select fldvalue, " & _
        "       descr from UDF1 where tableID='" & EscapeSqlValue(tableID) & "'  " & _
        "  and fieldID = '" & EscapeSqlValue(fieldID) & "' Order by indexID "

        dt = baseSQL.GetSQLQuery(SQL, Session("dbName"))
        cboUDF.Items.Clear()
        For Each row In dt.Rows
            cboUDF.Items.Add(New ListItem(row("descr"), row("fldvalue")))
        Next

    End Sub
    ''' <summary>
    ''' Backslashes are doubled first and single quotes second, so "O'Neil" becomes "O''Neil" and
    ''' "a\b" becomes "a\\b".
    ''' </summary>
    Private Function EscapeSqlValue(ByVal value As String) As String
        Return Replace(Replace(value, "\", "\\"), "'", "''")
    End Function
    ''' <summary>
    ''' For each grid data row, re-reads the line field metadata and builds a fresh control for
    ''' every field.
    ''' </summary>
    Protected Sub gvlist_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowCreated

        Dim dtLineUDF As DataTable = New DataTable
        Dim baseSQL As BasePage = New BasePage()
        Dim SQL As String = ""
        ' Header, footer and other row types are skipped, so only data rows get field controls.
        If e.Row.RowType = DataControlRowType.DataRow Then
            dtLineUDF = CustomFields(g_TableNameLine)
            For Each row In dtLineUDF.Rows

                Select Case row("validationType")

                    Case "N"
                        ' indexUDF counts header cells, so the control lands in the cell of the
                        ' same index in this row.
                        Dim indexUDF As Integer = 0

                        Dim txtUDF As TextBox = New TextBox()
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

                        ' Each header cell's text is compared with descr, and the control is added
                        ' at the matching position, e.g. a match in the fourth header cell puts it
                        ' into e.Row.Cells(3).
                        For Each udf As DataControlFieldCell In gvList.HeaderRow.Cells
                            If udf.Text = row("descr") Then
                                e.Row.Cells(indexUDF).Controls.Add(txtUDF)                   ''--> add Column UDF in gvList
                            End If
                            indexUDF += 1
                        Next

                    Case "V"
                        Dim indexUDF As Integer = 0
                        Dim cboUDF As DropDownList = New DropDownList()
                        cboUDF.ID = "cboU_" & row("aliasID")
                        PopulateDropDownUDF(cboUDF, row("tableID"), row("FieldID"))

                        ' The first UDF1 option starts selected, as in the header dropdowns.
                        cboUDF.SelectedIndex = 0
                        For Each udf As DataControlFieldCell In gvList.HeaderRow.Cells
                            If udf.Text = row("descr") Then
                                e.Row.Cells(indexUDF).Controls.Add(cboUDF)                   ''--> add Column UDF in gvList
                            End If
                            indexUDF += 1
                        Next

                End Select

            Next
        End If

    End Sub
#End Region


End Class
