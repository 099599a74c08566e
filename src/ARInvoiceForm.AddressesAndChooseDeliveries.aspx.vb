' Supports an invoice page in four ways. It adds input controls for custom line fields to the rows
' of gvList, fills the ship-to and bill-to address dropdowns from a customer's address records,
' loads a nested grid of delivery lines under each row of gvCopyFrom, and handles deliveries
' chosen on the client. The row-created handler finds the column for each control by matching
' gvList's header text against the field description. btnChoose reads '@'-separated records of
' '|'-separated fields from a hidden field and passes each record to SaveMultipleDel. It then
' calls SaveSession and reloads the page.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.Services

Imports System.Web.HttpContext
Imports MySql.Data.MySqlClient
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Partial Public Class ARInvoiceForm
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs as each grid row is created, and only data rows receive controls. A custom field with
    ''' validation type "N" gets a textbox and one with "V" gets a dropdown. Any other type adds
    ''' nothing.
    ''' </summary>
    Protected Sub gvlist_RowCreated(sender As Object, e As GridViewRowEventArgs) Handles gvList.RowCreated
        Dim dtUDF As New DataTable
        Dim g As New BasePage
        Dim sInventoryNum As String = ""
        If e.Row.RowType = DataControlRowType.DataRow Then
            dtUDF = CustomFields(g_TableNameLine)
            For Each rowUDF In dtUDF.Rows
                If rowUDF("validationType") = "N" Then
                    Dim i As Integer = 0
                    Dim cell As DataControlFieldCell
                    Dim txtUDF As New TextBox
                    txtUDF.ID = "txtU_" & rowUDF("aliasID")
                    ' "A" gives a single-line box, "T" a multiline box and "N" an HTML number
                    ' input. For "D", the structure type picks time for "T" and date otherwise.
                    ' Any other data type keeps the default textbox.
                    Select Case rowUDF("datatype")
                        Case "A"
                            txtUDF.TextMode = TextBoxMode.SingleLine
                        Case "T"
                            txtUDF.TextMode = TextBoxMode.MultiLine
                        Case "N"
                            txtUDF.Attributes.Add("type", "number")
                        Case "D"
                            Select Case rowUDF("structuretype")
                                Case "D"
                                    txtUDF.Attributes.Add("type", "date")
                                Case "T"
                                    txtUDF.Attributes.Add("type", "time")
                                Case Else
                                    txtUDF.Attributes.Add("type", "date")
                            End Select
                    End Select

                    ' The counter advances for every header cell, so it equals the data row's cell
                    ' position when the header text matches the field description. If no header
                    ' matches, the control is not added.
                    With gvList.HeaderRow
                        For Each cell In .Cells
                            If cell.Text = rowUDF("descr") Then
                                e.Row.Cells(i).Controls.Add(txtUDF)
                            End If
                            i = i + 1
                        Next
                    End With
                ElseIf rowUDF("validationType") = "V" Then
                    Dim cbo As New DropDownList
                    cbo.ID = "cboU_" & rowUDF("aliasID")

                    Dim iColumn As Integer = 0
                    PopulateDropDownUDF(cbo, rowUDF("tableID"), rowUDF("FieldID"))
                    ' Defaults the dropdown to its first entry once it has been populated.
                    cbo.SelectedIndex = 0
                    With gvList.HeaderRow
                        For Each cells As DataControlFieldCell In .Cells
                            If cells.Text = rowUDF("descr") Then
                                e.Row.Cells(iColumn).Controls.Add(cbo)
                            End If
                            iColumn = iColumn + 1
                        Next
                    End With
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the list from the customer's 'S' address rows. The first entry is a placeholder
    ''' with an empty value. A null code is escaped as an empty string, which leaves only the
    ''' placeholder.
    ''' </summary>
    Public Sub PopulateShipToAddress(customerCode As String)
        Dim dt As New DataTable
        Dim g As New BasePage
        Dim sSQL As String = ""
        sSQL = "SELECT Address FROM customeraddress WHERE CardCode = '" & MySqlHelper.EscapeString(If(customerCode, "")) & "' AND AdresType = 'S'"

        dt = g.GetSQLQuery(sSQL, Session("dbName"))
        cboShipTo.Items.Clear()
        cboShipTo.Items.Add(New ListItem("Select Ship To", ""))
        For Each row In dt.Rows
            cboShipTo.Items.Add(New ListItem(row("Address"), row("Address")))
        Next
    End Sub
    ''' <summary>
    ''' Same as the ship-to list, but reads the 'B' address rows.
    ''' </summary>
    Public Sub PopulateBillToAddress(customerCode As String)
        Dim dt As New DataTable
        Dim g As New BasePage
        Dim sSQL As String = ""
        sSQL = "SELECT Address FROM customeraddress WHERE CardCode = '" & MySqlHelper.EscapeString(If(customerCode, "")) & "' AND AdresType = 'B'"

        dt = g.GetSQLQuery(sSQL, Session("dbName"))
        cboBillTo.Items.Clear()
        cboBillTo.Items.Add(New ListItem("Select Bill To", ""))
        For Each row In dt.Rows
            cboBillTo.Items.Add(New ListItem(row("Address"), row("Address")))
        Next
    End Sub
    Protected Sub OnRowDataBoundLine(sender As Object, e As GridViewRowEventArgs)
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' The row's data key is taken as the delivery's transaction number, and its lines are
            ' loaded into the nested gvLine grid.
            Dim transno As String = gvCopyFrom.DataKeys(e.Row.RowIndex).Value.ToString()
            Dim gvline As GridView = TryCast(e.Row.FindControl("gvLine"), GridView)
            gvline.DataSource = GetDelLine(String.Format("select transno,itemcd,itemnm,openQty,dellID from deliveryl where transno ='{0}'", MySqlHelper.EscapeString(transno)))
            gvline.DataBind()
        End If
    End Sub
    Public Function GetDelLine(query As String) As DataTable
        Dim g As New BasePage
        Return g.GetSQLQuery(query, Session("dbName"))
    End Function
    Private Sub btnChoose_Click(sender As Object, e As EventArgs) Handles btnChoose.Click
        ' For example, "D1|a|b|c@D2|x|y|z@" loses its trailing '@' and splits into two records of
        ' four fields each. An empty hidden value yields one empty record, which the check below
        ' skips.
        Dim strarray() As String = hdnSelected.Value.TrimEnd("@").Split("@")
        Dim strsplit() As String
        For i As Integer = 0 To strarray.Length - 1
            strsplit = strarray(i).Split("|")
            If strsplit(0).ToString <> "" Then
                SaveMultipleDel(strsplit(0).ToString, strsplit(1).ToString, strsplit(2).ToString, strsplit(3).ToString)
            End If
        Next
        SaveSession()
        ' Redirecting to the same URL reloads the page with a fresh request after the selections
        ' are saved.
        Response.Redirect(Request.Url.AbsoluteUri)
    End Sub


End Class
