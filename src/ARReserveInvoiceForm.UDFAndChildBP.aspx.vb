' Builds the invoice page's user-defined field inputs from active OUDF rows. Header fields become
' label-plus-input divs in pnlUDF, and line fields become extra GridView template columns whose
' cells are filled as each data row is created. A field's validationType picks a TextBox ("N") or
' a DropDownList ("V") loaded from UDF1, and datatype and structureType pick the HTML input type.
' Line cells are matched to fields by comparing header text with the field description, so the
' columns from CreateLineUDF must exist before rows are created. Child business partners fill
' cboChildBP from customer rows whose fathercard matches the typed customer code.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Web.Services
Imports System.Web.Script.Services
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient

Partial Public Class ARReserveInvoiceForm
    Inherits System.Web.UI.Page

    Sub CreateHeaderUDF()
        'Get Active User Defined Field
        Dim dtField As New DataTable
        Dim strSQL As String = ""

        ' With no active header fields, the UDF cell is hidden and the main cell takes the full
        ' width, so nothing is added to pnlUDF.
        dtField = CustomFields(g_TableName)

        If dtField.Rows.Count = 0 Then
            tdMain.Style("Width") = "100%"
            tdUDF.Style("display") = "none"

            Exit Sub
        End If

        For Each rowField In dtField.Rows()
            ' Currently Rendering DIV for every row, and name it for DIV ID, can utlised more column to render the input in single DIV
            Dim divRenderUDF As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
            ' IDs are built from aliasID alone, so two fields sharing an aliasID would give
            ' duplicate control IDs in the panel.
            divRenderUDF.ID = "myDiv" & rowField("aliasID")
            divRenderUDF.Attributes.Add("class", "form-group")   '---> This line handles the vertical spacing

            ' Currently Label set as column 1
            Dim lblRenderUDF As New Label
            lblRenderUDF.ID = "lblU_" & rowField("aliasID") & ""   '---> **adding of underscore is to allow the SAPCode >> UDF table >> AliasID
            lblRenderUDF.Text = rowField("descr") '-> text label
            lblRenderUDF.Attributes.Add("for", "txtU_" & rowField("aliasID"))
            divRenderUDF.Controls.Add(lblRenderUDF)

            ' A validationType other than "N" or "V" leaves the div with only its label.
            Select Case rowField("validationType")
                Case "N"
                    Dim txtRenderUDF As New TextBox
                    txtRenderUDF.ID = "txtU_" & rowField("aliasID") & ""
                    txtRenderUDF.CssClass = "form-control"
                    txtRenderUDF.Text = ""
                    ' A datatype outside A, T, N and D keeps the TextBox's default single-line
                    ' mode; "N" only sets the HTML type attribute, so the server still receives
                    ' text.
                    Select Case rowField("datatype")
                        Case "A"
                            txtRenderUDF.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            txtRenderUDF.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            txtRenderUDF.Attributes.Add("type", "number")

                        Case "D"
                            ' Only structureType "T" gives a time input; "D" and any other value
                            ' give a date input.
                            Select Case rowField("structuretype")
                                Case "D"
                                    txtRenderUDF.Attributes.Add("type", "date")
                                Case "T"
                                    txtRenderUDF.Attributes.Add("type", "time")
                                Case Else
                                    txtRenderUDF.Attributes.Add("type", "date")
                            End Select
                    End Select
                    divRenderUDF.Controls.Add(txtRenderUDF)

                Case "V"
                    Dim cboRenderUDF As New DropDownList
                    cboRenderUDF.ID = "cboU_" & rowField("aliasID") & ""
                    PopulateDropDownUDF(cboRenderUDF, rowField("tableID"), rowField("FieldID"))
                    cboRenderUDF.CssClass = "form-control"
                    ' Selects the first UDF1 value, which is the one with the lowest indexID.
                    cboRenderUDF.SelectedIndex = 0
                    divRenderUDF.Controls.Add(cboRenderUDF)

            End Select

            ' Divs are appended in the order the OUDF query returns the field rows.
            pnlUDF.Controls.Add(divRenderUDF)
        Next

    End Sub

    Sub CreateLineUDF()
        'Get Active User Defined Field
        Dim dtField As New DataTable
        Dim objBP As New BasePage
        Dim strSQL As String = ""

        dtField = CustomFields(g_TableNameLine)

        If dtField.Rows.Count > 0 Then
            For Each rowField In dtField.Rows()


                ' Only the header text is set here; the cells stay empty until gvlist_RowCreated
                ' finds this column by its header text.
                Dim newColumnTemplate As New TemplateField()
                newColumnTemplate.HeaderText = rowField("descr")
                gvList.Columns.Add(newColumnTemplate)
            Next
        End If

    End Sub

    Function CustomFields(ByVal tableID As String) As DataTable
        Dim dtField As New DataTable
        Dim objBP As New BasePage
        Dim strSQL As String = ""

        ' A Nothing tableID is turned into an empty string, and the value is escaped before it is
        ' concatenated into the query.
        strSQL = "Select " & _
               " tableID, " & _
               "       fieldID, " & _
               "       aliasID, " & _
               "       descr, " & _
               "       datatype, " & _
               "       structureType, " & _
               "       typeSize, " & _
               "       validationType, " & _
               "       isActive, " & _
               "       notNull " & _
               "from OUDF Where isActive = 1 " & _
               "   and tableID = '" & MySqlHelper.EscapeString(If(tableID, "")) & "' "

        ' Every call creates a new BasePage and queries the database named in the session, so each
        ' call is a separate round trip.
        dtField = objBP.GetSQLQuery(strSQL, Session("dbName"))

        Return dtField

    End Function

    Sub PopulateDropDownUDF(ByRef cboUDF As DropDownList, ByVal tableID As String, ByVal fieldID As String)
        Dim dt As New DataTable
        Dim objBP As New BasePage
        Dim strSQLCombo As String = ""

        ' Ordering by indexID fixes the list order, and so decides which option is selected by
        ' default.
        strSQLCombo = "select fldvalue, " & _
                     "       descr " & _
                     "from UDF1 where tableID='" & MySqlHelper.EscapeString(If(tableID, "")) & "' " & _
                     "   and fieldID = '" & MySqlHelper.EscapeString(If(fieldID, "")) & "' Order by indexID "

        dt = objBP.GetSQLQuery(strSQLCombo, Session("dbName"))

        ' Clearing first keeps repeated calls from stacking duplicate options.
        cboUDF.Items.Clear()
        For Each rowCombo In dt.Rows
            cboUDF.Items.Add(New ListItem(rowCombo("descr"), rowCombo("fldvalue")))
        Next

    End Sub


    Protected Sub gvlist_RowCreated(sender As Object, e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles gvList.RowCreated
        'Get Active User Defined Field
        Dim dtField As New DataTable
        Dim objBP As New BasePage
        Dim strSQL As String = ""

        ' Header, footer and pager rows get no UDF controls.
        If e.Row.RowType <> DataControlRowType.DataRow Then
            'NOTHING TAKE PLACE
            Exit Sub
        End If

        ' The field list is queried again for every data row, and each dropdown field adds one
        ' more query per row.
        dtField = CustomFields(g_TableNameLine)

        For Each rowField In dtField.Rows()
            Select Case rowField("validationType")
                Case "N"
                    ' index walks the header cells in step with the row's cells. If the headers
                    ' are "Item", "Qty" and "Color" and descr is "Color", index is 2 at the match,
                    ' so the TextBox goes into cell 2 of this row.
                    Dim index As Integer = 0
                    Dim txtRenderUDF As New TextBox
                    txtRenderUDF.ID = "txtU_" & rowField("aliasID") & ""
                    Select Case rowField("datatype")
                        Case "A"
                            txtRenderUDF.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            txtRenderUDF.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            txtRenderUDF.Attributes.Add("type", "number")

                        Case "D"
                            Select Case rowField("structuretype")
                                Case "D"
                                    txtRenderUDF.Attributes.Add("type", "date")
                                Case "T"
                                    txtRenderUDF.Attributes.Add("type", "time")
                                Case Else
                                    txtRenderUDF.Attributes.Add("type", "date")
                            End Select
                    End Select

                    Dim header As GridViewRow = gvList.HeaderRow
                    For Each cell As DataControlFieldCell In header.Cells
                        ' Matching is by display text, so a field whose description equals another
                        ' column's header also gets its control put into that column's cell.
                        If cell.Text = rowField("descr") Then
                            e.Row.Cells(index).Controls.Add(txtRenderUDF)
                        End If
                        index += 1
                    Next

                Case "V"
                    Dim indexVal As Integer = 0
                    Dim cboRenderUDF As New DropDownList
                    cboRenderUDF.ID = "cboU_" & rowField("aliasID") & ""
                    PopulateDropDownUDF(cboRenderUDF, rowField("tableID"), rowField("FieldID"))
                    ' Set after the options are loaded, so that index 0 refers to the first UDF1
                    ' value.
                    cboRenderUDF.SelectedIndex = 0

                    Dim header As GridViewRow = gvList.HeaderRow
                    For Each cell As DataControlFieldCell In header.Cells
                        If cell.Text = rowField("descr") Then
                            e.Row.Cells(indexVal).Controls.Add(cboRenderUDF)
                        End If
                        indexVal += 1
                    Next

            End Select
        Next

    End Sub

    Sub PopulateChildBP()

        Dim dt As New DataTable
        Dim objBP As New BasePage
        Dim strSQLCombo As String = ""

        ' Lists customers whose fathercard equals the trimmed customer code, sorted by name in
        ' descending order.
        strSQLCombo = "SELECT `code`," & _
                      "       customername" & _
                      " FROM customer" & _
                      " WHERE fathercard = '" & MySqlHelper.EscapeString(Trim(txtCustomerCode.Text)) & "'" & _
                      " ORDER BY customername DESC"

        dt = objBP.GetSQLQuery(strSQLCombo, Session("dbName"))
        cboChildBP.Items.Clear()
        ' The leading item has an empty value, so choosing it means no child partner; it stays
        ' even when the query returns no rows.
        cboChildBP.Items.Add(New ListItem("- No Child BP -", ""))
        For Each rowCombo In dt.Rows
            cboChildBP.Items.Add(New ListItem(rowCombo("customername"), rowCombo("code")))
        Next

    End Sub

End Class
